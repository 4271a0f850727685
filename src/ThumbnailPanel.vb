' Shows image files as a wrapping grid of cells in the FlowLayoutPanel pnlThumbnail, where each
' cell is an outer panel holding a picture box, an inner backing panel and a file-name label. The
' parts of a cell are linked only by a shared number: the picture box is named with it, the others
' with "OuterPanel", "Panel" or "Label" before it, and the lookup helpers rebuild these names to
' move from one part to another. The label's Tag holds the full path, and that is where the
' loaders and the selection code read it. Images are decoded on worker threads, either one per
' picture from AddPicture or in one pass from LoadThumbnailsAsync, whose loader holds the
' LoadThumbnails event that RemoveAllPictures also waits on before it clears the grid. A click on
' any part of a cell is turned into its picture box and goes through SelectedIndexChange, which
' moves the highlight and raises the events.
Imports System.Threading

Public Class ThumbnailPanel

    Public Event OnImageClicked(ByVal sender As Object, ByVal e As EventArgs)
    Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Number given to the next cell and also the count of cells added; only RemoveAllPictures
    ''' resets it, and the loader uses it as its loop bound.
    ''' </summary>
    Private pictureBoxNumber As Integer = 0
    ''' <summary>
    ''' Size of the inner panel; with its 4 px padding, the picture box ends up 188 x 188.
    ''' </summary>
    Private iPictureBoxWidth As Integer = 196
    Private iPictureBoxHeight As Integer = 196
    ''' <summary>
    ''' Overwritten by each AddPicture; only the last segment is read.
    ''' </summary>
    Private folderparts() As String

    ''' <summary>
    ''' -1 means no cell is selected.
    ''' </summary>
    Private iSelectedIndex As Integer
    Private sSelectedImageLocation As String

    Private sDateTimeFormat As String

    Private thrdLoadThumbNails As Threading.Thread
    ''' <summary>
    ''' VB Collection, so indexing is 1-based and the loops run 1 To Count; the loader threads
    ''' started by AddPicture and LoadThumbnailsAsync are added.
    ''' </summary>
    Private thrdCollection As Collection

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        iSelectedIndex = -1
        sSelectedImageLocation = ""

        sDateTimeFormat = ""

        thrdCollection = New Collection

    End Sub

    Public Property DateTimeFormat() As String
        Get
            Return sDateTimeFormat
        End Get
        Set(ByVal Value As String)
            sDateTimeFormat = Value
        End Set
    End Property

    Public Property SelectedIndex() As Integer
        Get
            Return iSelectedIndex
        End Get
        Set(ByVal value As Integer)

            ' A negative value only removes the highlight; the stored index, the location and the
            ' event are left as they were. An index with no cell yields Nothing, which
            ' SelectedIndexChange ignores.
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

        Try

            ' pnl is the inner panel, so pnl.Parent is the whole outer cell, whose Y is
            ' measured from the visible top of the scrolled area.
            Dim pnl As Panel = GetPanel(pb)
            Dim lbl As Label = GetLabel(pb)

            If Selected Then

                ' AutoScrollPosition reads back negative but is set positive, hence Math.Abs; e.g.
                ' scroll -300, cell at Y=-50, padding 0 gives 300 + (-50) = 250, which puts the
                ' cell's top at the top edge.
                If pnl.Parent.Location.Y < pnlThumbnail.Padding.Top Then
                    pnlThumbnail.AutoScrollPosition = New System.Drawing.Point(pnlThumbnail.AutoScrollPosition.X, Math.Abs(pnlThumbnail.AutoScrollPosition.Y) + (pnl.Parent.Location.Y - pnlThumbnail.Padding.Top))
                ElseIf pnl.Parent.Location.Y + pnl.Parent.Height > pnlThumbnail.Height - pnlThumbnail.Padding.Bottom Then
                    ' Cell below the view: e.g. scroll 0, cell height 200 at Y=100, view height
                    ' 136, padding 0 gives 0 + 200 - (136 - 100) = 164, so the cell moves to Y=-64
                    ' and its bottom meets the bottom edge.
                    pnlThumbnail.AutoScrollPosition = New System.Drawing.Point(pnlThumbnail.AutoScrollPosition.X, (Math.Abs(pnlThumbnail.AutoScrollPosition.Y) + pnl.Parent.Height) + pnlThumbnail.Padding.Bottom * 2 - (pnlThumbnail.Height - pnl.Parent.Location.Y))
                End If

            End If

            pnl.BackColor = CType(IIf(Selected, Color.SandyBrown, Color.White), Color)
            pnl.BorderStyle = CType(IIf(Selected, BorderStyle.FixedSingle, BorderStyle.None), BorderStyle)
            ' Keeps the picture box drawn above its backing panel.
            pnl.SendToBack()

            lbl.BackColor = CType(IIf(Selected, Color.SandyBrown, Color.White), Color)
            lbl.BorderStyle = CType(IIf(Selected, BorderStyle.FixedSingle, BorderStyle.None), BorderStyle)
            lbl.Refresh()
        Catch ex As Exception
        End Try

    End Sub

    Protected Sub Image_Click(ByVal sender As Object, ByVal e As EventArgs) 'Accessed via controls.
        ' Selection is updated before OnImageClicked, so handlers already see the new
        ' SelectedIndex; label and panel clicks arrive here already turned into the picture box.
        SelectedIndexChange(sender, e)
        RaiseEvent OnImageClicked(Me, e)
    End Sub

    Protected Sub Label_Click(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf sender Is Label Then
            Dim lbl As Label = CType(sender, Label)
            Image_Click(GetPictureBox(lbl), e)
        End If
    End Sub

    Protected Sub Panel_Click(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf sender Is Panel Then
            Dim pnl As Panel = CType(sender, Panel)
            Image_Click(GetPictureBox(pnl), e)
        End If
    End Sub

    ''' <summary>
    ''' Any sender that is not a PictureBox, including Nothing, does nothing. Choosing the same cell
    ''' again still raises SelectedIndexChanged.
    ''' </summary>
    Protected Sub SelectedIndexChange(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf sender Is PictureBox Then

            If iSelectedIndex > -1 Then
                SetPictureBoxSelected(GetPictureBox(iSelectedIndex), False)
            End If

            Dim pb As PictureBox = CType(sender, PictureBox)

            SetPictureBoxSelected(pb, True)

            ' The picture box's Name is its number as text, so this recovers the index.
            iSelectedIndex = CInt(pb.Name)
            sSelectedImageLocation = CType(GetLabel(pb).Tag, String)

            RaiseEvent SelectedIndexChanged(Me, e)
        End If
    End Sub

    Public Sub RemoveAllPictures()

        Dim iCount As Integer

        ' All threads are aborted first and joined afterwards, so none is still running when the
        ' controls are cleared.
        For iCount = 1 To thrdCollection.Count
            If Not thrdCollection.Item(iCount) Is Nothing AndAlso TypeOf (thrdCollection.Item(iCount)) Is System.Threading.Thread Then
                CType(thrdCollection.Item(iCount), System.Threading.Thread).Abort()
            End If
        Next

        For iCount = 1 To thrdCollection.Count
            If Not thrdCollection.Item(iCount) Is Nothing AndAlso TypeOf (thrdCollection.Item(iCount)) Is System.Threading.Thread Then
                CType(thrdCollection.Item(iCount), System.Threading.Thread).Join()
            End If
        Next

        thrdCollection.Clear()

        Try
            ' If a loader holds the event, this blocks until its Finally releases it; the Set in
            ' Finally leaves the event signalled for the next load.
            LoadThumbnails.WaitOne()
            ' The removed cells are disposed with their images and label fonts.
            Dim cells(pnlThumbnail.Controls.Count - 1) As Control
            pnlThumbnail.Controls.CopyTo(cells, 0)
            pnlThumbnail.Controls.Clear()
            For Each cell As Control In cells
                Dim fonts As New List(Of Font)
                For Each part As Control In cell.Controls
                    If TypeOf part Is PictureBox AndAlso Not CType(part, PictureBox).Image Is Nothing Then CType(part, PictureBox).Image.Dispose()
                    If TypeOf part Is Label Then fonts.Add(part.Font)
                Next
                cell.Dispose()
                fonts.ForEach(Sub(f) f.Dispose())
            Next
            pictureBoxNumber = 0
            iSelectedIndex = -1
            sSelectedImageLocation = ""
        Catch ex As Exception
        Finally
            LoadThumbnails.Set()
        End Try

    End Sub

    '//////////////////////////////////////////////////
    Private Function ThumbnailCallback() As Boolean

        ' Returning False means GetThumbnailImage is never asked to stop early.
        Return False

    End Function

    Public Function AddPicture(ByVal ImagePath As String, ByVal LoadThumbNail As Boolean) As Boolean

        Dim outer As New Panel()
        Dim inner As New Panel()
        Dim pb As New PictureBox()
        Dim lbl As New Label()

        ' The label shows the text after the last directory separator; a path with none is shown
        ' whole.
        folderparts = ImagePath.Split(IO.Path.DirectorySeparatorChar)

        ' All names use the number before it is incremented, e.g. the third picture gets
        ' "OuterPanel2", "Panel2", "2" and "Label2".
        outer.Name = "OuterPanel" & pictureBoxNumber
        outer.Padding = New Padding(0)
        outer.Margin = New Padding(0)
        outer.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        outer.Controls.Add(pb)
        outer.Controls.Add(inner)
        outer.Controls.Add(lbl)
        '---------------------------------
        inner.Name = "Panel" & pictureBoxNumber
        inner.BackColor = Color.White
        inner.Padding = New Padding(4)
        inner.Margin = New Padding(0, 0, 1, 0)
        inner.Size = New Size(iPictureBoxWidth, iPictureBoxHeight)
        inner.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        inner.SendToBack()
        '---------------------------------
        pb.Name = pictureBoxNumber.ToString()
        ' 196 - (4 + 4) = 188 in each direction.
        pb.Size = New Size(inner.Size.Width - (inner.Padding.Left + inner.Padding.Right), inner.Size.Height - (inner.Padding.Top + inner.Padding.Bottom))
        pb.BackColor = Color.White
        pb.SizeMode = PictureBoxSizeMode.CenterImage
        pb.WaitOnLoad = False
        pb.Location = New Point(inner.Padding.Left, inner.Padding.Bottom)
        pb.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        pb.BringToFront()
        '---------------------------------
        lbl.Text = folderparts(folderparts.GetLength(0) - 1)
        lbl.Margin = New Padding(0, 1, 0, 0)
        lbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        lbl.Padding = New Padding(0, 0, 0, 2)
        lbl.Font = New Font("Tahoma", lbl.Font.Size)
        lbl.Name = "Label" & pictureBoxNumber
        lbl.Tag = ImagePath
        lbl.Dock = DockStyle.Bottom
        lbl.AutoEllipsis = True
        lbl.Location = New Point(inner.Location.X + inner.Margin.Left, inner.Location.Y + inner.Size.Height + inner.Margin.Bottom)
        lbl.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        ' Font height plus 2 px of bottom padding plus 1.
        lbl.Size = New Size(iPictureBoxWidth, lbl.Font.Height + lbl.Padding.Bottom + 1)
        '---------------------------------
        outer.Size = New Size(iPictureBoxWidth, inner.Height + inner.Margin.Top + inner.Margin.Bottom + lbl.Size.Height + lbl.Margin.Top + lbl.Margin.Bottom)

        AddHandler inner.Click, AddressOf Panel_Click
        AddHandler pb.Click, AddressOf Image_Click
        AddHandler lbl.Click, AddressOf Label_Click

        pnlThumbnail.Controls.Add(outer)

        pictureBoxNumber += 1

        If LoadThumbNail Then
            ' One background thread per picture, tracked in thrdCollection so RemoveAllPictures ends it.
            Dim thLoad As New Thread(AddressOf LoadPictureBox)
            thLoad.IsBackground = True
            thrdCollection.Add(thLoad)
            thLoad.Start(pb)
        End If

        Return True

    End Function

    Private Function GetLabel(ByVal pb As PictureBox) As Label

        Try
            ' ControlCollection returns Nothing for a missing key, so a missing cell throws here
            ' and the catch turns that into Nothing.
            Return CType(pnlThumbnail.Controls("OuterPanel" & pb.Name).Controls("Label" & pb.Name), Label)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Function GetPanel(ByVal pb As PictureBox) As Panel

        Try
            Return CType(pnlThumbnail.Controls("OuterPanel" & pb.Name).Controls("Panel" & pb.Name), Panel)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Function GetPictureBox(ByVal index As Integer) As PictureBox

        Try
            Return CType(pnlThumbnail.Controls("OuterPanel" & index).Controls(CStr(index)), PictureBox)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Function GetPictureBox(ByVal lbl As Label) As PictureBox

        ' Mid is 1-based: Len("Label") + 1 = 6, so "Label12" gives "12"; IsNumeric rejects any
        ' other name.
        Dim index As String = Mid(lbl.Name, Len("Label") + 1)

        If IsNumeric(index) Then
            Return CType(pnlThumbnail.Controls("OuterPanel" & index).Controls(index), PictureBox)
        End If

        Return Nothing

    End Function

    Private Function GetPictureBox(ByVal pnl As Panel) As PictureBox

        Dim index As String = Mid(pnl.Name, Len("Panel") + 1)

        If IsNumeric(index) Then
            Return CType(pnlThumbnail.Controls("OuterPanel" & index).Controls(index), PictureBox)
        End If

        Return Nothing

    End Function

    Private Function GetImageSize(ByVal ImageFileName As String) As Size

        Dim sz As New Size()
        Dim fs As IO.FileStream
        Dim img As Image

        Try
            fs = New IO.FileStream(ImageFileName, IO.FileMode.Open, IO.FileAccess.Read)
            img = Image.FromStream(fs, False, False)

            sz = New Size(img.Width, img.Height)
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

        ' Size(0, 0) when the file can't be opened or decoded.
        Return sz

    End Function

    Private Function GetThumbNailImage(ByVal ImageFileName As String, ByVal thumbWidth As Integer, ByVal thumbHeight As Integer) As Image
        Dim fs As IO.FileStream
        Dim img As Image
        Dim callBack As Image.GetThumbnailImageAbort = New Image.GetThumbnailImageAbort(AddressOf ThumbnailCallback)

        Try
            fs = New IO.FileStream(ImageFileName, IO.FileMode.Open, IO.FileAccess.Read)
            img = Image.FromStream(fs, False, False)

            Return img.GetThumbnailImage(thumbWidth, thumbHeight, callBack, IntPtr.Zero)
        Catch ex As Exception
            ' Nothing when the file can't be opened or decoded.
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

    '//////////////////////////////////////////////////
    Private Sub LoadPictureBox(ByVal obj As Object)

        ' Runs on a worker thread with the cell's picture box as the argument.
        If TypeOf (obj) Is PictureBox Then
            Dim setToolTip As New SetToolTipDelegate(AddressOf ToolTip1.SetToolTip)
            Dim pb As PictureBox = CType(obj, PictureBox)
            Dim sFileName As String
            Dim fs As IO.FileStream = Nothing
            Dim img As Image = Nothing
            Dim sToolTip As String

            Try
                '--------------------------
                ' get the image file's name
                '--------------------------
                sFileName = GetLabel(pb).Tag.ToString

                '---------------------
                ' load the picture box
                '---------------------
                fs = New IO.FileStream(sFileName, IO.FileMode.Open, IO.FileAccess.Read)
                ' Uses embedded colour management; read from the file, as Mono's libgdiplus keeps no
                ' EXIF tags of an image read from a stream.
                img = Image.FromFile(sFileName, True)

                sToolTip = "Dimensions: " & img.Width & " x " & img.Height & vbCrLf & _
                           "Date Picture Taken: " & Format(EXIF.GetDateTime(img), sDateTimeFormat.Replace("mm", "mm:ss")) & vbCrLf & _
                                       CType(IIf(EXIF.GetImageFileType(img) <> "", "Type: " & UCase(EXIF.GetImageFileType(img)) & " Image" & vbCrLf, ""), String) & _
                                       "Size: " & EXIF.GetFileSizeString(fs.Length)

                ' The tooltip belongs to the UI thread, so the same text is set through Invoke on
                ' all three parts of the cell.
                Me.Invoke(setToolTip, pb, sToolTip)
                Me.Invoke(setToolTip, GetPanel(pb), sToolTip)
                Me.Invoke(setToolTip, GetLabel(pb), sToolTip)

                ' Sleep(0) gives up the rest of the time slice to other ready threads between the
                ' heavy steps.
                Thread.Sleep(0)
                ' Target size is the longer side of the box; a copy of the original image is shown
                ' if resizing returns Nothing, as the original is disposed below.
                Dim imgResized As Image = EXIF.ResizeImage(img, Math.Max(pb.Height, pb.Width))
                Thread.Sleep(0)

                ' The picture box belongs to the UI thread, so the image is set through Invoke too.
                If Not imgResized Is Nothing Then
                    Me.Invoke(New PictureBoxImageMethod(AddressOf SetPictureBoxImage), pb, imgResized)
                Else
                    Me.Invoke(New PictureBoxImageMethod(AddressOf SetPictureBoxImage), pb, New Bitmap(img))
                End If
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
        End If

    End Sub

    Private Sub SetPictureBoxImage(ByVal pb As PictureBox, ByVal img As Image)

        Try
            pb.Image = img
        Catch ex As Exception
        End Try

    End Sub

    Public Function GetImageLocation(ByVal index As Integer) As String

        Return CType(GetLabel(GetPictureBox(index)).Tag, String)

    End Function

    ''' <summary>
    ''' Ends any loader still alive and waits for it, then starts a single fresh background loader,
    ''' so only one of them runs at a time.
    ''' </summary>
    Public Sub LoadThumbnailsAsync()

        Try
            Dim iCount As Integer

            For iCount = 1 To thrdCollection.Count
                If Not thrdCollection.Item(iCount) Is Nothing AndAlso TypeOf (thrdCollection.Item(iCount)) Is System.Threading.Thread Then
                    Dim thread As System.Threading.Thread = CType(thrdCollection.Item(iCount), System.Threading.Thread)
                    If thread.IsAlive Then
                        thread.Abort()
                    End If
                End If
            Next

            For iCount = 1 To thrdCollection.Count
                If Not thrdCollection.Item(iCount) Is Nothing AndAlso TypeOf (thrdCollection.Item(iCount)) Is System.Threading.Thread Then
                    CType(thrdCollection.Item(iCount), System.Threading.Thread).Join()
                End If
            Next

            thrdCollection.Clear()

            thrdLoadThumbNails = New System.Threading.Thread(AddressOf LoadThumbnailsAsyncHelper)
            thrdCollection.Add(thrdLoadThumbNails)

            Try
                thrdLoadThumbNails.IsBackground = True
                thrdLoadThumbNails.Start()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' Failures are shown to the user in a message box instead of being raised.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    Private LoadThumbNailsLock As New Object
    ''' <summary>
    ''' Starts signalled: one WaitOne gets through and resets it, and later callers block until Set
    ''' is called.
    ''' </summary>
    Private LoadThumbnails As New AutoResetEvent(True)

    Private Sub LoadThumbnailsAsyncHelper()

        Try
            LoadThumbnails.WaitOne()

            ' Only cells whose Image is still Nothing are loaded, so running it again skips
            ' finished cells.
            For iCount As Integer = 0 To (pictureBoxNumber - 1)
                Dim pb As PictureBox = GetPictureBox(iCount)

                If Not pb Is Nothing AndAlso pb.Image Is Nothing Then
                    LoadPictureBox(pb)
                End If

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

    ''' <summary>
    ''' Counts how many leading controls share the first control's Y, which is the length of the
    ''' first flowed row; e.g. Y values 4, 4, 4, 226 give 3.
    ''' </summary>
    Public Function GetColumnCount() As Integer

        Dim iColumnCount As Integer = 0

        If pnlThumbnail.Controls.Count = 0 Then
            Return 0
        End If

        Dim LastPictureBoxLocation As Integer = pnlThumbnail.Controls.Item(0).Location.Y
        Dim iCount As Integer

        For iCount = 0 To pnlThumbnail.Controls.Count - 1
            If pnlThumbnail.Controls.Item(iCount).Location.Y <> LastPictureBoxLocation Then
                Exit For
            End If

            iColumnCount = iColumnCount + 1
        Next

        Return iColumnCount

    End Function

    Public Delegate Sub PictureBoxImageMethod(ByVal pb As PictureBox, ByVal img As Image)
    ''' <summary>
    ''' Matches ToolTip.SetToolTip so that it can be passed to Invoke.
    ''' </summary>
    Public Delegate Sub SetToolTipDelegate(ByVal control As Control, ByVal caption As String)
    Private Delegate Sub DelegateSub(ByVal param As Object)
End Class
