Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports CMon.TB.Imaging

''' <summary>
''' Each Fact builds small bitmaps or byte arrays in memory, runs one modImaging routine and checks
''' single pixels, sizes or formats. Files are used only where the routine needs a path, and they
''' are deleted afterwards.
''' </summary>
Public Class ImagingTests
    ''' <summary>
    ''' Fills every pixel through SetPixel, so callers pass only formats that SetPixel can write; no
    ''' test passes an indexed format here.
    ''' </summary>
    Private Shared Function Filled(w As Integer, h As Integer, c As Color, Optional pf As PixelFormat = PixelFormat.Format32bppArgb) As Bitmap
        Dim bm As New Bitmap(w, h, pf)
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                bm.SetPixel(x, y, c)
            Next
        Next
        Return bm
    End Function

    ''' <summary>
    ''' Compares R, G and B only, ignoring alpha, within a tolerance for lossy or interpolated
    ''' results. CInt makes the subtraction Integer, so a negative difference reaches Abs instead of
    ''' failing in Byte arithmetic.
    ''' </summary>
    Private Shared Sub Near(expected As Color, actual As Color, Optional tolerance As Integer = 2)
        Assert.True(System.Math.Abs(CInt(expected.R) - actual.R) <= tolerance AndAlso System.Math.Abs(CInt(expected.G) - actual.G) <= tolerance AndAlso
                    System.Math.Abs(CInt(expected.B) - actual.B) <= tolerance, String.Format("expected {0}, got {1}", expected, actual))
    End Sub

    <Fact>
    Public Sub ColorToHexConverter_DropsAlpha()
        ' The alpha of 128 is dropped and the other channels become two upper-case digits each in
        ' R, G, B order: 10 gives 0A, 171 gives AB and 255 gives FF.
        Assert.Equal("0AABFF", modImaging.ColorToHexConverter(Color.FromArgb(128, 10, 171, 255)))
    End Sub

    <Fact>
    Public Sub RoundRect_CutsTheCorners()
        ' With radius 10 on a 100 by 50 rectangle the path starts and ends at (0, 10), just below
        ' the top-left arc, so the figure closes where it began; (1, 1) and (98, 48) lie in the
        ' cut-away corners.
        Using p As GraphicsPath = modImaging.RoundRect(New RectangleF(0, 0, 100, 50), 10)
            Assert.Equal(New PointF(0, 10), p.PathPoints.First)
            Assert.Equal(New PointF(0, 10), p.PathPoints.Last)
            Assert.True(p.IsVisible(50, 25))
            Assert.False(p.IsVisible(1, 1))
            Assert.False(p.IsVisible(98, 48))
        End Using
        ' With the extra arguments 0, 0, 0 the top-left corner stays cut while the bottom-right
        ' one becomes square, so (98, 48) is now inside.
        Using p As GraphicsPath = modImaging.RoundRect(New RectangleF(0, 0, 100, 50), 10, 0, 0, 0)
            Assert.False(p.IsVisible(1, 1))
            Assert.True(p.IsVisible(98, 48))
        End Using
    End Sub

    <Fact>
    Public Sub MaskImage_DarkMeansTransparent()
        ' The source is all red except one black pixel at (6, 1); the mask is grey 100 for x below
        ' 4 and grey 200 from x = 4 on.
        Dim src As Bitmap = Filled(8, 8, Color.Red)
        src.SetPixel(6, 1, Color.Black)
        Dim mask As New Bitmap(8, 8)
        For y As Integer = 0 To 7
            For x As Integer = 0 To 7
                mask.SetPixel(x, y, If(x < 4, Color.FromArgb(100, 100, 100), Color.FromArgb(200, 200, 200)))
            Next
        Next
        ' Where the mask is the darker grey the result is fully transparent; where it is the
        ' lighter grey the source colour is kept unchanged.
        Dim result As Bitmap = modImaging.MaskImage(src, mask)
        ' The result is 32bppArgb, which is what lets the masked pixels carry alpha 0.
        Assert.Equal(PixelFormat.Format32bppArgb, result.PixelFormat)
        Assert.Equal(0, result.GetPixel(1, 3).A)
        Assert.Equal(Color.Red.ToArgb, result.GetPixel(6, 3).ToArgb)
        ' Source black survives as (1,1,1) where the mask is light.
        Assert.Equal(Color.FromArgb(1, 1, 1).ToArgb, result.GetPixel(6, 1).ToArgb)
        ' A missing source or a missing mask gives Nothing instead of an exception.
        Assert.Null(modImaging.MaskImage(src, Nothing))
        Assert.Null(modImaging.MaskImage(Nothing, mask))
    End Sub

    <Fact>
    Public Sub SizeInRectWithRatio_Fits()
        ' The first size is the space and the second supplies the ratio: a square ratio in 400 by
        ' 200 is limited by the height and gives 200 by 200, while a 2:1 ratio in 200 by 400 is
        ' limited by the width and gives 200 by 100.
        Assert.Equal(New Size(200, 200), modImaging.SizeInRectWithRatio(New Size(400, 200), New Size(300, 300), True))
        Assert.Equal(New Size(200, 100), modImaging.SizeInRectWithRatio(New Size(200, 400), New Size(300, 150), False))
    End Sub

    ' Runs ChangeColor on a copy of the bytes of a w x 1 image at 24 bits a pixel.
    Private Shared Function Effect(pixels As Byte(), second As Byte(), w As Integer, ParamArray value As Integer()) As Byte()
        ' The copy keeps the caller's test data unchanged, so one array such as one can serve
        ' several effects.
        Dim a As Byte() = CType(pixels.Clone, Byte())
        ' A return of 0 means success; the negative codes for bad input are checked in
        ' ChangeColor_ErrorsAndFallbacks. Value(0) selects the effect and the values after it are
        ' its parameters.
        Assert.Equal(0, modImaging.ChangeColor(a, second, New Size(w, 1), PixelFormat.Format24bppRgb, value))
        Return a
    End Function

    <Fact>
    Public Sub ChangeColor_Effects()
        ' One pixel at 24 bits takes 3 bytes, and the row is padded to a stride of 4, so the last
        ' byte is padding.
        Dim one As Byte() = {10, 20, 30, 0}
        ' Effect 1 moves the three colour bytes round, 10, 20, 30 becoming 30, 10, 20, and leaves
        ' the padding byte at 0.
        Assert.Equal(New Byte() {30, 10, 20, 0}, Effect(one, Nothing, 1, 1, 1))
        ' Shadow: the third pixel mixes with the one Value(1) back: 175 - 0.5 * (0.5 * 40 + 100) = 115.
        Assert.Equal(115, Effect({100, 0, 0, 40, 0, 0, 100, 0, 0, 0, 0, 0}, Nothing, 3, 2, 1, 50)(6))
        ' Averaging with the forward neighbours only (÷3): 30, 60, 90 give 40, 70, 90.
        Dim avg As Byte() = Effect({30, 0, 0, 60, 0, 0, 90, 0, 0, 0, 0, 0}, Nothing, 3, 3, 0, 100, 0, 1)
        ' Offsets 0, 3 and 6 are the first byte of each of the three pixels; the last pixel has no
        ' forward neighbour and keeps its 90.
        Assert.Equal({40, 70, 90}, {CInt(avg(0)), avg(3), avg(6)})
        ' Grey from the bytes at offsets 2 and 1: (30 + 20) / 2.
        Assert.Equal(New Byte() {25, 25, 25, 0}, Effect(one, Nothing, 1, 4, 1, 1, 0))
        ' Morph: 25 % of the first and 75 % of the second.
        Assert.Equal(80, Effect({200, 0, 0, 0}, {40, 0, 0, 0}, 1, 5, 250)(0))
        ' Threshold: below 100 the colour Value(5), else Value(6).
        Dim low As Integer = Color.FromArgb(255, 1, 2, 3).ToArgb, high As Integer = Color.FromArgb(255, 7, 8, 9).ToArgb
        ' The dark pixel takes the low colour, whose R, G and B of 1, 2 and 3 are written in that
        ' order to bytes 0 to 2; the padding byte stays 0.
        Assert.Equal(New Byte() {1, 2, 3, 0}, Effect(one, Nothing, 1, 6, 1, 1, 1, 100, low, high))
        ' A pixel of 200 in every byte lies above the threshold and takes the high colour 7, 8, 9.
        Assert.Equal(New Byte() {7, 8, 9, 0}, Effect({200, 200, 200, 0}, Nothing, 1, 6, 1, 1, 1, 100, low, high))
        ' Saturation: the scaled difference, or the mix with the inverse stretched around 127.
        Assert.Equal(80, Effect({100, 0, 0, 0}, {60, 0, 0, 0}, 1, 7, 0, 200)(0))
        ' With Value(1) = 0 the line above gives (100 − 60) × 200 % = 80. Here the inverse of 55
        ' is 200 and the first byte is also 200, so any mix of them is 200; stretching it by 150 %
        ' around 127 gives 127 + 73 × 1.5 = 236.5, stored as 236.
        Assert.Equal(236, Effect({200, 0, 0, 0}, {55, 0, 0, 0}, 1, 7, 1, 150)(0))
        ' Adding the second image to the selected bytes, saturating at 255.
        Assert.Equal(New Byte() {255, 30, 5, 0}, Effect({200, 10, 5, 0}, {100, 20, 7, 0}, 1, 8, 0, 1, 1, 0))
    End Sub

    <Fact>
    Public Sub ChangeColor_ErrorsAndFallbacks()
        ' One 24bpp pixel with its padding byte, used as valid input while a single other argument
        ' is made invalid.
        Dim a As Byte() = {1, 2, 3, 0}
        ' The error codes: −1 for a missing pixel array, −2 for a width of 0, −3 for a negative
        ' height and −4 for a missing value array.
        Assert.Equal(-1, modImaging.ChangeColor(Nothing, Nothing, New Size(1, 1), PixelFormat.Format24bppRgb, {1, 1}))
        Assert.Equal(-2, modImaging.ChangeColor(a, Nothing, New Size(0, 1), PixelFormat.Format24bppRgb, {1, 1}))
        Assert.Equal(-3, modImaging.ChangeColor(a, Nothing, New Size(1, -1), PixelFormat.Format24bppRgb, {1, 1}))
        Assert.Equal(-4, modImaging.ChangeColor(a, Nothing, New Size(1, 1), PixelFormat.Format24bppRgb, Nothing))
        ' Morphing without a second array of the same length turns the effect off: all zero.
        Dim v As Integer() = {5, 500}
        ' New Byte(7) has eight elements against the four of a, so the lengths differ, just as
        ' when the second array is Nothing on the next line.
        Assert.Equal(New Byte() {0, 0, 0, 0}, Effect(a, New Byte(7) {}, 1, v))
        Assert.Equal(New Byte() {0, 0, 0, 0}, Effect(a, Nothing, 1, 5, 500))
        modImaging.ChangeColor(a, Nothing, New Size(1, 1), PixelFormat.Format24bppRgb, v)
        ' The fallback is written back into the caller's own value array, whose effect number is
        ' now 0.
        Assert.Equal(0, v(0))
        ' Up to 50 averaging passes round to none: the array stays as it was.
        Dim same As Byte() = a
        modImaging.ChangeColor(same, Nothing, New Size(1, 1), PixelFormat.Format24bppRgb, {3, 0, 50, 0})
        ' The variable still refers to the very array that was passed, so no new array was
        ' assigned to it.
        Assert.Same(a, same)
        ' Saturation with a factor of 0 or less takes 100 in the caller's array.
        Dim sat As Integer() = {7, 0, -5}
        ' The second array has the same four bytes as a, so the saturation effect runs, and its
        ' factor of −5 is replaced.
        modImaging.ChangeColor(a, {0, 0, 0, 0}, New Size(1, 1), PixelFormat.Format24bppRgb, sat)
        ' The replacement value of 100 is visible in the caller's array after the call.
        Assert.Equal(100, sat(2))
        ' At 32 bits a pixel the fourth byte is alpha.
        Dim argb As Byte() = {10, 20, 30, 40}
        modImaging.ChangeColor(argb, Nothing, New Size(1, 1), PixelFormat.Format32bppArgb, {1, 1})
        ' At 32 bits the three colour bytes move round as at 24 bits, while alpha 40 in the fourth
        ' byte keeps its place.
        Assert.Equal(New Byte() {30, 10, 20, 40}, argb)
    End Sub

    <Fact>
    Public Sub GrayScaleImage_AndAlpha()
        ' A 3 by 2 bitmap at 24 bits in which every pixel is R 31, G 20, B 10.
        Dim src As Bitmap = Filled(3, 2, Color.FromArgb(31, 20, 10), PixelFormat.Format24bppRgb)
        Dim grey As Bitmap = modImaging.GrayScaleImage(src)
        Assert.NotSame(src, grey)
        ' The colour 31, 20, 10 comes out as grey 20 in a new bitmap.
        Assert.Equal(Color.FromArgb(20, 20, 20).ToArgb, grey.GetPixel(2, 1).ToArgb)
        ' The source pixels are left as they were.
        Assert.Equal(Color.FromArgb(31, 20, 10).ToArgb, src.GetPixel(2, 1).ToArgb)
        ' Other formats are redrawn at 24 bits first.
        Dim p As Bitmap = modImaging.GrayScaleImage(Filled(2, 2, Color.FromArgb(90, 60, 30), PixelFormat.Format32bppPArgb))
        ' A 32bppPArgb source comes back at 24 bits, and 90, 60, 30 turn into grey 60.
        Assert.Equal(PixelFormat.Format24bppRgb, p.PixelFormat)
        Assert.Equal(Color.FromArgb(60, 60, 60).ToArgb, p.GetPixel(0, 0).ToArgb)
        Assert.Null(modImaging.GrayScaleImage(Nothing))

        ' Only 32bppPArgb bitmaps get the new alpha.
        Dim pargb As Bitmap = Filled(2, 2, Color.White, PixelFormat.Format32bppPArgb)
        ' Alpha 128 is written into a 32bppPArgb bitmap in place.
        modImaging.SetAlphaValueToImage(pargb, 128)
        Assert.Equal(128, pargb.GetPixel(1, 1).A)
        Dim argb As Bitmap = Filled(2, 2, Color.White)
        modImaging.SetAlphaValueToImage(argb, 128)
        ' A 32bppArgb bitmap is left at alpha 255.
        Assert.Equal(255, argb.GetPixel(1, 1).A)
    End Sub

    <Fact>
    Public Sub ImageDataInfoStructure_DescribesAndRebuilds()
        Dim src As Bitmap = Filled(3, 2, Color.FromArgb(200, 100, 50))
        ' The structure describes the pixel data of a 3 by 2 bitmap at 32 bits and reports 0 as
        ' its error number.
        Dim info As modImaging.ImageDataInfoStructure = modImaging.Bitmap_To_ImageDataInfoStructure(src)
        Assert.Equal(0, info.ErrorNumberOfFunction)
        ' The BitsPerPixel fields hold the byte counts 4 for the 32-bit source and 3 for the data
        ' as held. The stride is 3 pixels × 3 bytes = 9, rounded up to 12, and the data length is
        ' 12 × 2 rows = 24.
        Assert.Equal({3, 2, 12, 24, 4, 3}, {info.ImageWidth, info.ImageHeight, info.ImageStrideCurrent, info.ImageDataByteLenght, info.BitsPerPixelSource, info.BitsPerPixelCurrent})
        ' Read back the first pixel: libgdiplus steps 4 bytes a pixel through such 24bpp memory.
        Dim bm As Bitmap = modImaging.ImageDataInfoStructure_To_Bitmap(info)
        Dim c As Color = bm.GetPixel(0, 0)
        ' The rebuilt bitmap keeps the width and height recorded in the structure.
        Assert.Equal(New Size(3, 2), bm.Size)
        Assert.Equal(Color.FromArgb(200, 100, 50).ToArgb, c.ToArgb)
        ' A default structure, with no data and sizes of 0, gives Nothing.
        Assert.Null(modImaging.ImageDataInfoStructure_To_Bitmap(New modImaging.ImageDataInfoStructure))
    End Sub

    <Fact>
    Public Sub AlphaBlendPicture_ScalesTheOverlay()
        Dim white As Bitmap = Filled(4, 4, Color.White)
        ' Red is drawn over white at 25 %, and the result is the white bitmap itself, changed in
        ' place.
        Dim result As Bitmap = modImaging.AlphaBlendPicture(white, Filled(4, 4, Color.Red), 25)
        Assert.Same(white, result)
        ' Red stays 255, while green and blue fall to about 255 − 0.25 × 255 = 191.
        Near(Color.FromArgb(255, 191, 191), result.GetPixel(2, 2), 3)
        ' Without an overlay the base bitmap comes back unchanged; without a base the result is
        ' Nothing.
        Assert.Same(white, modImaging.AlphaBlendPicture(white, Nothing, 50))
        Assert.Null(modImaging.AlphaBlendPicture(Nothing, white, 50))
    End Sub

    <Fact>
    Public Sub RotatePicture_TurnsAndGrows()
        Dim src As New Bitmap(100, 50, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(src)
            ' The left square of the 100 by 50 bitmap is red and the right square is blue, so a
            ' turn shows up as a colour moving.
            g.FillRectangle(Brushes.Red, 0, 0, 50, 50)
            g.FillRectangle(Brushes.Blue, 50, 0, 50, 50)
        End Using
        ' An angle of 0 returns the very same bitmap and not a copy.
        Assert.Same(src, modImaging.RotatePicture(src, 0, Nothing, InterpolationMode.NearestNeighbor, True))
        ' 90 degrees clockwise: the left half goes to the top.
        Dim turned As Bitmap = modImaging.RotatePicture(src, 90, Nothing, InterpolationMode.NearestNeighbor, True)
        ' With growing on, a 90 degree turn swaps the width and height.
        Assert.Equal(New Size(50, 100), turned.Size)
        Assert.Equal(Color.Red.ToArgb, turned.GetPixel(25, 20).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, turned.GetPixel(25, 80).ToArgb)
        ' Without growing, the uncovered corners are grey 128.
        Dim kept As Bitmap = modImaging.RotatePicture(src, 45, Nothing, InterpolationMode.NearestNeighbor, False)
        ' With growing off the size stays 100 by 50 even at 45 degrees.
        Assert.Equal(New Size(100, 50), kept.Size)
        Assert.Equal(Color.FromArgb(128, 128, 128).ToArgb, kept.GetPixel(1, 1).ToArgb)
    End Sub

    <Fact>
    Public Sub IconsAndAssociatedImages()
        Dim ico As Icon = modImaging.IconFromBitmap(Filled(16, 16, Color.Green))
        ' The icon keeps the 16 by 16 size of the bitmap.
        Assert.Equal(New Size(16, 16), ico.Size)
        ' The CType casts pick the Bitmap overload here and the Image overload on the next line;
        ' Nothing gives Nothing.
        Assert.Null(modImaging.IconFromBitmap(CType(Nothing, Bitmap)))
        Assert.Equal(New Size(16, 16), modImaging.IconFromBitmap(CType(Filled(16, 16, Color.Green), Image)).Size)
        ' GetTempFileName creates an empty file, so the lookup of the associated image gets a path
        ' that exists.
        Dim file As String = IO.Path.GetTempFileName()
        ' Without a size the image is 16 by 16; with a size it comes back at that size, here 32 by
        ' 24.
        Assert.Equal(New Size(16, 16), modImaging.ImageFromAssociatedFile(New IO.FileInfo(file)).Size)
        Assert.Equal(New Size(32, 24), modImaging.ImageFromAssociatedFile(New IO.FileInfo(file), New Size(32, 24)).Size)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub LoadBitmapWithoutLock_CopiesAndDetaches()
        Dim file As String = IO.Path.GetTempFileName()
        ' A 5 by 4 orange PNG is written and then loaded both with drawing and without it.
        Filled(5, 4, Color.Orange).Save(file, ImageFormat.Png)
        For Each drawing As Boolean In {True, False}
            Dim bm As Bitmap = modImaging.LoadBitmapWithoutLock(file, drawing)
            Assert.Equal(New Size(5, 4), bm.Size)
            ' The bottom-right pixel proves that the whole image was read in either mode.
            Assert.Equal(Color.Orange.ToArgb, bm.GetPixel(4, 3).ToArgb)
        Next
        ' An indexed image is drawn into 32bppArgb.
        Filled(5, 4, Color.Orange).Save(file, ImageFormat.Gif)
        Dim gif As Bitmap = modImaging.LoadBitmapWithoutLock(file, True)
        ' An indexed GIF comes back as 32bppArgb.
        Assert.Equal(PixelFormat.Format32bppArgb, gif.PixelFormat)
        IO.File.WriteAllText(file, "no image")
        ' A file holding text that is no image gives Nothing, and so does a path that no longer
        ' exists.
        Assert.Null(modImaging.LoadBitmapWithoutLock(file, True))
        IO.File.Delete(file)
        Assert.Null(modImaging.LoadBitmapWithoutLock(file, True))
    End Sub

    <Fact>
    Public Sub FarbVerlauf_TopToBottom()
        ' Without colours the gradient runs from white at the top to grey at the bottom.
        Dim bm As Bitmap = modImaging.FarbVerlauf(New Size(10, 100))
        Near(Color.White, bm.GetPixel(5, 0), 6)
        ' The last row need not reach the end colour exactly, hence the looser tolerances at the
        ' bottom.
        Near(Color.Gray, bm.GetPixel(5, 99), 16)
        ' The colours are passed as ARGB integers, here red at the top and blue at the bottom.
        Dim rb As Bitmap = modImaging.FarbVerlauf(New Size(10, 100), Color.Red.ToArgb, Color.Blue.ToArgb)
        Near(Color.Red, rb.GetPixel(5, 0), 6)
        Near(Color.Blue, rb.GetPixel(5, 99), 30)
        ' White's ARGB is -1, the default marker: it gives grey.
        Dim toWhite As Bitmap = modImaging.FarbVerlauf(New Size(10, 100), Color.Red.ToArgb, Color.White.ToArgb)
        Dim toGrey As Bitmap = modImaging.FarbVerlauf(New Size(10, 100), Color.Red.ToArgb, Color.Gray.ToArgb)
        ' Passing white as the end colour gives the same bottom pixel as passing grey.
        Assert.Equal(toGrey.GetPixel(5, 99), toWhite.GetPixel(5, 99))
    End Sub

    <Fact>
    Public Sub SaveJpg_StreamAndFile()
        Dim src As Bitmap = Filled(8, 6, Color.Teal)
        ' The stream comes back with its position at the end, so it must be rewound before it is
        ' read.
        Dim ms As IO.MemoryStream = modImaging.SaveJpg(src, 80)
        Assert.Equal(ms.Length, ms.Position)
        ms.Position = 0
        Using jpg As Image = Image.FromStream(ms)
            ' The bytes decode as a JPEG of the same 8 by 6 size.
            Assert.Equal(ImageFormat.Jpeg.Guid, jpg.RawFormat.Guid)
            Assert.Equal(New Size(8, 6), jpg.Size)
        End Using
        Dim file As String = IO.Path.GetTempFileName()
        ' A quality of 200 still writes a JPEG file that can be opened.
        modImaging.SaveJpg(file, src, 200)
        Using jpg As New Bitmap(file)
            Assert.Equal(ImageFormat.Jpeg.Guid, jpg.RawFormat.Guid)
            ' Compression shifts the colour a little, hence the tolerance of 8.
            Near(Color.Teal, jpg.GetPixel(4, 3), 8)
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub CreateReScaledImage_KeepsTheRatio()
        Dim src As Bitmap = Filled(64, 48, Color.Navy)
        ' 50 % of 64 by 48 gives 32 by 24, and the solid colour stays exact down to the last
        ' pixel.
        Dim half As Bitmap = modImaging.CreateReScaledImage(src, 50)
        Assert.Equal(New Size(32, 24), half.Size)
        Assert.Equal(Color.Navy.ToArgb, half.GetPixel(31, 23).ToArgb)
        ' With True the result is exactly 10 by 7, although the 4:3 ratio would give 10 by 7.5.
        Assert.Equal(New Size(10, 7), modImaging.CreateReScaledImage(src, New Size(10, 7), True).Size)
        Dim same As Bitmap = modImaging.CreateReScaledImage(src, New Size(64, 48))
        ' Asking for the same size still yields a new bitmap.
        Assert.NotSame(src, same)
        Assert.Equal(src.Size, same.Size)
        ' A missing source gives Nothing.
        Assert.Null(modImaging.CreateReScaledImage(Nothing, 50))
    End Sub

    ''' <summary>
    ''' Blocking inlining keeps Share a separate call frame, so the array it creates reaches the
    ''' test only through px.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Function Share(ByRef px As Byte()()) As Bitmap
        ' Two pixels stored B, G, R, A as 3, 2, 1, 255, which is the colour R 1, G 2, B 3; the
        ' stride of 8 is 2 × 4 bytes, and False makes the bitmap share the array.
        px = {New Byte() {3, 2, 1, 255, 3, 2, 1, 255}}
        Return modImaging.ArrayToBitmapData(px(0), New Size(2, 1), PixelFormat.Format32bppArgb, 8, False)
    End Function

    <Fact>
    Public Sub PixelArrays()
        Dim src As Bitmap = Filled(10, 10, Color.FromArgb(1, 2, 3), PixelFormat.Format24bppRgb)
        Dim stride As Integer
        ' Ten pixels at 3 bytes are 30 bytes, padded to a stride of 32, and ten rows give 320
        ' bytes.
        Dim arr As Byte() = modImaging.BitmapDataToArray(src, PixelFormat.Format24bppRgb, stride)
        Assert.Equal(32, stride)
        Assert.Equal(320, arr.Length)
        ' The last pixel lies at 32 × 9 + 9 × 3 = 315, and its bytes are B, G, R: 3, 2, 1.
        Assert.Equal(New Byte() {3, 2, 1}, arr.Skip(32 * 9 + 27).Take(3).ToArray)
        ' Another format is redrawn first.
        Assert.Equal(400, modImaging.BitmapDataToArray(src, PixelFormat.Format32bppArgb).Length)
        Assert.Equal(320, modImaging.BitmapDataToArray(src).Length)

        ' True copies the array into a new bitmap, so the last pixel reads back in full.
        Dim copy As Bitmap = modImaging.ArrayToBitmapData(arr, New Size(10, 10), PixelFormat.Format24bppRgb, 32, True)
        Assert.Equal(Color.FromArgb(1, 2, 3).ToArgb, copy.GetPixel(9, 9).ToArgb)
        ' The shared bitmap reads the array in place; libgdiplus steps 4 bytes a pixel through
        ' such 24bpp memory, so only the first pixel is read back here.
        Dim shared1 As Bitmap = modImaging.ArrayToBitmapData(arr, New Size(10, 10), PixelFormat.Format24bppRgb, 32, False)
        ' The shared bitmap takes its size from the arguments and not from the array.
        Assert.Equal(New Size(10, 10), shared1.Size)
        Assert.Equal(Color.FromArgb(1, 2, 3).ToArgb, shared1.GetPixel(0, 0).ToArgb)
        ' It goes on sharing the array after a collection (made and held elsewhere, so that the
        ' collector is free to move it).
        Dim px As Byte()() = Nothing
        ' The bitmap is made inside Share, and then a collection runs before the array is written.
        Dim shared2 As Bitmap = Share(px)
        GC.Collect()
        ' Byte 4 is the blue byte of the second pixel, so the bitmap must now read R 1, G 2, B 9.
        px(0)(4) = 9
        Assert.Equal(Color.FromArgb(1, 2, 9).ToArgb, shared2.GetPixel(1, 0).ToArgb)
        ' A missing array gives Nothing.
        Assert.Null(modImaging.ArrayToBitmapData(Nothing, New Size(10, 10), PixelFormat.Format24bppRgb))

        ' 5 pixels × 3 = 15 bytes, rounded up to 16; 4 pixels × 3 = 12 is already a multiple of 4.
        Assert.Equal(16, modImaging.GetScanline(New Size(5, 1), PixelFormat.Format24bppRgb))
        Assert.Equal(12, modImaging.GetScanline(New Size(4, 1), PixelFormat.Format24bppRgb))
        Assert.Equal(32, modImaging.GetScanline(src))
        Assert.Equal(3, modImaging.BytesInPixelFormat(src))
        ' Bytes per pixel for each format; 1bppIndexed yields 3 here.
        Assert.Equal({1, 4, 4, 6, 2, 8, 3},
                     {PixelFormat.Format8bppIndexed, PixelFormat.Format32bppRgb, PixelFormat.Format32bppPArgb, PixelFormat.Format48bppRgb,
                      PixelFormat.Format16bppRgb565, PixelFormat.Format64bppArgb, PixelFormat.Format1bppIndexed}.Select(Function(f) modImaging.BytesInPixelFormat(f)))
        ' Byte counts turn back into formats: 1 gives 8bppIndexed, 3 gives 24bppRgb, 4 gives
        ' 32bppArgb and 2 gives 24bppRgb.
        Assert.Equal(New PixelFormat() {PixelFormat.Format8bppIndexed, PixelFormat.Format24bppRgb, PixelFormat.Format32bppArgb, PixelFormat.Format24bppRgb},
                     {1, 3, 4, 2}.Select(Function(n) modImaging.PixelFormatInBytes(n)).ToArray)

        Dim bm As Bitmap = src
        ' The ByRef argument is replaced by a new 32-bit bitmap that keeps the pixels.
        modImaging.BitmapToNewPixelFormat(bm, PixelFormat.Format32bppArgb)
        Assert.NotSame(src, bm)
        Assert.Equal(PixelFormat.Format32bppArgb, bm.PixelFormat)
        Assert.Equal(Color.FromArgb(1, 2, 3).ToArgb, bm.GetPixel(9, 9).ToArgb)
        Dim unchanged As Bitmap = src
        ' When the format already matches, the reference is left as it was.
        modImaging.BitmapToNewPixelFormat(unchanged, PixelFormat.Format24bppRgb)
        Assert.Same(src, unchanged)
    End Sub

    <Fact>
    Public Sub BitmapsAsBytesAndText()
        Dim src As Bitmap = Filled(3, 2, Color.FromArgb(250, 40, 120))
        src.SetPixel(0, 0, Color.FromArgb(5, 6, 7))
        ' Blue 0 and green D8 make a lone UTF-16 surrogate of the pixel bytes.
        src.SetPixel(1, 0, Color.FromArgb(0, &HD8, 0))
        Dim png As Byte() = modImaging.BitmapToArray(src, ImageFormat.Png)
        ' The bytes open with the PNG signature.
        Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, png.Take(4).ToArray)
        Dim back As Bitmap = modImaging.ArrayToBitmap(png)
        Assert.Equal(src.GetPixel(0, 0).ToArgb, back.GetPixel(0, 0).ToArgb)
        Assert.Null(modImaging.BitmapToArray(Nothing, ImageFormat.Png))

        ' The bitmap goes to text and back; the three points checked are a plain pixel, the pixel
        ' with the surrogate bytes and the last pixel.
        Dim text As String = modImaging.BitmapToString(src)
        Dim fromText As Bitmap = modImaging.StringToBitmap(text)
        For Each p As Point In {New Point(0, 0), New Point(1, 0), New Point(2, 1)}
            Assert.Equal(src.GetPixel(p.X, p.Y).ToArgb, fromText.GetPixel(p.X, p.Y).ToArgb)
        Next
        Assert.Null(modImaging.BitmapToString(Nothing))
        Assert.Null(modImaging.StringToBitmap(Nothing))
        ' Nothing, text that starts with "ERROR:" and text that cannot be decoded all give
        ' Nothing.
        Assert.Null(modImaging.StringToBitmap("ERROR: none"))
        Assert.Null(modImaging.StringToBitmap("not base64!"))
    End Sub
End Class
