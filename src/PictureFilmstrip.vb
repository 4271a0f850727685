Imports System.IO
Imports System.Drawing.Imaging
Imports System.Threading

Public Class PictureFilmstrip
    Public Event OnImageClicked(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    Private pictureBoxNumber As Integer = 0
    Private pictureBoxOffset As Integer
    Private iPictureBoxWidth As Integer = 0
    Private iPictureBoxHeight As Integer = 0
    Private folderparts() As String
    Private iSelectedIndex As Integer
    Private sSelectedImageLocation As String

    Private sDateTimeFormat As String

    Private thrdLoadThumbNails As Thread
    Private thrdCollection As Collection

    Private LoadThumbNailsLock As Object = New Object()
    Public Delegate Sub SetToolTipDelegate(ByVal control As Control, ByVal caption As String)

    Private Delegate Sub DelegateSub(ByVal param As Object)
    Private LoadThumbnails As New Threading.AutoResetEvent(True)

    Public Property DateTimeFormat As String
        Get
            Return sDateTimeFormat
        End Get
        Set(value As String)
            sDateTimeFormat = value
        End Set
    End Property
    Public Property SelectedIndex() As Integer
        Get
            Return iSelectedIndex
        End Get
        Set(ByVal value As Integer)
            If value > -1 Then
                SelectedIndexChange(GetPictureBox(value), Nothing)
            ElseIf iSelectedIndex > -1 Then
                SetPictureBoxSelected(GetPictureBox(iSelectedIndex), False)
            End If
        End Set
    End Property
    Public ReadOnly Property SelectedImageLocation() As String
        Get
            Return sSelectedImageLocation
        End Get
    End Property
    Private Sub SetPictureBoxSelected(ByVal pb As PictureBox, ByVal Selected As Boolean)
        Dim pnl As Panel = GetPanel(pb)
        Dim lbl As Label = GetLabel(pb)
        Try
            If Selected Then
                If pnl.Location.X < FilmstripPanel.Padding.Left Then
                    FilmstripPanel.AutoScrollPosition = New Point(Math.Abs(FilmstripPanel.AutoScrollPosition.X) + (pnl.Location.X - FilmstripPanel.Padding.Left), FilmstripPanel.AutoScrollPosition.Y)
                ElseIf pnl.Location.X + pnl.Width > FilmstripPanel.Width - FilmstripPanel.Padding.Right Then
                    FilmstripPanel.AutoScrollPosition = New Point(Math.Abs(FilmstripPanel.AutoScrollPosition.X) + pnl.Width - (FilmstripPanel.Width - (pnl.Location.X + FilmstripPanel.Padding.Right)), FilmstripPanel.AutoScrollPosition.Y)
                End If
            End If

            pnl.BackColor = IIf(Selected, Color.SandyBrown, Color.White)
            pnl.BorderStyle = IIf(Selected, BorderStyle.FixedSingle, BorderStyle.None)
            lbl.BackColor = IIf(Selected, Color.SandyBrown, Color.White)
            lbl.BorderStyle = IIf(Selected, BorderStyle.FixedSingle, BorderStyle.None)
            lbl.Refresh()
        Catch ex As Exception
        End Try
    End Sub


    Protected Sub Image_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        SelectedIndexChange(sender, e)
        RaiseEvent OnImageClicked(Me, e)
    End Sub
    Protected Sub Label_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If TypeOf sender Is Label Then
            Dim lbl As Label = DirectCast(sender, Label)
            Image_Click(GetPictureBox(lbl), e)
        End If
    End Sub
    Protected Sub Panel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If TypeOf sender Is Panel Then
            Dim pnl As Panel = DirectCast(sender, Panel)
            Image_Click(GetPictureBox(pnl), e)
        End If
    End Sub

    Protected Sub SelectedIndexChange(ByVal sender As Object, ByVal e As System.EventArgs)
        If TypeOf sender Is PictureBox Then
            If iSelectedIndex > -1 Then
                SetPictureBoxSelected(GetPictureBox(iSelectedIndex), False)
            End If
            Dim pb As PictureBox = DirectCast(sender, PictureBox)
            SetPictureBoxSelected(pb, True)
            iSelectedIndex = CInt(pb.Name)
            sSelectedImageLocation = GetLabel(pb).Tag
            RaiseEvent SelectedIndexChanged(Me, e)
        End If
    End Sub

    Public Sub RemoveAllPictures()
        ' Call abort on any running threads to load images.
        Dim i As Integer
        For i = 1 To thrdCollection.Count
            If TypeOf thrdCollection(i) Is Thread Then
                If Not thrdCollection(i) Is Nothing Then
                    CType(thrdCollection(i), Thread).Abort()
                End If
            End If
        Next
        For i = 1 To thrdCollection.Count
            If TypeOf thrdCollection(i) Is Thread Then
                If Not thrdCollection(i) Is Nothing Then
                    CType(thrdCollection(i), Thread).Join()
                End If
            End If
        Next
        ' Delete all threads from our collection.
        thrdCollection.Clear()


        Try
            LoadThumbnails.WaitOne()

            ' Remove all picture boxes from the FilmstripPanel and dispose them with their
            ' thumbnails and label fonts.
            Dim removed(FilmstripPanel.Controls.Count - 1) As Control
            FilmstripPanel.Controls.CopyTo(removed, 0)
            FilmstripPanel.Controls.Clear()
            For Each ctl As Control In removed
                For Each child As Control In ctl.Controls
                    If TypeOf child Is PictureBox AndAlso Not CType(child, PictureBox).Image Is Nothing Then CType(child, PictureBox).Image.Dispose()
                Next
                Dim fnt As Font = IIf(TypeOf ctl Is Label, ctl.Font, Nothing)
                ctl.Dispose()
                If Not fnt Is Nothing Then fnt.Dispose()
            Next
            pictureBoxNumber = 0
            pictureBoxOffset = FilmstripPanel.Padding.Right
            iSelectedIndex = -1
            sSelectedImageLocation = ""
        Catch ex As Exception
        Finally
            LoadThumbnails.Set()
        End Try
    End Sub

    Private Function ThumbnailCallback() As Boolean  ' Added to fix error in GetThumbnail method called below
        Return False
    End Function

    Public Function AddPicture(ByVal ImagePath As String, ByVal LoadThumbNail As Boolean) As Boolean
        Dim pnl As New Panel
        Dim pb As New PictureBox
        Dim lbl As New Label

        folderparts = ImagePath.Split(Path.DirectorySeparatorChar)

        'Create Panel to contain PictureBox and add to FilmstripPanel
        pnl.Name = "Panel" & pictureBoxNumber
        pnl.BackColor = Color.White
        pnl.Padding = New Padding(4)
        pnl.Margin = New Padding(0, 0, 1, 0)
        pnl.Controls.Add(pb)

        'Create PictureBox and add to Panel
        pb.Name = pictureBoxNumber.ToString
        pb.Dock = DockStyle.Fill
        pb.BackColor = Color.White
        pb.SizeMode = PictureBoxSizeMode.CenterImage
        pb.WaitOnLoad = False
        'Create Label and add to FilmstripPanel
        lbl.Text = folderparts(folderparts.GetLength(0) - 1)
        lbl.Margin = New Padding(0, 1, 0, 0)
        lbl.TextAlign = ContentAlignment.MiddleCenter
        lbl.Padding = New Padding(0, 0, 0, 2)
        lbl.Font = New Font("Tahoma", lbl.Font.Size)
        lbl.Name = "Label" & pictureBoxNumber
        lbl.Tag = ImagePath
        lbl.AutoEllipsis = True

        ' Set the size of the picture box container objects to 
        ' the max size inside the filmstrip panel based on the 
        ' height of the filmstrip panel.
        iPictureBoxWidth = 0
        iPictureBoxHeight = 0
        iPictureBoxHeight = Me.Height - (lbl.Height + SystemInformation.HorizontalScrollBarHeight + FilmstripPanel.Padding.Top)
        iPictureBoxWidth = iPictureBoxHeight

        ' Size the panel as a square and place it at the current offset.
        pnl.Size = New Size(iPictureBoxWidth, iPictureBoxHeight)
        ' The offset is from the strip's start, so it is shifted by the scroll position.
        pnl.Location = New Point(pictureBoxOffset - FilmstripPanel.HorizontalScroll.Value, FilmstripPanel.Padding.Top)

        ' Place the label below the panel with the same width.
        lbl.Location = New Point(pnl.Location.X, pnl.Location.Y + pnl.Height + lbl.Margin.Top)
        lbl.Size = New Size(iPictureBoxWidth, lbl.Font.Height + lbl.Padding.Bottom + 1)

        ' Increasing the offset accounts for the padding and margins of each picture box object.
        ' These margins define the space between the various picture box objects and make for a
        ' clean looking filmstrip.
        pictureBoxOffset += iPictureBoxWidth + pnl.Margin.Right

        ' Assign event handlers
        AddHandler pnl.Click, AddressOf Panel_Click
        AddHandler pb.Click, AddressOf Image_Click
        AddHandler lbl.Click, AddressOf Label_Click

        'Add controls to FilmstripPanel
        FilmstripPanel.Controls.Add(pnl)
        FilmstripPanel.Controls.Add(lbl)
        pictureBoxNumber += 1

        If LoadThumbNail Then
            Dim thrdLoadThumbNail As New Thread(AddressOf LoadPictureBox)
            thrdLoadThumbNail.IsBackground = True
            thrdCollection.Add(thrdLoadThumbNail)
            thrdLoadThumbNail.Start(pb)
        End If


        Return True
    End Function

    Private Function GetLabel(ByVal pb As PictureBox) As Label
        Try
            Return DirectCast(FilmstripPanel.Controls("Label" & pb.Name), Label)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function GetPanel(ByVal pb As PictureBox) As Panel
        Try
            Return DirectCast(FilmstripPanel.Controls("Panel" & pb.Name), Panel)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function GetPictureBox(ByVal index As Integer) As PictureBox
        Try
            Return DirectCast(FilmstripPanel.Controls("Panel" & index).Controls(CStr(index)), PictureBox)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function GetPictureBox(ByVal lbl As Label) As PictureBox
        Dim str As String = Mid(lbl.Name, Len("Label") + 1)
        If IsNumeric(str) Then
            Return DirectCast(FilmstripPanel.Controls("Panel" & str).Controls(str), PictureBox)
        Else
            Return Nothing
        End If
    End Function

    Private Function GetPictureBox(ByVal pnl As Panel) As PictureBox
        Dim str As String = Mid(pnl.Name, Len("Panel") + 1)
        If IsNumeric(str) Then
            Return DirectCast(pnl.Controls(str), PictureBox)
        Else
            Return Nothing
        End If
    End Function

    Private Function GetImageSize(ByVal ImageFileName As String) As Size
        Dim imgSize As New Size
        Dim fs As FileStream = Nothing
        Dim img As Image = Nothing
        Try

            fs = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = Image.FromStream(fs, False, False)
            imgSize = New Size(img.Width, img.Height)
        Catch ex As Exception
        Finally
            If Not fs Is Nothing Then
                fs.Close()
                fs.Dispose()
            End If
            If Not img Is Nothing Then
                img.Dispose()
            End If
        End Try
        Return imgSize
    End Function

    Private Function GetThumbNailImage(ByVal ImageFileName As String, ByVal thumbWidth As Integer, ByVal thumbHeight As Integer) As Image
        ' Added to fix error in GetThumbnails below.
        Dim myCallBack As Image.GetThumbnailImageAbort = New Image.GetThumbnailImageAbort(AddressOf ThumbnailCallback)
        Dim fs As FileStream = Nothing
        Dim img As Image = Nothing
        Try

            fs = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = Image.FromStream(fs, False, False)
            Return img.GetThumbnailImage(thumbWidth, thumbHeight, myCallBack, IntPtr.Zero)
        Catch ex As Exception
            Return Nothing
        Finally
            If Not fs Is Nothing Then
                fs.Close()
                fs.Dispose()
            End If
            If Not img Is Nothing Then
                img.Dispose()
            End If
        End Try
    End Function

    Private Sub LoadPictureBox(ByVal obj As Object)
        'Check to see if object is PictureBox
        Dim pb As PictureBox
        If TypeOf obj Is PictureBox Then
            'Type Cast object to a PictureBox
            pb = DirectCast(obj, PictureBox)
        Else
            Exit Sub
        End If

        Dim setTooltip As SetToolTipDelegate = New SetToolTipDelegate(AddressOf ToolTip1.SetToolTip)
        Dim strToolTipText As String
        Dim fs As FileStream = Nothing
        Dim img As Image = Nothing
        ' Get path of image to load into PictureBox
        Dim ImageLocation As String

        Try
            ImageLocation = GetLabel(pb).Tag.ToString ' label tag contains full path to image

            fs = New FileStream(ImageLocation, FileMode.Open, FileAccess.Read)
            img = Image.FromFile(ImageLocation, True) ' from the file: Mono keeps no EXIF tags of a stream's image

            ' Set picture box tooltip to natural size, date picture was taken and file size.
            strToolTipText = "Dimensions: " & img.Width & " x " & img.Height & vbNewLine & _
                                    "Date Picture Taken: " & Format(EXIF.GetDateTime(img), DateTimeFormat.Replace("mm", "mm:ss")) & vbNewLine & _
                                    IIf(EXIF.GetImageFileType(img) <> "", "Type: " & UCase(EXIF.GetImageFileType(img)) & " Image" & vbNewLine, "") & _
                                    "Size: " & EXIF.GetFileSizeString(fs.Length)

            Invoke(setTooltip, New Object() {pb, strToolTipText})
            Invoke(setTooltip, New Object() {GetPanel(pb), strToolTipText})
            Invoke(setTooltip, New Object() {GetLabel(pb), strToolTipText})

            ' We don't want one picture to hog too much CPU time
            ' so force a context switch to allow current thread
            ' to yield to other threads waiting for CPU time at the
            ' same priority level.
            Thread.Sleep(0)

            ' Resize image retrieve from disk
            Dim thumbNailImage As Image = EXIF.ResizeImage(img, Math.Max(pb.Width, pb.Height))

            ' We don't want one picture to hog too much CPU time
            ' so force a context switch to allow current thread
            ' to yield to other threads waiting for CPU time at the
            ' same priority level.
            Thread.Sleep(0)

            'Assign image resized to the size of the picture box to the picture box, on the UI
            'thread; without a resized image a copy is used, as the original is disposed below.
            If Not thumbNailImage Is Nothing Then
                Invoke(New PictureBoxImageMethod(AddressOf SetPictureBoxImage), New Object() {pb, thumbNailImage})
            Else
                Invoke(New PictureBoxImageMethod(AddressOf SetPictureBoxImage), New Object() {pb, New Bitmap(img)})
            End If

            ' We don't want one picture to hog too much CPU time
            ' so force a context switch to allow current thread
            ' to yield to other threads waiting for CPU time at the
            ' same priority level.
            Thread.Sleep(0)
        Catch ex As Exception
        Finally
            If Not fs Is Nothing Then
                fs.Close()
                fs.Dispose()
            End If
            If Not img Is Nothing Then
                img.Dispose()
            End If
        End Try
    End Sub
    Public Delegate Sub PictureBoxImageMethod(ByVal pb As PictureBox, ByVal img As Image)
    Private Sub SetPictureBoxImage(ByVal pb As PictureBox, ByVal img As Image)
        Try
            pb.Image = img
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetImageLocation(ByVal index As Integer) As String
        Return CStr(GetLabel(GetPictureBox(index)).Tag)
    End Function

    Public Sub LoadThumbnailsAsync()
        Dim i As Integer
        Try
            For i = 1 To thrdCollection.Count
                If TypeOf thrdCollection(i) Is Thread Then
                    If Not thrdCollection(i) Is Nothing Then
                        Dim t As Thread = CType(thrdCollection(i), Thread)
                        If t.IsAlive Then
                            t.Abort()
                        End If
                    End If
                End If
            Next
            For i = 1 To thrdCollection.Count
                If Not thrdCollection(i) Is Nothing Then
                    If TypeOf thrdCollection(i) Is Thread Then
                        CType(thrdCollection(i), Thread).Join()
                    End If
                End If
            Next
            ' Delete all threads from our collection.
            thrdCollection.Clear()

            thrdLoadThumbNails = New Thread(AddressOf LoadThumbnailsAsyncHelper)
            thrdCollection.Add(thrdLoadThumbNails)
            Try
                thrdLoadThumbNails.IsBackground = True
                thrdLoadThumbNails.Start()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub LoadThumbnailsAsyncHelper()
        Dim i As Integer
        Dim pb As PictureBox
        Try
            LoadThumbnails.WaitOne()
            For i = 0 To pictureBoxNumber - 1
                pb = GetPictureBox(i)
                If Not pb Is Nothing Then
                    If pb.Image Is Nothing Then
                        LoadPictureBox(pb)
                    End If
                End If
                ' We don't want one picture to hog too much CPU time
                ' so force a context switch to allow current thread
                ' to yield to other threads waiting for CPU time at the
                ' same priority level.
                Thread.Sleep(0)

            Next
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        Finally
            LoadThumbnails.Set()

        End Try
    End Sub
    Public ReadOnly Property PictureCount() As Integer
        Get
            Return pictureBoxNumber
        End Get
    End Property
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        iSelectedIndex = -1
        sSelectedImageLocation = ""
        pictureBoxOffset = FilmstripPanel.Padding.Right
        sDateTimeFormat = ""
        thrdCollection = New Microsoft.VisualBasic.Collection()

    End Sub

End Class
