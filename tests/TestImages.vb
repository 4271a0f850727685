' Makes the image files the tests load, at run time, and drives the controls on a shown Form:
' the loaders Invoke from worker threads, so the tests pump messages while they wait.
Imports System.Drawing.Imaging
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestImages

    Public Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "zalreria-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    Public Function MakeImage(ByVal sFolder As String, ByVal sName As String, ByVal w As Integer, ByVal h As Integer, ByVal format As ImageFormat) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        Using bmp As New Bitmap(w, h)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.SteelBlue)
            End Using
            bmp.Save(sFile, format)
        End Using
        Return sFile
    End Function

    ''' <summary>
    ''' A JPEG whose APP1 segment holds an EXIF IFD with DateTimeOriginal set to sDate.
    ''' </summary>
    Public Function MakeJpegWithDate(ByVal sFolder As String, ByVal sName As String, ByVal w As Integer, ByVal h As Integer, ByVal sDate As String) As String
        Dim sFile As String = MakeImage(sFolder, sName, w, h, ImageFormat.Jpeg)
        Dim value() As Byte = Text.Encoding.ASCII.GetBytes(sDate & ChrW(0))
        Dim tiff As New MemoryStream()
        Dim wr As New BinaryWriter(tiff)
        ' Little-endian TIFF header, IFD0 at 8 with one entry pointing to the EXIF IFD at 26,
        ' which holds DateTimeOriginal (ASCII) whose text follows at 44.
        wr.Write(New Byte() {&H49, &H49, &H2A, 0}) : wr.Write(8)
        wr.Write(CUShort(1)) : wr.Write(CUShort(&H8769)) : wr.Write(CUShort(4)) : wr.Write(1) : wr.Write(26) : wr.Write(0)
        wr.Write(CUShort(1)) : wr.Write(CUShort(&H9003)) : wr.Write(CUShort(2)) : wr.Write(value.Length) : wr.Write(44) : wr.Write(0)
        wr.Write(value)
        Dim app1() As Byte = Text.Encoding.ASCII.GetBytes("Exif" & ChrW(0) & ChrW(0)).Concat(tiff.ToArray()).ToArray()
        Dim jpeg() As Byte = File.ReadAllBytes(sFile)
        Dim header() As Byte = {&HFF, &HD8, &HFF, &HE1, CByte((app1.Length + 2) \ 256), CByte((app1.Length + 2) Mod 256)}
        File.WriteAllBytes(sFile, header.Concat(app1).Concat(jpeg.Skip(2)).ToArray())
        Return sFile
    End Function

    Public Function ShowOnForm(ByVal ctl As Control) As Form
        Dim frm As New Form()
        frm.ClientSize = New Size(Math.Max(ctl.Width, 200), Math.Max(ctl.Height, 200))
        frm.Controls.Add(ctl)
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until condition() OrElse Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return condition()
    End Function

    ''' <summary>
    ''' Raises the control's Click as a mouse click would, through the handlers the control wired.
    ''' </summary>
    Public Sub ClickOn(ByVal ctl As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctl, New Object() {EventArgs.Empty})
    End Sub

    Public Function ToolTipOf(ByVal owner As Control, ByVal ctl As Control) As String
        Dim tip As ToolTip = owner.GetType().GetProperty("ToolTip1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner)
        Return tip.GetToolTip(ctl)
    End Function

End Module
