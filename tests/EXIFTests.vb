' Checks each EXIF helper against images made at run time: the date read from a DateTimeOriginal
' tag, format names, size strings at the unit borders, and fitted resizes. Each test writes into
' its own fresh temp folder from NewFolder.
Imports System.Drawing.Imaging

Public Class EXIFTests

    <Fact>
    Public Sub GetDateTime_ReadsDateTakenOrGivesEmptyDate()
        Dim sFolder As String = NewFolder()
        Using img As Image = Image.FromFile(MakeJpegWithDate(sFolder, "dated.jpg", 40, 30, "2019:12:31 23:59:58"))
            Assert.Equal(New Date(2019, 12, 31, 23, 59, 58), EXIF.GetDateTime(img))
        End Using
        Using img As Image = Image.FromFile(MakeJpegWithDate(sFolder, "garbled.jpg", 40, 30, "not a date"))
            ' Text that fails the exact date pattern gives the empty Date, just as a PNG with no
            ' tag does.
            Assert.Equal(Nothing, EXIF.GetDateTime(img))
        End Using
        Using img As Image = Image.FromFile(MakeImage(sFolder, "plain.png", 40, 30, ImageFormat.Png))
            Assert.Equal(Nothing, EXIF.GetDateTime(img))
        End Using
    End Sub

    <Fact>
    Public Sub GetImageFileType_NamesFormatOrGivesEmpty()
        Dim sFolder As String = NewFolder()
        Dim formats() As ImageFormat = {ImageFormat.Jpeg, ImageFormat.Png, ImageFormat.Gif, ImageFormat.Bmp}
        Dim names() As String = {"jpeg", "png", "gif", "bmp"}
        For i As Integer = 0 To 3
            Using img As Image = Image.FromFile(MakeImage(sFolder, "a." & names(i), 10, 10, formats(i)))
                Assert.Equal(names(i), EXIF.GetImageFileType(img))
            End Using
        Next
        ' A Bitmap made in memory has GDI+'s memory-bitmap raw format, which matches none of the
        ' listed formats.
        Using bmp As New Bitmap(10, 10)
            Assert.Equal("", EXIF.GetImageFileType(bmp))
        End Using
    End Sub

    <Fact>
    Public Sub GetFileSizeString_PicksUnit()
        ' 1023 stays in bytes and 1024 is the first KB; 14541 / 1024 gives 14.2 KB, 3250586 /
        ' 1048576 gives 3.1 MB, and 2147483648 / 1073741824 gives 2.0 GB.
        Assert.Equal({"812 bytes", "1023 bytes", "1.0 KB", "14.2 KB", "3.1 MB", "2.0 GB"}, _
                     {812L, 1023L, 1024L, 14541L, 3250586L, 2147483648L}.Select(Function(n) EXIF.GetFileSizeString(n)).ToArray())
    End Sub

    <Fact>
    Public Sub ResizeImage_GivesNewImageWithLongerSideFitted()
        Using wide As New Bitmap(400, 200), tall As New Bitmap(30, 90)
            Dim resized As Image = EXIF.ResizeImage(wide, 188)
            Assert.NotSame(wide, resized)
            ' The scale 188 / 400 = 0.47 turns 400 x 200 into 188 x 94; 150 / 90 scales the tall
            ' 30 x 90 bitmap up to 50 x 150.
            Assert.Equal(New Size(188, 94), resized.Size)
            Assert.Equal(New Size(50, 150), EXIF.ResizeImage(tall, 150).Size)
        End Using
    End Sub

End Class
