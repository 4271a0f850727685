' The library's example: one window with a ThumbnailPanel above a PictureFilmstrip, both filled
' from the image files of the folder named by the first command-line argument. The window's title
' shows the location of the image selected in either control.
Public Class ExampleForm
    Inherits Form

    Private WithEvents thumbnails As New ZalreRia.ThumbnailPanel()
    Private WithEvents filmstrip As New ZalreRia.PictureFilmstrip()
    Private lblStatus As New Label()
    Private sFolder As String

    Public Shared Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        Application.Run(New ExampleForm(If(args.Length > 0, args(0), "")))
    End Sub

    Public Sub New(ByVal folder As String)
        Text = "ZalreRia example"
        Size = New Size(820, 620)
        thumbnails.Dock = DockStyle.Fill
        filmstrip.Dock = DockStyle.Bottom
        filmstrip.Height = 160
        lblStatus.Dock = DockStyle.Top
        Controls.Add(thumbnails)
        Controls.Add(filmstrip)
        Controls.Add(lblStatus)
        sFolder = folder
    End Sub

    ' The loaders Invoke on the controls, so they are filled once the window and its handles exist.
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        Dim files As New List(Of String)
        If sFolder <> "" AndAlso Directory.Exists(sFolder) Then
            For Each sFile As String In Directory.GetFiles(sFolder)
                If Array.IndexOf({".jpg", ".jpeg", ".png", ".gif", ".bmp"}, Path.GetExtension(sFile).ToLower()) >= 0 Then files.Add(sFile)
            Next
            files.Sort()
        End If

        If files.Count = 0 Then
            lblStatus.Text = "No images: give a folder with jpg, jpeg, png, gif or bmp files as the first argument."
            Return
        End If

        lblStatus.Text = files.Count & " images in " & sFolder
        For Each sFile As String In files
            thumbnails.AddPicture(sFile, False)
            filmstrip.AddPicture(sFile, True)
        Next
        thumbnails.LoadThumbnailsAsync()
    End Sub

    Private Sub Thumbnails_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles thumbnails.SelectedIndexChanged
        Text = "Selected: " & thumbnails.SelectedImageLocation
    End Sub

    Private Sub Filmstrip_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles filmstrip.SelectedIndexChanged
        Text = "Selected: " & filmstrip.SelectedImageLocation
    End Sub

End Class
