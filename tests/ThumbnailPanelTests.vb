' Tests ThumbnailPanel through its grid of cells: file names and paths, thumbnails and tooltips,
' selection by click or by index with vertical scrolling, clearing while the loader runs, and the
' column count. Each cell is an OuterPanelN inside the grid container, which is the control's
' first child.
Imports System.Drawing.Imaging

Public Class ThumbnailPanelTests

    ''' <summary>
    ''' PanelN, LabelN and the PictureBox named by the bare index are all direct children of
    ''' OuterPanelN, so one lookup in the outer panel finds any part.
    ''' </summary>
    Private Shared Function Cell(ByVal tp As ThumbnailPanel, ByVal i As Integer, ByVal sPart As String) As Control
        Dim outer As Control = tp.Controls(0).Controls("OuterPanel" & i)
        Return outer.Controls(If(sPart = "Picture", CStr(i), sPart & i))
    End Function

    <Fact>
    Public Sub AddPicture_ShowsFileNameAndCountsCells()
        Dim sFolder As String = NewFolder()
        Dim tp As New ThumbnailPanel()
        ' Adding without loading needs no shown form; only the name and the location are checked.
        tp.AddPicture(MakeImage(sFolder, "one.png", 40, 30, ImageFormat.Png), False)
        tp.AddPicture(MakeImage(sFolder, "two.bmp", 40, 30, ImageFormat.Bmp), False)

        Assert.Equal(2, tp.PictureCount)
        Assert.Equal("two.bmp", Cell(tp, 1, "Label").Text)
        Assert.Equal(Path.Combine(sFolder, "two.bmp"), tp.GetImageLocation(1))
    End Sub

    <Fact>
    Public Sub AddPicture_LoadsThumbnailAndToolTip()
        Dim sFolder As String = NewFolder()
        Dim sFile As String = MakeJpegWithDate(sFolder, "dated.jpg", 400, 200, "2021:07:15 13:45:30")
        Dim tp As New ThumbnailPanel()
        tp.DateTimeFormat = "yyyy-MM-dd HH:mm"
        Using frm As Form = ShowOnForm(tp)
            tp.AddPicture(sFile, True)
            Dim pb As PictureBox = Cell(tp, 0, "Picture")
            Assert.True(WaitFor(Function() pb.Image IsNot Nothing AndAlso ToolTipOf(tp, Cell(tp, 0, "Label")) <> ""))

            ' 400 x 200 fits to 188 x 94, the same 0.47 scale that ResizeImage gives for a longer
            ' side of 188.
            Assert.Equal(New Size(188, 94), pb.Image.Size)
            Dim sExpected As String = "Dimensions: 400 x 200" & vbCrLf & "Date Picture Taken: 2021-07-15 13:45:30" & vbCrLf & _
                                      "Type: JPEG Image" & vbCrLf & "Size: " & EXIF.GetFileSizeString(New FileInfo(sFile).Length)
            ' The picture box, the inner panel and the label all carry the same tooltip, so
            ' hovering any part of the cell shows it.
            Assert.Equal(sExpected, ToolTipOf(tp, pb))
            Assert.Equal(sExpected, ToolTipOf(tp, Cell(tp, 0, "Panel")))
            Assert.Equal(sExpected, ToolTipOf(tp, Cell(tp, 0, "Label")))
        End Using
    End Sub

    <Fact>
    Public Sub LoadThumbnailsAsync_LoadsEveryCell()
        Dim sFolder As String = NewFolder()
        Dim tp As New ThumbnailPanel()
        Using frm As Form = ShowOnForm(tp)
            For i As Integer = 0 To 2
                tp.AddPicture(MakeImage(sFolder, i & ".gif", 50, 80, ImageFormat.Gif), False)
            Next
            tp.LoadThumbnailsAsync()

            Assert.True(WaitFor(Function() Enumerable.Range(0, 3).All(Function(i) CType(Cell(tp, i, "Picture"), PictureBox).Image IsNot Nothing)))
            ' The type line follows each file's format, giving GIF Image here where the JPEG test
            ' gets JPEG Image.
            Assert.Contains("Type: GIF Image", ToolTipOf(tp, Cell(tp, 2, "Picture")))
        End Using
    End Sub

    <Fact>
    Public Sub Select_HighlightsScrollsAndRaisesEvents()
        Dim sFolder As String = NewFolder()
        Dim tp As New ThumbnailPanel()
        Dim iChanged, iClicked As Integer
        AddHandler tp.SelectedIndexChanged, Sub() iChanged += 1
        AddHandler tp.OnImageClicked, Sub() iClicked += 1
        Using frm As Form = ShowOnForm(tp)
            For i As Integer = 0 To 3
                tp.AddPicture(MakeImage(sFolder, i & ".png", 20, 20, ImageFormat.Png), False)
            Next
            Application.DoEvents()

            ' A click on a label selects its cell and raises both events.
            ClickOn(Cell(tp, 1, "Label"))
            Assert.Equal(1, tp.SelectedIndex)
            Assert.Equal(Path.Combine(sFolder, "1.png"), tp.SelectedImageLocation)
            Assert.Equal(Color.SandyBrown, Cell(tp, 1, "Panel").BackColor)
            ' Here the selection shows on the inner panel, which turns SandyBrown with a single
            ' border; the filmstrip colors its label instead.
            Assert.Equal(BorderStyle.FixedSingle, CType(Cell(tp, 1, "Panel"), Panel).BorderStyle)
            Assert.Equal({1, 1}, {iChanged, iClicked})

            ' A click on a panel moves the highlight.
            ClickOn(Cell(tp, 0, "Panel"))
            Assert.Equal(0, tp.SelectedIndex)
            ' Only one cell is highlighted at a time, so selecting cell 0 turns cell 1's panel
            ' back to White.
            Assert.Equal(Color.White, Cell(tp, 1, "Panel").BackColor)

            ' Setting the index selects without a click and scrolls the cell into view, down and back.
            tp.SelectedIndex = 3
            ' Setting the index raises SelectedIndexChanged but not OnImageClicked, which makes
            ' the counts 3 changes and 2 clicks.
            Assert.Equal({3, 3, 2}, {tp.SelectedIndex, iChanged, iClicked})
            ' Scrolling down lines up the last cell's bottom with the container's bottom;
            ' scrolling back puts cell 0 at the top.
            Assert.Equal(tp.Controls(0).Height, tp.Controls(0).Controls("OuterPanel3").Bottom)
            tp.SelectedIndex = 0
            Assert.Equal(0, tp.Controls(0).Controls("OuterPanel0").Top)

            ' An index with no cell is ignored; a negative one only clears the highlight.
            tp.SelectedIndex = 9
            tp.SelectedIndex = -1
            ' Index 9 is past the four cells and changes nothing. -1 removes the highlight but
            ' keeps SelectedIndex at 0 and raises no change, so the count stays 4.
            Assert.Equal({0, 4}, {tp.SelectedIndex, iChanged})
            Assert.Equal(Color.White, Cell(tp, 0, "Panel").BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveAllPictures_StopsLoaderAndEmptiesGrid()
        Dim sFolder As String = NewFolder()
        Dim tp As New ThumbnailPanel()
        Using frm As Form = ShowOnForm(tp)
            For i As Integer = 0 To 5
                tp.AddPicture(MakeImage(sFolder, i & ".jpg", 900, 700, ImageFormat.Jpeg), False)
            Next
            tp.LoadThumbnailsAsync()
            Dim cell0 As Control = tp.Controls(0).Controls("OuterPanel0")
            ' Clearing straight after the loader starts on six large JPEGs must leave no cells or
            ' columns behind.
            tp.RemoveAllPictures()

            Assert.Equal(0, tp.PictureCount)
            Assert.True(cell0.IsDisposed)
            Assert.Equal(0, tp.Controls(0).Controls.Count)
            Assert.Equal(0, tp.GetColumnCount())

            ' The grid is usable again, numbered from 0.
            tp.AddPicture(Path.Combine(sFolder, "5.jpg"), False)
            ' Numbering restarts at 0, so the re-added file is found at index 0.
            Assert.Equal(Path.Combine(sFolder, "5.jpg"), tp.GetImageLocation(0))
        End Using
    End Sub

    <Fact>
    Public Sub GetColumnCount_CountsCellsInFirstRow()
        Dim sFolder As String = NewFolder()
        Dim tp As New ThumbnailPanel()
        tp.Size = New Size(700, 300)
        Using frm As Form = ShowOnForm(tp)
            For i As Integer = 0 To 4
                tp.AddPicture(MakeImage(sFolder, i & ".bmp", 10, 10, ImageFormat.Bmp), False)
            Next
            Application.DoEvents()

            ' After the pumped layout, the first row of the 700-pixel-wide grid holds three of the
            ' five cells.
            Assert.Equal(3, tp.GetColumnCount())
        End Using
    End Sub

End Class
