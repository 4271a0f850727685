Imports System.IO

Partial Public Class PictureFilmStrip
    Inherits System.Windows.Forms.UserControl

#Region "Properties"
    ''' <summary>
    ''' Format used for "Date Picture Taken" in the tooltips. It is read when a thumbnail loads, so
    ''' set it before loading.
    ''' </summary>
    Public Property DateTimeFormat() As String
        Get
            Return sDateTimeFormat
        End Get
        Set(ByVal value As String)
            sDateTimeFormat = value
        End Set
    End Property
    Public Property SelectedIndex() As Integer
        Get
            Return iSelectedIndex
        End Get
        Set(ByVal value As Integer)
            ' Any value from 0 up selects through SelectedIndexChange and raises
            ' SelectedIndexChanged with Nothing as the event args. The value must be below
            ' PictureCount, or the lookup finds no panel. A negative value only clears the
            ' highlight and raises no event.
            If value > -1 Then
                SelectedIndexChange(GetPictureBox(value), Nothing)
            Else
                If iSelectedIndex > -1 Then
                    SetPictureBoxSelected(GetPictureBox(iSelectedIndex), False)
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property SelectedImageLocation() As String
        Get
            Return sSelectedImageLocation
        End Get
    End Property
#End Region
#Region "Overrides"

