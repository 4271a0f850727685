' Runs the example window on a temp folder and checks that it fills both controls and echoes a
' selection in its title, or that it reports an empty folder.
Imports System.Drawing.Imaging
Imports ZalreRia.Example

Public Class ExampleTests

    <Fact>
    Public Sub ExampleForm_FillsBothControlsAndShowsSelection()
        Dim sFolder As String = NewFolder()
        MakeImage(sFolder, "a.jpg", 60, 40, ImageFormat.Jpeg)
        MakeImage(sFolder, "b.png", 40, 60, ImageFormat.Png)
        ' The text file has no image extension, so it is left out and each control counts two
        ' pictures.
        File.WriteAllText(Path.Combine(sFolder, "notes.txt"), "not an image")
        Using frm As New ExampleForm(sFolder)
            frm.Show()
            Dim tp As ThumbnailPanel = frm.Controls.OfType(Of ThumbnailPanel)().Single()
            Dim fs As PictureFilmstrip = frm.Controls.OfType(Of PictureFilmstrip)().Single()
            Assert.True(WaitFor(Function() tp.PictureCount = 2 AndAlso fs.PictureCount = 2))

            ' The sorted names put a.jpg at 0 and b.png at 1; setting the index raises
            ' SelectedIndexChanged, and the form's handler rewrites the title.
            fs.SelectedIndex = 1
            Assert.Equal("Selected: " & Path.Combine(sFolder, "b.png"), frm.Text)
            tp.SelectedIndex = 0
            Assert.Equal("Selected: " & Path.Combine(sFolder, "a.jpg"), frm.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ExampleForm_SaysSoWithoutImages()
        Using frm As New ExampleForm(NewFolder())
            frm.Show()
            Assert.True(WaitFor(Function() frm.Controls.OfType(Of Label)().Single().Text.StartsWith("No images")))
        End Using
    End Sub

End Class
