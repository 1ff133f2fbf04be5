' Image filters for System.Drawing bitmaps. InvertByTransform leaves its source as it is and
' returns a new bitmap drawn through a GDI+ colour matrix. Invert, GrayScale, Brightness, Contrast
' and Gamma change the bitmap in place: each locks the whole image as 24-bit RGB, walks each pixel
' row by row and writes the new bytes straight back. Those in-place methods then unlock it and
' return True. Brightness, Contrast and Gamma first check their arguments and return False,
' leaving the image unlocked and unchanged, when a value is out of range.
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Imaging.Packages
Public Module MatrixReplacements

 Public Class BitmapFilter
        ''' <summary>
        ''' Inverts the colours of an image via matrix manipulations.
        ''' </summary>
        ''' <param name="source">A Bitmap object representing the source image.</param>
        ''' <returns>A Bitmap object representing the final image.</returns>
        Public Shared Function InvertByTransform(ByVal source As Bitmap) As Bitmap

            ' The Bitmap(width, height) constructor makes a 32bpp ARGB bitmap, so the result can
            ' differ in pixel format from source.
            Dim oBitmap As New Bitmap(source.Width, source.Height)
            Dim graphics As Graphics = Graphics.FromImage(oBitmap)

            'create the negative color matrix
            Dim colorMatrix As ColorMatrix = New ColorMatrix(New Single()() _
               {New Single() {-1, 0, 0, 0, 0}, _
                New Single() {0, -1, 0, 0, 0}, _
                New Single() {0, 0, -1, 0, 0}, _
                New Single() {0, 0, 0, 1, 0}, _
                New Single() {1, 1, 1, 0, 1}})

            'create some image attributes
            Dim attributes As ImageAttributes = New ImageAttributes()

            'set the color matrix attribute
            attributes.SetColorMatrix(colorMatrix)

            'draw the original image on the new image
            'using the color matrix of all negative values
            graphics.DrawImage(source, New Rectangle(0, 0, source.Width, source.Height), _
               0, 0, source.Width, source.Height, GraphicsUnit.Pixel, attributes)

            ' Releases the drawing context and the attributes; only the bitmap is handed back.
            graphics.Dispose()
            attributes.Dispose()

            ' The caller owns the returned bitmap and must dispose it.
            Return oBitmap

        End Function

        ''' <summary>
        ''' Inverts the colours of an image manually.
        ''' </summary>
        ''' <param name="bm">Bitmap object to manipulate.</param>
        ''' <returns>True on success.</returns>
        Public Shared Function Invert(ByVal bm As Bitmap) As Boolean
            ' Locking with Format24bppRgb exposes the pixels in that layout whatever the bitmap's
            ' own format is; the data are converted on lock and written back when UnlockBits is
            ' called.
            Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height),
                ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim r, g, b, nPos As Integer
            Dim nBPP = BytesInPixelFormat(PixelFormat.Format24bppRgb)

            For nY As Integer = 0 To bm.Height - 1
                For nX As Integer = 0 To bm.Width - 1
                    ' Rows begin at nY * Stride and not at nY * Width * nBPP, because Stride
                    ' includes row padding; for example, with Stride 12, nY = 2 and nX = 1 give 24
                    ' + nBPP.
                    nPos = nY * bmData.Stride + (nX * nBPP)
                    ' GDI+ stores 24-bit pixels in blue, green, red byte order, so red sits at
                    ' offset 2 and blue at offset 0.
                    r = System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 2)
                    g = System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 1)
                    b = System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 0)
                    ' 255 - r stays within 0 to 255, so CByte cannot overflow; for example, 200
                    ' becomes 55.
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 2, CByte(255 - r))
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 1, CByte(255 - g))
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 0, CByte(255 - b))
                Next
            Next
            ' Until UnlockBits runs, the bitmap stays locked and changes made through Scan0 are
            ' not committed to it.
            bm.UnlockBits(bmData)
            Return True
        End Function

        ''' <summary>
        ''' Greyscales an image.
        ''' </summary>
        ''' <param name="bm">Bitmap object to manipulate.</param>
        ''' <returns>True on success.</returns>
        Public Shared Function GrayScale(ByVal bm As Bitmap) As Boolean
            Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim position As Integer
            Dim nBPP = BytesInPixelFormat(PixelFormat.Format24bppRgb)
            Dim red As Byte, green As Byte, blue As Byte
            For j As Integer = 0 To bm.Height - 1
                For i As Integer = 0 To (bm.Width - 1)
                    position = (j * bmData.Stride) + (i * nBPP)
                    red = System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, position + 2)
                    green = System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, position + 1)
                    blue = System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, position + 0)
                    ' The weights add up to 1.0, so c never goes above 255. Fix truncates: r=100,
                    ' g=150, b=50 gives 29.9 + 88.05 + 5.7 = 123.65, which becomes 123.
                    Dim c As Byte = CByte(Fix(0.299 * red + 0.587 * green + 0.114 * blue))
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, position + 2, c)
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, position + 1, c)
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, position + 0, c)
                Next
            Next
            bm.UnlockBits(bmData)
            Return True
        End Function

        ''' <summary>
        ''' Sets the brightness of an image.
        ''' </summary>
        ''' <param name="bm">Bitmap object to manipulate.</param>
        ''' <param name="nBrightness">Brightness value to set.</param>
        ''' <returns>True on success otherwise false.</returns>
        Public Shared Function Brightness(ByVal bm As Bitmap, nBrightness As Integer) As Boolean
            ' The range check runs before LockBits, so a False result leaves the bitmap neither
            ' locked nor changed.
            If nBrightness < -255 OrElse nBrightness > 255 Then Return False
            Dim r, g, b, nPos As Integer
            Dim nBPP = BytesInPixelFormat(PixelFormat.Format24bppRgb)
            Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            For nY As Integer = 0 To bm.Height - 1
                For nX As Integer = 0 To bm.Width - 1
                    nPos = nY * bmData.Stride + (nX * nBPP)
                    r = System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 2)
                    g = System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 1)
                    b = System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 0)
                    ' Each channel is shifted and then clamped to a byte; for example, 200 + 100 =
                    ' 300 becomes 255, and 30 - 50 = -20 becomes 0.
                    r = r + nBrightness
                    If r < 0 Then r = 0
                    If r > 255 Then r = 255
                    g = g + nBrightness
                    If g < 0 Then g = 0
                    If g > 255 Then g = 255
                    b = b + nBrightness
                    If b < 0 Then b = 0
                    If b > 255 Then b = 255
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 2, CByte(r))
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 1, CByte(g))
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 0, CByte(b))
                Next
            Next
            bm.UnlockBits(bmData)
            Return True
        End Function

        ''' <summary>
        ''' Sets the contrast of an image.
        ''' </summary>
        ''' <param name="bm">Bitmap object to manipulate.</param>
        ''' <param name="nContrast">Contrast value to set.</param>
        ''' <returns>True on success otherwise false.</returns>
        Public Shared Function Contrast(ByVal bm As Bitmap, nContrast As SByte) As Boolean
            ' SByte already limits the value to -128 to 127; these checks narrow it to -100 to 100
            ' before the image is locked.
            If nContrast < -100 Then Return False
            If nContrast > 100 Then Return False
            Dim r, g, b, nPos As Integer
            Dim nBPP = BytesInPixelFormat(PixelFormat.Format24bppRgb)
            Dim pixel = 0.0
            ' Squaring makes the scale grow quickly: 50 gives 1.5², which is 2.25, 0 gives 1, and
            ' -100 gives 0. At -100 every channel becomes 127.5, which CByte's banker's rounding
            ' turns into 128.
            Dim contrastFactor = (100.0 + nContrast) / 100.0
            contrastFactor *= contrastFactor
            Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            For nY As Integer = 0 To bm.Height - 1
                For nX As Integer = 0 To bm.Width - 1
                    nPos = nY * bmData.Stride + (nX * nBPP)
                    r = System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 2)
                    g = System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 1)
                    b = System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 0)
                    ' Each channel is centred on mid-grey, scaled, then restored and clamped. With
                    ' factor 2.25, r=200 gives 0.784 - 0.5 = 0.284, then ×2.25 = 0.640, +0.5 =
                    ' 1.140, ×255 ≈ 290.7, which is clamped to 255. CByte rounds here, it does not
                    ' truncate.
                    pixel = r / 255.0
                    pixel -= 0.5
                    pixel *= contrastFactor
                    pixel += 0.5
                    pixel *= 255
                    If pixel < 0 Then pixel = 0
                    If pixel > 255 Then pixel = 255
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 2, CByte(pixel))
                    pixel = g / 255.0
                    pixel -= 0.5
                    pixel *= contrastFactor
                    pixel += 0.5
                    pixel *= 255
                    If pixel < 0 Then pixel = 0
                    If pixel > 255 Then pixel = 255
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 1, CByte(pixel))
                    pixel = b / 255.0
                    pixel -= 0.5
                    pixel *= contrastFactor
                    pixel += 0.5
                    pixel *= 255
                    If pixel < 0 Then pixel = 0
                    If pixel > 255 Then pixel = 255
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 0, CByte(pixel))
                Next
            Next
            bm.UnlockBits(bmData)
            Return True
        End Function

        ''' <summary>
        ''' Sets the gamma level of an image.
        ''' </summary>
        ''' <param name="bm">Bitmap object to manipulate.</param>
        ''' <param name="red">Gamma value for the red channel.</param>
        ''' <param name="green">Gamma value for the green channel.</param>
        ''' <param name="blue">Gamma value for the blue channel.</param>
        ''' <returns>True on success otherwise false.</returns>
        Public Shared Function Gamma(ByVal bm As Bitmap, red As Double, green As Double, blue As Double) As Boolean
            ' Each gamma must lie in 0.2 to 5 inclusive; the bounds also keep 1 / gamma finite.
            If red < 0.2 OrElse 5 < red Then Return False
            If green < 0.2 OrElse 5 < green Then Return False
            If blue < 0.2 OrElse 5 < blue Then Return False

            ' A Visual Basic upper bound of 255 gives 256 entries, one for each possible byte
            ' value, so each table can be indexed directly by a channel byte.
            Dim gammaRed(255) As Byte
            Dim gammaGreen(255) As Byte
            Dim gammaBlue(255) As Byte

            For i As Integer = 0 To 255
                ' Each entry is 255·(i/255)^(1/gamma) rounded by adding 0.5 and truncating. For
                ' gamma 2 and i=64 this gives 255·0.501 ≈ 127.7, then 128.2, then 128, so values
                ' above 1 brighten the midtones. Min caps the result at 255, and i=255 yields
                ' 255.5, which truncates to 255.
                gammaRed(i) = CByte(System.Math.Min(255, CInt(Fix(255 * ((i / 255) ^ (1 / red)) + 0.5))))
                gammaGreen(i) = CByte(System.Math.Min(255, CInt(Fix(255 * ((i / 255) ^ (1 / green)) + 0.5))))
                gammaBlue(i) = CByte(System.Math.Min(255, CInt(Fix(255 * ((i / 255) ^ (1 / blue)) + 0.5))))
            Next

            Dim bmData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height),
                                           ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
            Dim nBPP = BytesInPixelFormat(PixelFormat.Format24bppRgb)
            Dim nPos As Integer
            For nY As Integer = 0 To bm.Height - 1
                For nX As Integer = 0 To bm.Width - 1
                    nPos = nY * bmData.Stride + (nX * nBPP)
                    ' Each channel byte is read, mapped through its own table and written back at
                    ' the same offset, so no per-pixel arithmetic is left inside the loop.
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 2, gammaRed(System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 2)))
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 1, gammaGreen(System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 1)))
                    System.Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, nPos + 0, gammaBlue(System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, nPos + 0)))
                Next
            Next
            bm.UnlockBits(bmData)
            Return True
        End Function

 End Class
 End Module
End Namespace
