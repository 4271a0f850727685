<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ThumbnailPanel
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
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlThumbnail = New System.Windows.Forms.FlowLayoutPanel
        Me.SuspendLayout()
        '
        'pnlThumbnail
        '
        Me.pnlThumbnail.AutoScroll = True
        Me.pnlThumbnail.BackColor = System.Drawing.Color.White
        Me.pnlThumbnail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlThumbnail.Location = New System.Drawing.Point(0, 0)
        Me.pnlThumbnail.Name = "pnlThumbnail"
        Me.pnlThumbnail.Size = New System.Drawing.Size(384, 136)
        Me.pnlThumbnail.TabIndex = 0
        '
        'ThumbnailPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.Controls.Add(Me.pnlThumbnail)
        Me.DoubleBuffered = True
        Me.Name = "ThumbnailPanel"
        Me.Size = New System.Drawing.Size(384, 136)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents pnlThumbnail As System.Windows.Forms.FlowLayoutPanel

End Class
