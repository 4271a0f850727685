<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PictureFilmStrip
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.FilmStripPanel = New System.Windows.Forms.Panel()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'FilmStripPanel
        '
        Me.FilmStripPanel.AutoScroll = True
        Me.FilmStripPanel.BackColor = System.Drawing.Color.White
        Me.FilmStripPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FilmStripPanel.Location = New System.Drawing.Point(0, 0)
        Me.FilmStripPanel.Name = "FilmStripPanel"
        Me.FilmStripPanel.Padding = New System.Windows.Forms.Padding(5, 5, 5, 0)
        Me.FilmStripPanel.Size = New System.Drawing.Size(384, 136)
        Me.FilmStripPanel.TabIndex = 1
        '
        'PictureFilmStrip
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.FilmStripPanel)
        Me.DoubleBuffered = True
        Me.Name = "PictureFilmStrip"
        Me.Size = New System.Drawing.Size(384, 136)
        Me.ResumeLayout(False)

    End Sub

End Class
