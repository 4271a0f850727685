' Helpers the thumbnail loaders of ThumbnailPanel and PictureFilmstrip call to build a cell's
' tooltip (date taken, file type, file size) and to scale the decoded image to the cell's box.
' All of them run on the loaders' worker threads and only read the image they are given.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Globalization

Public Module EXIF

    ''' <summary>
    ''' EXIF tag DateTimeOriginal, ASCII text "yyyy:MM:dd HH:mm:ss".
    ''' </summary>
    Private Const DateTimeOriginalTag As Integer = &H9003

    ''' <summary>
    ''' Date the picture was taken, from its EXIF tags; Nothing when the image has none.
    ''' </summary>
    Public Function GetDateTime(ByVal img As Image) As Date
        If Array.IndexOf(img.PropertyIdList, DateTimeOriginalTag) < 0 Then Return Nothing

        Dim sValue As String = Text.Encoding.ASCII.GetString(img.GetPropertyItem(DateTimeOriginalTag).Value).TrimEnd(ChrW(0), " "c)
        Dim dtTaken As Date
        If Date.TryParseExact(sValue, "yyyy:MM:dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dtTaken) Then
            Return dtTaken
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Format of the image in lower case, such as "jpeg" or "png"; "" when unknown.
    ''' </summary>
    Public Function GetImageFileType(ByVal img As Image) As String
        Dim formats() As ImageFormat = {ImageFormat.Jpeg, ImageFormat.Png, ImageFormat.Gif, ImageFormat.Bmp, _
                                        ImageFormat.Tiff, ImageFormat.Icon, ImageFormat.Emf, ImageFormat.Wmf, ImageFormat.Exif}
        Dim names() As String = {"jpeg", "png", "gif", "bmp", "tiff", "icon", "emf", "wmf", "exif"}

        For i As Integer = 0 To formats.Length - 1
            If img.RawFormat.Guid = formats(i).Guid Then Return names(i)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Readable file size: "812 bytes", "14.2 KB", "3.1 MB" or "1.5 GB".
    ''' </summary>
    Public Function GetFileSizeString(ByVal bytes As Long) As String
        If bytes < 1024 Then Return bytes & " bytes"
        If bytes < 1024L * 1024 Then Return (bytes / 1024).ToString("0.0") & " KB"
        If bytes < 1024L * 1024 * 1024 Then Return (bytes / (1024L * 1024)).ToString("0.0") & " MB"
        Return (bytes / (1024L * 1024 * 1024)).ToString("0.0") & " GB"
    End Function

    ''' <summary>
    ''' New bitmap of the image with its aspect kept and its longer side equal to maxSide; the
    ''' caller still owns, and disposes, the image it passed in.
    ''' </summary>
    Public Function ResizeImage(ByVal img As Image, ByVal maxSide As Integer) As Image
        Dim scale As Double = maxSide / Math.Max(img.Width, img.Height)
        Dim resized As New Bitmap(Math.Max(1, CInt(img.Width * scale)), Math.Max(1, CInt(img.Height * scale)))

        Using g As Graphics = Graphics.FromImage(resized)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.DrawImage(img, 0, 0, resized.Width, resized.Height)
        End Using
        Return resized
    End Function

End Module