#End Region
#Region "Events"
    'set the label background/foreground and border colours and styles and the padding of the label
    Private Sub SetPictureBoxSelected(ByVal pb As PictureBox, ByVal Selected As Boolean)
        Dim pnl As Panel = GetPanel(pb)
        Dim lbl As Label = GetLabel(pb)
        'scroll to selected image
        If Selected Then
            ' Child locations are relative to the visible area, and AutoScrollPosition reads back
            ' negative but is set positive, hence Math.Abs. For example, scrolled 200 with the
            ' panel at X -50 and padding 5, the new position is 200 + (-55) = 145, which puts the
            ' panel at X 5.
            If pnl.Location.X < FilmStripPanel.Padding.Left Then
                'if selected index is left of view offset so that selected image is the leftmost image
                'using the image location in the control's AutoScrollPosition to offset for the control width
                FilmStripPanel.AutoScrollPosition = New Point(Math.Abs(FilmStripPanel.AutoScrollPosition.X) + (pnl.Location.X - FilmStripPanel.Padding.Left), FilmStripPanel.AutoScrollPosition.Y)
            Else
                ' Scrolls right when the panel's right edge passes the visible width less the
                ' right padding. For example, width 384, panel at X 350, picture 83 wide and
                ' padding 5 gives 83 + 10 - 34 = 59 more.
                If ((pnl.Location.X + pnl.Width) > FilmStripPanel.Width - FilmStripPanel.Padding.Right) Then
                    'if selected image is right of the view offset by the difference of the two items
                    'and adding the padding again to offset for the width of both images plus both paddings
                    FilmStripPanel.AutoScrollPosition = New Point(Math.Abs(FilmStripPanel.AutoScrollPosition.X) + (pb.Width + (FilmStripPanel.Padding.Right * 2)) - (FilmStripPanel.Width - pnl.Location.X), FilmStripPanel.AutoScrollPosition.Y)
                End If
            End If
        End If
        'backcolor suspendlayout to remove flicker
        FilmStripPanel.SuspendLayout()
        ' IIf returns Object, so each result needs CType back to its type.
        pnl.BackColor = CType(IIf(Selected, Color.SandyBrown, Color.White), System.Drawing.Color)
        pnl.BorderStyle = CType(IIf(Selected, BorderStyle.FixedSingle, BorderStyle.None), System.Windows.Forms.BorderStyle)
        lbl.BackColor = CType(IIf(Selected, Color.SandyBrown, Color.White), System.Drawing.Color)
        lbl.BorderStyle = CType(IIf(Selected, BorderStyle.FixedSingle, BorderStyle.None), System.Windows.Forms.BorderStyle)
        FilmStripPanel.ResumeLayout()
    End Sub
    'triggers the select procedure then the event is raised
    Protected Sub Image_Click(ByVal sender As Object, ByVal e As EventArgs)
        SelectedIndexChange(sender, e)
        RaiseEvent OnImageClicked(Me, e)
    End Sub
    'if sender is a label tranlate to corresponding picturebox to call the change index
    Protected Sub Label_Click(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf sender Is Label Then
            ' Image_Click still raises OnImageClicked when no picture box is found, but the
            ' selection is unchanged.
            Image_Click(Me.GetPictureBox(CType(sender, Label)), e)
        End If
    End Sub
    'if sender is a panel tranlate to corresponding picturebox to call the change index
    Protected Sub Panel_Click(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf sender Is Panel Then
            Image_Click(Me.GetPictureBox(CType(sender, Panel)), e)
        End If
    End Sub
    'change selected index on clicks
    'acutally just sets the old item to not selected
    'and sets the new picturebox(sender) as selected
    Protected Sub SelectedIndexChange(ByVal sender As Object, ByVal e As EventArgs)
        ' Any other sender, including Nothing, is ignored and no event is raised.
        If TypeOf sender Is PictureBox Then
            ' Clear the old highlight first so only one picture is ever shown selected.
            If iSelectedIndex > -1 Then
                SetPictureBoxSelected(GetPictureBox(iSelectedIndex), False)
            End If
            Dim pb As PictureBox = CType(sender, PictureBox)
            SetPictureBoxSelected(pb, True)
            ' The picture box name is its index, given in AddPicture.
            iSelectedIndex = CInt(pb.Name)
            sSelectedImageLocation = CStr(GetLabel(pb).Tag)
            RaiseEvent SelectedIndexChanged(Me, e)
        End If
    End Sub
#End Region
#Region "Interface for class"

    'remove all pictures from the film strip
    'by removing every control except the scrollbars
    Public Sub RemoveAllPictures()
        ' Walk backwards so RemoveAt does not shift the controls still to be visited.
        For I As Integer = Me.FilmStripPanel.Controls.Count - 1 To 0 Step -1
            If Not TypeOf FilmStripPanel.Controls(I) Is ScrollBar Then
                ' The removed control is disposed with its thumbnail and label font.
                Dim ctl As Control = FilmStripPanel.Controls(I)
                FilmStripPanel.Controls.RemoveAt(I)
                For Each child As Control In ctl.Controls
                    If TypeOf child Is PictureBox AndAlso Not CType(child, PictureBox).Image Is Nothing Then CType(child, PictureBox).Image.Dispose()
                Next
                Dim fnt As Font = IIf(TypeOf ctl Is Label, ctl.Font, Nothing)
                ctl.Dispose()
                If Not fnt Is Nothing Then fnt.Dispose()
            End If
        Next
        'reset picture number, offset and selection
        pictureBoxNumber = 0
        ' The first panel starts at the strip padding (5 in the designer).
        pictureBoxOffset = FilmStripPanel.Padding.Right
        iSelectedIndex = -1
        sSelectedImageLocation = ""
    End Sub
    'return false so that thumbnail generation is never aborted
    Private Function ThumbnailCallback() As Boolean
        Return False
    End Function
    'dynamically add a picturebox to the filmstrip containing the thumbnail of the image at the passed path
    Public Function AddPicture(ByVal ImagePath As String, ByVal LoadThumbNail As Boolean) As Boolean
        ' The thread receives the picture box as its parameter. It is only started when
        ' LoadThumbNail is True.
        Dim LoadPBThread As New Threading.Thread(AddressOf LoadPictureBox)
        Dim panel As New Panel()
        Dim picb As New PictureBox()
        Dim label As New Label()
        ' The label shows the text after the last backslash. A path with no backslash is shown
        ' whole.
        folderparts = ImagePath.Split(New Char(0) {"\"c})
        'add panel with picturebox
        panel.Name = "Panel" & pictureBoxNumber
        panel.BackColor = Color.White
        panel.Padding = New Padding(4)
        ' This 1-pixel right margin is the gap added to the offset after each panel.
        panel.Margin = New Padding(0, 0, 1, 0)
        panel.Controls.Add(picb)
        ' Initialize the picturebox.
        picb.Name = pictureBoxNumber.ToString
        picb.Dock = DockStyle.Fill
        ' Set the picturebox's background color to White.
        picb.BackColor = Color.White
        ' Set the SizeMode to center the image.
        picb.SizeMode = PictureBoxSizeMode.CenterImage
        picb.WaitOnLoad = False
        'label text and layout
        label.Text = folderparts(folderparts.GetLength(0) - 1)
        label.Margin = New Padding(0, 1, 0, 0)
        label.TextAlign = ContentAlignment.MiddleCenter
        label.Padding = New Padding(0, 0, 0, 2)
        ' Keeps the default font size and only changes the face.
        label.Font = New Font("Tahoma", label.Font.Size)
        label.Name = "Label" & pictureBoxNumber
        ' The full path is kept on the label. Selection, loading and GetImageLocation all read it
        ' from here.
        label.Tag = ImagePath

        'Set the autoellipsis
        label.AutoEllipsis = True
        'set size of the picturebox to max available
        iPictureBoxWidth = 0
        iPictureBoxHeight = 0
        ' The height left after the label, a horizontal scrollbar and the top padding. For
        ' example, 136 - (23 + 17 + 5) = 91.
        iPictureBoxHeight = Me.Height - (label.Height + SystemInformation.HorizontalScrollBarHeight + FilmStripPanel.Padding.Top)
        ' Square cells, so portrait and landscape thumbnails share the same box.
        iPictureBoxWidth = iPictureBoxHeight
        'size the panel
        panel.Size = New Size(iPictureBoxWidth, iPictureBoxHeight)
        'position the panel, shifted by the scroll position as the offset is from the strip's start
        panel.Location = New Point(pictureBoxOffset - FilmStripPanel.HorizontalScroll.Value, FilmStripPanel.Padding.Top)
        'size the label
        label.Location = New Point(panel.Location.X, panel.Location.Y + panel.Height + label.Margin.Top)
        ' The label is one text line tall plus the 2-pixel bottom padding and 1.
        label.Size = New System.Drawing.Size(iPictureBoxWidth, label.Font.Height + label.Padding.Bottom + 1)

        'set the location of the new picturebox to offset the width of the preceding ones +1 for margin
        pictureBoxOffset = pictureBoxOffset + iPictureBoxWidth + panel.Margin.Right

        'add click events
        AddHandler panel.Click, AddressOf Panel_Click
        AddHandler picb.Click, AddressOf Image_Click
        AddHandler label.Click, AddressOf Label_Click
        'add the picturebox to the collection
        Me.FilmStripPanel.Controls.Add(panel)
        ' Label and panel are siblings in the strip, so both are looked up by name there.
        Me.FilmStripPanel.Controls.Add(label)
        'increment the number of objects in the collection
        pictureBoxNumber += 1
        'start the thread to load the thumbnail
        If LoadThumbNail Then LoadPBThread.Start(picb)

        Return True
    End Function
    Private Function GetLabel(ByVal pb As PictureBox) As Label
        ' Returns Nothing when no control has that name.
        Return CType(FilmStripPanel.Controls("Label" & pb.Name), Label)
    End Function
    Private Function GetPanel(ByVal pb As PictureBox) As Panel
        Return CType(FilmStripPanel.Controls("Panel" & pb.Name), Panel)
    End Function
    'retrieve a picturebox by index(cannot use control name indexer with integer)
    'due to autoscrolling handles we use the int index(from sender name tag or a collection
    'var initialised on add picture) to reference the picturebox.
    Private Function GetPictureBox(ByVal index As Integer) As PictureBox
        ' Needs an index below PictureCount. Otherwise the panel lookup returns Nothing and the
        ' chained call fails.
        Return CType(FilmStripPanel.Controls("Panel" & index).Controls(CStr(index)), PictureBox)
    End Function
    'translate a label click to a pictureboxclick
    Private Function GetPictureBox(ByVal lbl As Label) As PictureBox
        ' Mid is 1-based, so "Label12" gives "12".
        Dim index As String = Mid(lbl.Name, Len("Label") + 1)
        If IsNumeric(index) Then
            Return CType(FilmStripPanel.Controls("Panel" & index).Controls(index), PictureBox)
        Else
            Return Nothing
        End If
    End Function
    'translate a panel click to a pictureboxclick
    Private Function GetPictureBox(ByVal pnl As Panel) As PictureBox
        ' "Panel12" gives "12", and the picture box is looked up inside this panel.
        Dim index As String = Mid(pnl.Name, Len("Panel") + 1)
        If IsNumeric(index) Then
            Return CType(pnl.Controls(index), PictureBox)
        Else
            Return Nothing
        End If
    End Function
    ' Get the size of the specified image.
    Private Function GetImageSize(ByVal ImageFileName As String) As Size
        ' Returns an empty (0 x 0) size if the file cannot be opened or read as an image.
        Dim fs As FileStream = Nothing
        Dim img As Image = Nothing
        Dim ImageSize As New System.Drawing.Size

        Try
            fs = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = Image.FromStream(fs, False, False)
            ImageSize = New Size(img.Width, img.Height)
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
        Return ImageSize
    End Function
    Private Function GetThumbNailImage(ByVal ImageFileName As String, ByVal thumbWidth As Integer, ByVal thumbHeight As Integer) As Image
        Dim fs As FileStream = Nothing
        Dim img As Image = Nothing
        Dim Thumbnail As Image.GetThumbnailImageAbort = AddressOf ThumbnailCallback
        Try
            fs = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = Image.FromStream(fs, False, False)
            GetThumbNailImage = img.GetThumbnailImage(thumbWidth, thumbHeight, Thumbnail, IntPtr.Zero)
        Catch ex As Exception
            ' Any failure to open or read the file gives Nothing.
            GetThumbNailImage = Nothing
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
    ' Load a picturebox with a resized image for display. 
    'Loads picturebox image while maintaining best possible image propertions by
    'choosing the best dimension to scale the best
    'i.e scaling against width if the height is less than th e width or
    'the image is a landscape
    'both dimensions are calculated but the dimension not chosen assigned to the picturebox but not scaled
    Private Sub LoadPictureBox(ByVal obj As Object)
        If TypeOf obj Is PictureBox Then
            Dim imgfilestream As FileStream = Nothing
            Dim img As Image = Nothing
            Dim thumb As Image
            Dim sToolTip As String
            Dim ThumbCallback As System.Drawing.Image.GetThumbnailImageAbort = AddressOf ThumbnailCallback
            Dim pb As PictureBox = CType(obj, PictureBox)
            Try
                ' The path comes from the label's Tag, set in AddPicture.
                Dim filename As String = GetLabel(pb).Tag.ToString
                ' Load image into file stream otherwise lock file in use
                imgfilestream = New FileStream(filename, FileMode.Open, FileAccess.Read)
                'convert filestream to image
                img = Image.FromStream(imgfilestream, False, False)

                'get the tooltip info
                sToolTip = "Dimensions: " & img.Width & " x " & img.Height & vbNewLine & _
                            "Date Picture Taken: " & Format(EXIF.GetDateTime(img), DateTimeFormat) & vbNewLine & _
                            IIf(EXIF.GetImageFileType(img) <> "", "Type: " & UCase(EXIF.GetImageFileType(img)) & " Image" & vbNewLine, "") & _
                            "Size: " & EXIF.GetFileSizeString(imgfilestream.Length)

                'set tooltips on the UI thread
                Dim setToolTip As New Action(Of Control, String)(AddressOf ToolTip1.SetToolTip)
                Invoke(setToolTip, pb, sToolTip)
                Invoke(setToolTip, GetPanel(pb), sToolTip)
                Invoke(setToolTip, GetLabel(pb), sToolTip)


                ' Sleep(0) gives up the rest of the time slice to other ready threads.
                Threading.Thread.Sleep(0)


                ' Create the thumbnail, but maintain the aspect for large images on any orientation
                If img.Height > img.Width Then
                    ' Portrait images fit the height and scale the width. For example, 600 x 800
                    ' into an 83-high box gives CInt(83 / 800 * 600) = 62, so 62 x 83.
                    thumb = img.GetThumbnailImage(CInt(pb.Size.Height / img.Height * img.Width), pb.Size.Height, ThumbCallback, IntPtr.Zero)
                Else
                    ' Landscape or square images fit the width. For example, 800 x 600 into 83
                    ' wide gives 83 x 62.
                    thumb = img.GetThumbnailImage(pb.Size.Width, CInt(pb.Size.Width / img.Width * img.Height), ThumbCallback, IntPtr.Zero)
                End If

                Threading.Thread.Sleep(0)
                ' Display it, on the UI thread.
                Invoke(New Action(Of PictureBox, Image)(AddressOf SetPictureBoxImage), pb, thumb)
            Catch ex As Exception
                ' Fail.  
            Finally
                If Not imgfilestream Is Nothing Then
                    imgfilestream.Close()
                    imgfilestream.Dispose()
                End If
                ' The source image is released once the thumbnail has been made. Only the
                ' thumbnail stays on the picture box.
                If Not img Is Nothing Then
                    img.Dispose()
                End If
            End Try
        End If
    End Sub
    'set the image of the picturebox
    Private Sub SetPictureBoxImage(ByVal pb As PictureBox, ByVal img As Image)
        pb.Image = img
    End Sub
    'return the location of the image displayed at the passed index
    Public Function GetImageLocation(ByVal index As Integer) As String
        Return CStr(GetLabel(GetPictureBox(index)).Tag)
    End Function

    'continues loading thumbnails that have not already been loaded.
    Public Sub LoadThumbnailsAsync()
        ' A background thread does not keep the application running on exit.
        thrdLoadThumbNails = New System.Threading.Thread(AddressOf LoadThumbnailsAsyncHelper)
        thrdLoadThumbNails.IsBackground = True
        thrdLoadThumbNails.Start()

    End Sub
    Private Sub LoadThumbnailsAsyncHelper()
        ' A picture whose load failed still has no image, so a later call tries it again. A
        ' picture removed meanwhile ends the pass.
        Try
            For I As Integer = 0 To pictureBoxNumber - 1
                Dim picb As PictureBox = Me.GetPictureBox(I)
                If picb.Image Is Nothing Then LoadPictureBox(picb)
                Threading.Thread.Sleep(0)
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Valid indexes run from 0 to PictureCount - 1.
    ''' </summary>
    Public ReadOnly Property PictureCount() As Integer
        Get
            Return pictureBoxNumber
        End Get
    End Property

#End Region
    'constructor, initialise vars + public properties
    Public Sub New()
        'initialise the form
        InitializeComponent()
        'initialise properties
        Me.iSelectedIndex = -1
        Me.sSelectedImageLocation = ""
        Me.pictureBoxOffset = Me.FilmStripPanel.Padding.Right
        Me.sDateTimeFormat = ""
    End Sub
End Class
