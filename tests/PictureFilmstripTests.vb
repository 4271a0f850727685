' Tests PictureFilmstrip through its child controls: cell layout taken from the control's height,
' thumbnail and tooltip loading, selection with horizontal scrolling and events, and clearing.
' Loading tests host the control on a shown Form and pump messages in WaitFor, because the loaders
' Invoke from worker threads.
Imports System.Drawing.Imaging

Public Class PictureFilmstripTests

    ''' <summary>
    ''' Looks up a cell part in the strip, the filmstrip's first child. PanelN is the square panel
    ''' and holds a PictureBox named by the bare index; LabelN sits in the strip itself.
    ''' </summary>
    Private Shared Function Cell(ByVal fs As PictureFilmstrip, ByVal i As Integer, ByVal sPart As String) As Control
        Dim pnl As Control = fs.Controls(0).Controls("Panel" & i)
        Return If(sPart = "Panel", pnl, If(sPart = "Picture", pnl.Controls(CStr(i)), fs.Controls(0).Controls("Label" & i)))
    End Function

    <Fact>
    Public Sub AddPicture_MakesSquareCellsFromHeight()
        Dim sFolder As String = NewFolder()
        Dim fs As New PictureFilmstrip()
        fs.Height = 200
        fs.AddPicture(MakeImage(sFolder, "one.png", 40, 30, ImageFormat.Png), False)
        fs.AddPicture(MakeImage(sFolder, "two.gif", 40, 30, ImageFormat.Gif), False)

        Assert.Equal(2, fs.PictureCount)
        Assert.Equal("two.gif", Cell(fs, 1, "Label").Text)
        Assert.Equal(Path.Combine(sFolder, "two.gif"), fs.GetImageLocation(1))
        Dim pnl As Control = Cell(fs, 1, "Panel")
        ' Cells are square, and the label lies below its panel within the filmstrip's height. The
        ' next cell starts one pixel past the previous cell's right edge.
        Assert.Equal(pnl.Width, pnl.Height)
        Assert.InRange(Cell(fs, 1, "Label").Bottom, pnl.Bottom + 1, fs.Height)
        Assert.Equal(Cell(fs, 0, "Panel").Right + 1, pnl.Left)
    End Sub

    <Fact>
    Public Sub AddPicture_LoadsThumbnailAndToolTip()
        Dim sFolder As String = NewFolder()
        Dim sFile As String = MakeJpegWithDate(sFolder, "wide.jpg", 300, 100, "2020:02:29 08:05:09")
        Dim fs As New PictureFilmstrip()
        fs.DateTimeFormat = "yyyy-MM-dd HH:mm"
        Using frm As Form = ShowOnForm(fs)
            fs.AddPicture(sFile, True)
            Dim pb As PictureBox = Cell(fs, 0, "Picture")
            ' The wait covers both the image and the label's tooltip, so the asserts below see a
            ' finished cell.
            Assert.True(WaitFor(Function() pb.Image IsNot Nothing AndAlso ToolTipOf(fs, Cell(fs, 0, "Label")) <> ""))

            ' The thumbnail is scaled so that its width, the longer side of the 300 x 100 picture,
            ' equals the picture box's longer side.
            Assert.Equal(Math.Max(pb.Width, pb.Height), pb.Image.Width)
            ' The picture box and the panel share one tooltip text: source dimensions, EXIF date,
            ' type, and the file size as GetFileSizeString formats it.
            Dim sExpected As String = "Dimensions: 300 x 100" & vbCrLf & "Date Picture Taken: 2020-02-29 08:05:09" & vbCrLf & _
                                      "Type: JPEG Image" & vbCrLf & "Size: " & EXIF.GetFileSizeString(New FileInfo(sFile).Length)
            Assert.Equal(sExpected, ToolTipOf(fs, pb))
            Assert.Equal(sExpected, ToolTipOf(fs, Cell(fs, 0, "Panel")))
        End Using
    End Sub

    <Fact>
    Public Sub LoadThumbnailsAsync_LoadsEveryCell()
        Dim sFolder As String = NewFolder()
        Dim fs As New PictureFilmstrip()
        Using frm As Form = ShowOnForm(fs)
            For i As Integer = 0 To 2
                fs.AddPicture(MakeImage(sFolder, i & ".bmp", 60, 40, ImageFormat.Bmp), False)
            Next
            fs.LoadThumbnailsAsync()

            Assert.True(WaitFor(Function() Enumerable.Range(0, 3).All(Function(i) CType(Cell(fs, i, "Picture"), PictureBox).Image IsNot Nothing)))
        End Using
    End Sub

    <Fact>
    Public Sub Select_ScrollsHorizontallyAndRaisesEvents()
        Dim sFolder As String = NewFolder()
        Dim fs As New PictureFilmstrip()
        Dim iChanged, iClicked As Integer
        AddHandler fs.SelectedIndexChanged, Sub() iChanged += 1
        AddHandler fs.OnImageClicked, Sub() iClicked += 1
        Using frm As Form = ShowOnForm(fs)
            For i As Integer = 0 To 5
                fs.AddPicture(MakeImage(sFolder, i & ".png", 20, 20, ImageFormat.Png), False)
            Next
            Application.DoEvents()
            Dim strip As Panel = CType(fs.Controls(0), Panel)

            ClickOn(Cell(fs, 2, "Picture"))
            ' A click raises SelectedIndexChanged and OnImageClicked once each, and the selected
            ' cell's label turns SandyBrown.
            Assert.Equal({2, 1, 1}, {fs.SelectedIndex, iChanged, iClicked})
            Assert.Equal(Path.Combine(sFolder, "2.png"), fs.SelectedImageLocation)
            Assert.Equal(Color.SandyBrown, Cell(fs, 2, "Label").BackColor)

            ' A cell past the right edge is scrolled into view.
            Assert.True(Cell(fs, 4, "Panel").Right > strip.Width)
            fs.SelectedIndex = 4
            ' A negative scroll X shows the strip has scrolled right until cell 4 fits wholly
            ' inside it, and the old selection's panel is back to White.
            Assert.True(strip.AutoScrollPosition.X < 0)
            Assert.InRange(Cell(fs, 4, "Panel").Left, 0, strip.Width - Cell(fs, 4, "Panel").Width)
            Assert.Equal(Color.White, Cell(fs, 2, "Panel").BackColor)

            ' The first cell, now past the left edge, scrolls the strip back.
            Assert.True(Cell(fs, 0, "Panel").Left < 0)
            fs.SelectedIndex = 0
            Assert.InRange(Cell(fs, 0, "Panel").Left, 0, strip.Width - Cell(fs, 0, "Panel").Width)
            ' Setting SelectedIndex raises only SelectedIndexChanged, so the two settings bring
            ' the change count to 3 while the click count stays at 1.
            Assert.Equal({0, 3, 1}, {fs.SelectedIndex, iChanged, iClicked})
        End Using
    End Sub

    <Fact>
    Public Sub RemoveAllPictures_ClearsStripAndSelection()
        Dim sFolder As String = NewFolder()
        Dim fs As New PictureFilmstrip()
        Using frm As Form = ShowOnForm(fs)
            For i As Integer = 0 To 2
                fs.AddPicture(MakeImage(sFolder, i & ".jpg", 800, 600, ImageFormat.Jpeg), False)
            Next
            fs.LoadThumbnailsAsync()
            fs.SelectedIndex = 1
            Dim pnl As Control = Cell(fs, 1, "Panel")
            ' Clearing comes straight after the loader starts on three large JPEGs, and it must
            ' still leave no cells, selection or location behind.
            fs.RemoveAllPictures()

            Assert.Equal({-1, 0, 0}, {fs.SelectedIndex, fs.PictureCount, fs.Controls(0).Controls.Count})
            Assert.True(pnl.IsDisposed)
            Assert.Equal("", fs.SelectedImageLocation)

            ' A new first cell starts again at the strip's left.
            fs.AddPicture(Path.Combine(sFolder, "2.jpg"), False)
            ' After clearing, the next cell is placed from the strip's start again, at an offset
            ' equal to the strip's Padding.Right.
            Assert.Equal(fs.Controls(0).Padding.Right, Cell(fs, 0, "Panel").Left)
        End Using
    End Sub

End Class
