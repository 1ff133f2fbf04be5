Imports System.Drawing.Imaging
Imports CMon.TB.Imaging.Packages.MatrixReplacements

Public Class FilterTests
    ''' <summary>
    ''' One format has 3 bytes a pixel and the other 4, so each filter is run on both pixel layouts.
    ''' </summary>
    Private Shared ReadOnly Formats As PixelFormat() = {PixelFormat.Format24bppRgb, PixelFormat.Format32bppArgb}

    ' Five pixels a row (15 bytes at 24bpp, so the stride is padded), two rows, each pixel different.
    Private Shared Function Source(x As Integer) As Color
        ' x = 0 gives (10, 250, 64) and x = 4 gives (250, 50, 184). Five pixels of 3 bytes make 15
        ' bytes, which a 4-byte-aligned stride pads to 16.
        Return Color.FromArgb(10 + 60 * x, 250 - 50 * x, 64 + 30 * x)
    End Function

    Private Shared Function Row(pf As PixelFormat) As Bitmap
        Dim bm As New Bitmap(5, 2, pf)
        For y As Integer = 0 To 1
            For x As Integer = 0 To 4
                bm.SetPixel(x, y, Source(x))
            Next
        Next
        Return bm
    End Function

    ' Checks the first pixel, one in the middle and the last, in both rows.
    Private Shared Sub Check(bm As Bitmap, rule As Func(Of Integer, Integer))
        ' At 24bpp the last column sits next to the padding byte, so an offset error there shows
        ' up.
        For Each x As Integer In {0, 2, 4}
            For y As Integer = 0 To 1
                Dim s As Color = Source(x)
                Dim c As Color = bm.GetPixel(x, y)
                Assert.Equal({rule(s.R), rule(s.G), rule(s.B)}, {CInt(c.R), CInt(c.G), CInt(c.B)})
            Next
        Next
    End Sub

    ''' <summary>
    ''' Keeps an expected channel within the 0..255 a channel can hold.
    ''' </summary>
    Private Shared Function Clamp(v As Double) As Integer
        Return CInt(System.Math.Max(0, System.Math.Min(255, v)))
    End Function

    <Fact>
    Public Sub Invert_BothFormats()
        For Each pf In Formats
            Dim bm As Bitmap = Row(pf)
            Assert.True(BitmapFilter.Invert(bm))
            Check(bm, Function(v) 255 - v)
        Next
    End Sub

    <Fact>
    Public Sub GrayScale_WeightsAndTruncates()
        For Each pf In Formats
            Dim bm As Bitmap = Row(pf)
            Assert.True(BitmapFilter.GrayScale(bm))
            For Each x As Integer In {0, 2, 4}
                Dim s As Color = Source(x)
                ' Fix truncates: for x = 0 the weighted sum is 2.99 + 146.75 + 7.296 = 157.036, so
                ' the expected grey is 157.
                Dim grey As Integer = CInt(Fix(0.299 * s.R + 0.587 * s.G + 0.114 * s.B))
                Assert.Equal(Color.FromArgb(grey, grey, grey).ToArgb, bm.GetPixel(x, 1).ToArgb)
            Next
        Next
    End Sub

    <Fact>
    Public Sub Brightness_ClampsAndRejectsOutOfRange()
        For Each pf In Formats
            Dim bm As Bitmap = Row(pf)
            Assert.True(BitmapFilter.Brightness(bm, 100))
            ' For x = 0, green 250 + 100 is clamped to 255 while blue 64 becomes 164.
            Check(bm, Function(v) Clamp(v + 100))
            bm = Row(pf)
            Assert.True(BitmapFilter.Brightness(bm, -100))
            Check(bm, Function(v) Clamp(v - 100))
        Next
        Dim untouched As Bitmap = Row(PixelFormat.Format24bppRgb)
        ' 256 and -256 are refused with False and the pixels stay as they were, as the check below
        ' confirms.
        Assert.False(BitmapFilter.Brightness(untouched, 256))
        Assert.False(BitmapFilter.Brightness(untouched, -256))
        Check(untouched, Function(v) v)
    End Sub

    <Fact>
    Public Sub Contrast_SquaresTheFactorAndRejectsOutOfRange()
        For Each pf In Formats
            Dim bm As Bitmap = Row(pf)
            ' +50 gives the factor 1.5^2 = 2.25 around mid-grey 127.5.
            Assert.True(BitmapFilter.Contrast(bm, 50))
            ' For x = 2, (130, 150, 124) becomes (133, 178, 120); for green, (150 − 127.5) × 2.25
            ' + 127.5 = 178.125, which rounds to 178.
            Check(bm, Function(v) Clamp(System.Math.Round((v - 127.5) * 2.25 + 127.5)))
            ' -100 gives the factor 0: every channel becomes 127.5, rounded to 128.
            bm = Row(pf)
            Assert.True(BitmapFilter.Contrast(bm, -100))
            Check(bm, Function(v) 128)
        Next
        Dim untouched As Bitmap = Row(PixelFormat.Format24bppRgb)
        ' ±101 are refused and leave the bitmap unchanged.
        Assert.False(BitmapFilter.Contrast(untouched, 101))
        Assert.False(BitmapFilter.Contrast(untouched, -101))
        Check(untouched, Function(v) v)
    End Sub

    <Fact>
    Public Sub Gamma_AppliesTablesAndUnlocks()
        For Each pf In Formats
            Dim bm As New Bitmap(3, 1, pf)
            bm.SetPixel(0, 0, Color.FromArgb(64, 0, 255))
            bm.SetPixel(2, 0, Color.FromArgb(255, 64, 0))
            ' The expected 128 matches 255 × (64 / 255)^(1 / 2) ≈ 127.75 rounded, so a gamma of 2
            ' brightens. 0 and 255 stay put, and the middle pixel is not checked.
            Assert.True(BitmapFilter.Gamma(bm, 2.0, 2.0, 2.0))
            Assert.Equal(Color.FromArgb(128, 0, 255).ToArgb, bm.GetPixel(0, 0).ToArgb)
            Assert.Equal(Color.FromArgb(255, 128, 0).ToArgb, bm.GetPixel(2, 0).ToArgb)
        Next
        Dim untouched As Bitmap = Row(PixelFormat.Format24bppRgb)
        ' A red gamma of 0.1 or a green gamma of 5.1 is refused, and nothing changes.
        Assert.False(BitmapFilter.Gamma(untouched, 0.1, 1, 1))
        Assert.False(BitmapFilter.Gamma(untouched, 1, 5.1, 1))
        Check(untouched, Function(v) v)
    End Sub

    <Fact>
    Public Sub InvertByTransform_ReturnsANewBitmap()
        Dim src As Bitmap = Row(PixelFormat.Format24bppRgb)
        ' The result must be a new bitmap, and the source must keep its colours.
        Dim inv As Bitmap = BitmapFilter.InvertByTransform(src)
        Assert.NotSame(src, inv)
        Check(inv, Function(v) 255 - v)
        Check(src, Function(v) v)
    End Sub
End Class
