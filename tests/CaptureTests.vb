Imports System.Drawing.Imaging
Imports CMon.TB.Imaging

' CaptureScreen and LoadCursor through the Windows stand-in in stubs/win32.
Public Class CaptureTests
    ''' <summary>
    ''' The form is borderless, at a fixed place and filled with one colour, so the whole window is
    ''' client area and every pixel in it is known. The loop pumps messages for about one second (50
    ''' × 20 ms) so that the window is painted before the screen is read.
    ''' </summary>
    Private Shared Function ShownForm() As Form
        Dim f As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual,
                                .Location = New Point(100, 120), .Size = New Size(160, 90), .BackColor = Color.FromArgb(30, 160, 90)}
        f.Show()
        For i As Integer = 1 To 50
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Next
        Return f
    End Function

    <Fact>
    Public Sub CaptureScreen_HoldsTheShownForm()
        Using f As Form = ShownForm()
            Dim screen As Bitmap = modImaging.CaptureScreen()
            Assert.Equal(Windows.Forms.Screen.PrimaryScreen.Bounds.Size, screen.Size)
            ' (80, 45) is the centre of the 160 × 90 form, away from any edge where neighbouring
            ' pixels could differ.
            Dim p As Point = f.PointToScreen(New Point(80, 45))
            Assert.Equal(f.BackColor.ToArgb, screen.GetPixel(p.X, p.Y).ToArgb)

            Dim file As String = IO.Path.GetTempFileName()
            ' The overload with a window handle writes a file. The checks below expect that file
            ' to be a PNG holding just this window, at the form's size.
            modImaging.CaptureScreen(f.Handle, file, ImageFormat.Png)
            Using png As New Bitmap(file)
                Assert.Equal(ImageFormat.Png.Guid, png.RawFormat.Guid)
                Assert.Equal(f.Size, png.Size)
                Assert.Equal(f.BackColor.ToArgb, png.GetPixel(80, 45).ToArgb)
            End Using
            IO.File.Delete(file)
        End Using
    End Sub

    <Fact>
    Public Sub LoadCursor_FromCurFileAndMissingFile()
        ' A 32x32 cursor of 1 bit a pixel: directory, entry, header, palette, XOR and AND bits.
        Dim ms As New IO.MemoryStream
        Dim w As New IO.BinaryWriter(ms)
        w.Write(CShort(0)) : w.Write(CShort(2)) : w.Write(CShort(1))
        w.Write(CByte(32)) : w.Write(CByte(32)) : w.Write(CByte(2)) : w.Write(CByte(0))
        ' 40 + 8 + 128 + 128 = 304 bytes of image data: the 40-byte header, two 4-byte palette
        ' colours and two 32-row masks of 4 bytes a row. The data starts at 22, after the 6-byte
        ' directory and the 16-byte entry.
        w.Write(CShort(4)) : w.Write(CShort(5)) : w.Write(40 + 8 + 128 + 128) : w.Write(22)
        ' The height 64 is twice 32 because the bitmap header counts the XOR and AND masks
        ' together.
        w.Write(40) : w.Write(32) : w.Write(64) : w.Write(CShort(1)) : w.Write(CShort(1))
        w.Write(0) : w.Write(256) : w.Write(0) : w.Write(0) : w.Write(2) : w.Write(0)
        w.Write(0) : w.Write(&HFFFFFF)
        For i As Integer = 0 To 127 : w.Write(CByte(If(i Mod 4 = 0, &HF0, 0))) : Next
        For i As Integer = 0 To 127 : w.Write(CByte(If(i Mod 4 = 0, &HF, &HFF))) : Next
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(file, ms.ToArray)

        Dim c As Cursor = modImaging.LoadCursor(file)
        Assert.NotNull(c)
        Assert.NotEqual(IntPtr.Zero, c.Handle)
        IO.File.Delete(file)
        ' Once the file is gone, LoadCursor returns Nothing instead of throwing.
        Assert.Null(modImaging.LoadCursor(file))
    End Sub
End Class
