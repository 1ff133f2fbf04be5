Namespace Math
''' <summary>
''' Parsing and formatting use the current culture throughout.
''' </summary>
Public Module modMath
    ''' <summary>
    ''' Representing Byte to Bit String (HiLo-Briged) 22->00010110
    ''' </summary>
    Public Function ByteToBitString(ByVal value As Byte) As String
        Dim Temp As String = Convert.ToString(value, 2)
        ' Pads to eight digits by taking the tail of the zero string. 22 is "10110", so three
        ' zeros are prefixed.
        Return "00000000".Substring(Temp.Length) & Temp
    End Function
    ''' <summary>
    ''' Representing Bit (Bool) String to Byte 00010110->22
    ''' </summary>
    Public Function BitStringToByte(ByVal value As String) As Byte
        Dim lstBin As New List(Of Byte)
        ' Only the first eight characters are read, because the loop exits after one byte. Shorter
        ' non-empty input throws from Substring; empty input gives 0.
        For i As Integer = 0 To value.Length - 1 Step 8
            If lstBin.Count > 0 Then
                Exit For
            End If
            Dim Binary As Byte = Convert.ToByte(value.Substring(i, 8), 2)
            lstBin.Add(Binary)
        Next
        If lstBin.Count = 0 Then
            lstBin.Add(0)
        End If
        Return lstBin(0)
    End Function
    Public Function HexToByte(ByVal HexValue As String) As Byte()
        If String.IsNullOrEmpty(HexValue) Then HexValue = ""
        ' "-" takes precedence over ",". With neither, the text is read as two-digit pairs.
        If HexValue.Contains("-") Then
            Return HexToByte(HexValue, "-")
        ElseIf HexValue.Contains(",") Then
            Return HexToByte(HexValue, ",")
        Else
            Return HexToByte(HexValue, "")
        End If
    End Function
    Public Function ValueToHex(ByVal value As Int64, ByVal Separator As String) As String
        Dim byt As Byte() = BitConverter.GetBytes(value)
        ' Reversing on little-endian hosts puts the most significant byte first, so Int16 &H1234
        ' becomes "12-34".
        If BitConverter.IsLittleEndian Then Array.Reverse(byt)
        Return ByteToHex(byt, Separator)
    End Function
    Public Function ValueToHex(ByVal value As UInt16, ByVal Separator As String) As String
        Dim byt As Byte() = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Array.Reverse(byt)
        Return ByteToHex(byt, Separator)
    End Function
    Public Function ValueToHex(ByVal value As Int16, ByVal Separator As String) As String
        Dim byt As Byte() = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Array.Reverse(byt)
        Return ByteToHex(byt, Separator)
    End Function
    Public Function ValueToHex(ByVal value As Int32, ByVal Separator As String) As String
        Dim byt As Byte() = BitConverter.GetBytes(value)
        If BitConverter.IsLittleEndian Then Array.Reverse(byt)
        Return ByteToHex(byt, Separator)
    End Function
    Public Function HexToByte(ByVal HexValue As String, ByVal Separator As String) As Byte()
        Dim DataArray As New List(Of Byte)
        If String.IsNullOrEmpty(HexValue) Then HexValue = ""

        ' A single digit is widened, so "A" gives {&H0A}. Otherwise an odd length without a
        ' separator throws at the last Substring.
        If HexValue.Length = 1 Then
            HexValue = "0" & HexValue
        End If

        If String.IsNullOrEmpty(Separator) Then
            For i As Int32 = 0 To HexValue.Length - 1 Step 2

                Dim MyByte As Byte = Convert.ToByte(Convert.ToInt32(HexValue.Substring(i, 2), 16))
                DataArray.Add(MyByte)
            Next
        Else
            ' Removing a trailing separator keeps Split from yielding an empty last token. Only
            ' the first character of Separator is used.
            If HexValue.EndsWith(Separator) Then
                HexValue = HexValue.TrimEnd(CChar(Separator))
            End If
            For Each Val As String In HexValue.Split(CChar(Separator))
                Dim MyByte As Byte = Convert.ToByte(Convert.ToInt32(Val, 16))
                DataArray.Add(MyByte)
            Next
        End If
        Return DataArray.ToArray
    End Function
    Public Function ByteToHex(ByVal data() As Byte) As String
        Return ByteToHex(data, "-")
    End Function
    Public Function ByteToHex(ByVal data() As Byte, ByVal separator As String, Optional ByVal TwoCharSize As Boolean = False) As String
        If data Is Nothing Then Return ""

        Dim Rtrn As String = ""
        For Each b As Byte In data
            Dim Value As String = b.ToString("X")
            ' Digits are padded to two only without a separator or with TwoCharSize. {1, &HAB}
            ' gives "1-AB" with "-" but "01AB" with "".
            If (String.IsNullOrEmpty(separator) Or TwoCharSize) AndAlso Value.Length = 1 Then
                Value = "0" & Value
            End If
            Rtrn &= Value & separator
        Next
        Rtrn = Rtrn.TrimEnd(CChar(separator))

        Return Rtrn
    End Function
    ''' <summary>
    ''' Gibt den entsprechenden Wert innerhalb von Min/Max für den Wert engegengenommenValue anhand der Prozentangabe aus.
    ''' </summary>
    ''' <param name="valuePercent">0-100%</param>
    ''' <param name="Min">Wert bei 0%</param>
    ''' <param name="Max">Wert bei 100%</param>
    ''' <returns>Wert zwischen Min/Max</returns>
    ''' <remarks>Returnwert kann ohne Einschränkung größer/kleiner Min/Max sein.</remarks>
    Public Function FromPercent(ByVal valuePercent As Single, ByVal Min As Single, ByVal Max As Single) As Single
        ' Example: 50% of 10..20 gives 15.
        Dim Current As Single = (Max - Min) / 100 * valuePercent + Min
        Return Current
    End Function
    ''' <summary>
    ''' Konvertiert einen Wert zwischen Min/Max in Prozent
    ''' </summary>
    ''' <param name="value">Der Wert der konvertiert werden soll.</param>
    ''' <param name="Min">Minimum/0%</param>
    ''' <param name="Max">Maximum/100%</param>
    ''' <returns>Prozentwert</returns>
    ''' <remarks>Wenn Value größer/kleiner Min/Max ist, ist auch das Ergebnis größer 100/kleiner 0.
    ''' Wenn der Rückgabewert NaN, -Infinit oder +Infinit ist, wird 0 zurückgegeben</remarks>
    Public Function ToPercent(ByVal value As Single, ByVal Min As Single, ByVal Max As Single) As Single
        ' Dividing before scaling lets Min = Max, which gives NaN or infinity, fall back to 0. A
        ' value of 15 in 10..20 gives 50.
        Dim Current As Single = (value - Min) / (Max - Min)
        If Single.IsInfinity(Current) OrElse Single.IsNaN(Current) Then Current = 0
        Current *= 100
        Return Current
    End Function
    ''' <summary>
    ''' Converting Values defined as yx Boolean Equivalent
    ''' </summary>
    Public Function BooleanConverter(ByVal Src As Object) As Boolean
        If Src Is Nothing Then Return False
        Dim TrueValues As String = ";yes;on;1;1;y;enabled;ein;true;"

        ' A Boolean True converts to "True", which then matches as "true".
        Dim Val As String = System.ComponentModel.TypeDescriptor.GetConverter(Src.GetType).ConvertToString(Src)
        ' The semicolons around the value require a whole-entry, case-insensitive match, so "10"
        ' is not read as "1". Any other text gives False.
        If TrueValues.Contains(";" & Val.ToLower & ";") Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Konvertiert ein Rectangle vom Pixelformat in ein Pos-Rectangle
    ''' </summary>
    ''' <param name="R">Rectangle der Konvertiert werden soll.</param>
    ''' <param name="MapSize">Größe der Karte</param>
    ''' <param name="ImgSize">Größe der Grafik.</param>
    ''' <returns>Rectengle</returns>
    Public Function PixToPos(ByVal R As RectangleF, ByVal MapSize As RectangleF, ByVal ImgSize As SizeF) As RectangleF
        Dim ptL As PointF
        ptL.X = R.X
        Dim ptR As PointF
        ptR.X = R.Right
        ptL.Y = R.Y
        ptR.Y = R.Bottom
        ptL = PixToPos(ptL, MapSize, ImgSize)
        ptR = PixToPos(ptR, MapSize, ImgSize)
        ' Corners are converted separately, so a flipped rectangle stays flipped in the result.
        Return RectangleF.FromLTRB(ptL.X, ptL.Y, ptR.X, ptR.Y)
    End Function
    ''' <summary>
    ''' Konvertiert die Position auf der Karte in einen Pixelwert
    ''' </summary>
    ''' <param name="pos">Position auf der Karte.</param>
    ''' <returns>Pixelwert</returns>
    Public Function PosToPix(ByVal pos As PointF, ByVal MapSize As RectangleF, ByVal ImgSize As Size) As PointF
        Dim Rect As New RectangleF(0, 0, ImgSize.Width, ImgSize.Height)
        Return PosToPix(pos, MapSize, Rect)
    End Function


    ''' <summary>
    ''' Konvertiert ein Rectangle vom Pos-Format in ein Pixel-Rectangle
    ''' </summary>
    ''' <param name="R">Rectangle der Konvertiert werden soll.</param>
    ''' <param name="MapSize">Größe der Karte</param>
    ''' <returns>Rectengle</returns>
    Public Function PosToPix(ByVal R As RectangleF, ByVal MapSize As RectangleF, ByVal ImgSize As SizeF) As RectangleF
        Dim ImgRect As New RectangleF(0, 0, ImgSize.Width, ImgSize.Height)
        Return PosToPix(R, MapSize, ImgRect)
    End Function

    ''' <summary>
    ''' Konvertiert ein Rectangle vom Pos-Format in ein Pixel-Rectangle
    ''' </summary>
    ''' <param name="R">Rectangle der Konvertiert werden soll.</param>
    ''' <param name="MapSize">Größe der Karte</param>
    ''' <param name="ImgRect">Größe der Grafik.</param>
    ''' <returns>Rectengle</returns>
    Public Function PosToPix(ByVal R As RectangleF, ByVal MapSize As RectangleF, ByVal ImgRect As RectangleF) As RectangleF
        Dim ptL As PointF
        ptL.X = R.X
        Dim ptR As PointF
        ptR.X = R.Right
        ptL.Y = R.Y
        ptR.Y = R.Bottom
        ptL = PosToPix(ptL, MapSize, ImgRect)
        ptR = PosToPix(ptR, MapSize, ImgRect)

        Dim X1 As Single = ptL.X
        Dim Y1 As Single = ptL.Y
        Dim X2 As Single = ptR.X
        Dim Y2 As Single = ptR.Y

        ' Corners are rounded with CInt, half to even (2.5 → 2, 3.5 → 4), before the result widens
        ' back to RectangleF.
        Return Rectangle.FromLTRB(CInt(X1), CInt(Y1), CInt(X2), CInt(Y2))
    End Function
    ''' <summary>
    ''' Konvertiert die Position auf der Karte in einen Pixelwert
    ''' </summary>
    ''' <param name="pos">Position auf der Karte.</param>
    ''' <returns>Pixelwert</returns>
    Public Function PosToPix(ByVal pos As PointF, ByVal MapSize As RectangleF, ByVal ImgRect As RectangleF) As PointF
        ' A zero map size or a non-finite coordinate returns (1, 1) instead of throwing.
        If MapSize.Width = 0 Or MapSize.Height = 0 Then Return New PointF(1, 1)
        If Single.IsInfinity(pos.X) Then Return New PointF(1, 1)
        If Single.IsInfinity(pos.Y) Then Return New PointF(1, 1)
        If Single.IsNaN(pos.X) Then Return New PointF(1, 1)
        If Single.IsNaN(pos.Y) Then Return New PointF(1, 1)

        Dim X As Single = pos.X - MapSize.Left
        Dim Y As Single = pos.Y - MapSize.Top
        ' Example: a map starting at Left 100 with Width 50, drawn on a 200-pixel image, maps
        ' position 110 to (110 − 100) / 50 × 200 = 40.
        X = (X / MapSize.Width) * ImgRect.Width
        Y = (Y / MapSize.Height) * ImgRect.Height
        pos = New PointF(X, Y)
        Return pos
    End Function
    ''' <summary>
    ''' Konvertiert die Pixelposition in eine genaue Weltposition
    ''' </summary>
    ''' <param name="PixelPos">Pixelpunkt</param>
    ''' <returns>Weltpunkt</returns>
    Public Function PixToPos(ByVal PixelPos As PointF, ByVal MapSize As RectangleF, ByVal ImgSize As SizeF) As PointF
        Dim ImgRect As New RectangleF(0, 0, ImgSize.Width, ImgSize.Height)
        Return PixToPos(PixelPos, MapSize, ImgRect)
    End Function
    ''' <summary>
    ''' Konvertiert die Pixelposition in eine genaue Weltposition
    ''' </summary>
    ''' <param name="PixelPos">Pixelpunkt</param>
    ''' <returns>Weltpunkt</returns>
    Public Function PixToPos(ByVal PixelPos As PointF, ByVal MapSize As RectangleF, ByVal ImgRect As RectangleF) As PointF
        If MapSize.Width = 0 Or MapSize.Height = 0 Then Return New PointF(1, 1)
        If Single.IsInfinity(PixelPos.X) Then Return New PointF(1, 1)
        If Single.IsInfinity(PixelPos.Y) Then Return New PointF(1, 1)
        If Single.IsNaN(PixelPos.X) Then Return New PointF(1, 1)
        If Single.IsNaN(PixelPos.Y) Then Return New PointF(1, 1)

        Dim X As Single = PixelPos.X
        Dim Y As Single = PixelPos.Y
        ' This is the inverse of PosToPix: pixel 40 in the same example gives 40 / 200 × 50 + 100
        ' = 110.
        X = (X / ImgRect.Width) * MapSize.Width
        Y = (Y / ImgRect.Height) * MapSize.Height
        X = X + MapSize.Left
        Y = Y + MapSize.Top
        PixelPos = New PointF(X, Y)
        Return PixelPos
    End Function
    Public Function RectToPositiveRect(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single) As RectangleF
        Return RectToPositiveRect(RectangleF.FromLTRB(X1, Y1, X2, Y2))
    End Function
    Public Function RectToPositiveRect(ByVal sX1 As String, ByVal sY1 As String, ByVal sX2 As String, ByVal sY2 As String) As RectangleF
        ' myVal accepts "." or ","; unparsable text becomes 0.
        Dim X1 As Single = CSng(myVal(sX1))
        Dim Y1 As Single = CSng(myVal(sY1))
        Dim X2 As Single = CSng(myVal(sX2))
        Dim Y2 As Single = CSng(myVal(sY2))
        Return RectToPositiveRect(RectangleF.FromLTRB(X1, Y1, X2, Y2))
    End Function
    ''' <summary>
    ''' Switch Values from Left/Top/Right/Bottom
    ''' </summary>
    ''' <returns>Rectangle with Left/Top/Right/Bottom >= positive</returns>
    Public Function RectToPositiveRect(ByVal R As RectangleF) As RectangleF
        Dim X1 As Single = R.X
        Dim Y1 As Single = R.Y
        Dim X2 As Single = R.Right
        Dim Y2 As Single = R.Bottom
        ' Only width and height become non-negative; the coordinates keep their sign.
        If X1 > X2 Then Swap(X1, X2)
        If Y1 > Y2 Then Swap(Y1, Y2)
        Return RectangleF.FromLTRB(X1, Y1, X2, Y2)
    End Function
    ''' <summary>
    ''' Switch Values from Left/Top/Right/Bottom
    ''' </summary>
    ''' <returns>Rectangle with Left/Top/Right/Bottom >= positive</returns>
    Public Function RectToPositiveRect(ByVal R As Rectangle) As Rectangle
        Dim X1 As Int32 = R.X
        Dim Y1 As Int32 = R.Y
        Dim X2 As Int32 = R.Right
        Dim Y2 As Int32 = R.Bottom
        If X1 > X2 Then Swap(X1, X2)
        If Y1 > Y2 Then Swap(Y1, Y2)
        Return Rectangle.FromLTRB(X1, Y1, X2, Y2)
    End Function
    ''' <summary>
    ''' Vergrößert eine Rectangle um x Einheiten.
    ''' </summary>
    ''' <param name="Width">Weite in Pixel</param>
    ''' <param name="Height">Höhe in Pixel</param>
    ''' <returns>Rectangle</returns>
    Public Function InflateRect(ByVal SrcRect As RectangleF, ByVal Width As Single, ByVal Height As Single) As RectangleF
        ' The rectangle grows outward in either orientation. Flipped example: X 10 with Width −4,
        ' inflated by 1, gives X 11 with Width −6, spanning 5..11 instead of 6..10. A zero width
        ' takes the second branch and still widens.
        If SrcRect.Left < SrcRect.Right Then
            SrcRect.X = SrcRect.X - Width
            SrcRect.Width = SrcRect.Width + Width * 2
        Else
            SrcRect.X = SrcRect.X + Width
            SrcRect.Width = SrcRect.Width - Width * 2
        End If

        If SrcRect.Top < SrcRect.Bottom Then
            SrcRect.Y = SrcRect.Y - Height
            SrcRect.Height = SrcRect.Height + Height * 2
        Else
            SrcRect.Y = SrcRect.Y + Height
            SrcRect.Height = SrcRect.Height - Height * 2
        End If

        Return SrcRect
    End Function
    ''' <summary>
    ''' Prüft ob sich zwei Rectangles überschneiden
    ''' </summary>
    ''' <param name="RectangleSrc">Rectangle 1</param>
    ''' <param name="Rectangle2">Rectangle 2</param>
    Public Function InsectsWith(ByVal RectangleSrc As Rectangle, ByVal Rectangle2 As Rectangle) As Boolean
        'Überschneiden sich die Rects?
        Return RectToPositiveRect(RectangleSrc).IntersectsWith(RectToPositiveRect(Rectangle2))
    End Function

    ''' <summary>
    ''' Prüft ob sich zwei Rectangles überschneiden
    ''' </summary>
    ''' <param name="RectangleSrc">Rectangle 1</param>
    ''' <param name="Rectangle2">Rectangle 2</param>
    Public Function InsectsWith(ByVal RectangleSrc As RectangleF, ByVal Rectangle2 As RectangleF) As Boolean
        'Überschneiden sich die Rects?
        Return RectToPositiveRect(RectangleSrc).IntersectsWith(RectToPositiveRect(Rectangle2))
    End Function

    ''' <summary>
    ''' Prüft ob ein Punkt in einem Rectangle liegt.
    ''' </summary>
    Public Function ContainsPoint(ByVal RectangleSrc As Rectangle, ByVal Pnt As Point) As Boolean
        ' Min/Max make a flipped rectangle test correctly. Edges count as inside, unlike
        ' Rectangle.Contains.
        If Pnt.X < System.Math.Min(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y < System.Math.Min(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False

        If Pnt.X > System.Math.Max(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y > System.Math.Max(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Prüft ob ein Punkt in einem Rectangle liegt.
    ''' </summary>
    Public Function ContainsPoint(ByVal RectangleSrc As RectangleF, ByVal Pnt As PointF) As Boolean
        If Pnt.X < System.Math.Min(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y < System.Math.Min(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False

        If Pnt.X > System.Math.Max(RectangleSrc.Left, RectangleSrc.Right) Then Return False
        If Pnt.Y > System.Math.Max(RectangleSrc.Top, RectangleSrc.Bottom) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Gibt den durchschnittlichen Wert zurück.
    ''' </summary>
    ''' <param name="values">Werte</param>
    ''' <returns>Wert</returns>
    Public Function Average(ByVal values As List(Of Single)) As Single
        Dim Rtrn As Single = 0
        ' An exception returns the mean reached so far instead of propagating.
        Try
            If values Is Nothing OrElse values.Count = 0 Then Return Rtrn
            If values.Count = 1 Then Return values(0)
            Rtrn = values(0)
            For i As Int32 = 2 To values.Count
                ' Running mean: after i values the mean is old × (i − 1) / i + new / i, so no sum
                ' is held. Values 2, 4, 9 give 2, then 3, then 5. CSng is needed because the
                ' fractions are Double.
                Rtrn = CSng(Rtrn * ((i - 1) / i) + values(i - 1) * (1 / i))
            Next
        Catch ex As Exception
        End Try
        Return Rtrn
    End Function
    ''' <summary>
    ''' Gibt den durchschnittlichen Wert zurück.
    ''' </summary>
    ''' <param name="values">Werte</param>
    ''' <returns>Wert</returns>
    Public Function Average(ByVal values As List(Of Double)) As Double
        Dim Rtrn As Double = 0
        Try
            If values Is Nothing OrElse values.Count = 0 Then Return Rtrn
            If values.Count = 1 Then Return values(0)
            Rtrn = values(0)
            For i As Int32 = 2 To values.Count
                Rtrn = Rtrn * ((i - 1) / i) + values(i - 1) * (1 / i)
            Next
        Catch ex As Exception
        End Try
        Return Rtrn
    End Function
    ''' <summary>
    ''' Gibt den Winkel zwischen zwei Punkten zurück.
    ''' </summary>
    ''' <returns>Angle in Radian</returns>
    Public Function GetAngle(ByVal ptFrom As PointF, ByVal ptTo As PointF) As Double
        ptTo -= New SizeF(ptFrom)
        Dim d As Double = System.Math.Sqrt(ptTo.X * ptTo.X + ptTo.Y * ptTo.Y)
        ' Results lie between −π/2 and 3π/2. Asin covers X > 0, and π − Asin mirrors it for X ≤ 0.
        ' A target at (−1, 0) relative gives π, straight along +Y gives π/2, and identical points
        ' give 0.
        If d > 0 Then
            If ptTo.X > 0 Then
                Return System.Math.Asin(ptTo.Y / d)
            Else
                Return System.Math.PI - System.Math.Asin(ptTo.Y / d)
            End If
        Else
            Return 0.0
        End If
    End Function
    ''' <summary>
    ''' Gibt Punkt zurück der sich x Grab und x Entfernung von einem Startpunkt befindet.
    ''' </summary>
    ''' <param name="Alpha">Winkel (Zentral zwischen X und Y)</param>
    ''' <param name="Radius">Entfernung von Ptfrom</param>
    ''' <param name="ptFrom">Startpunkt</param>
    Public Function AngleToPoint(ByVal Alpha As Double, ByVal Radius As Single, ByVal ptFrom As PointF) As PointF
        Alpha = (((Alpha * System.Math.PI) / 180))
        Dim Height As Single = CSng(System.Math.Sin(Alpha) * Radius)
        Dim Width As Single = CSng(System.Math.Cos(Alpha) * Radius)
        ' X takes the sine and Y the cosine, so 0° places the point Radius along +Y and 90° places
        ' it along +X.
        Return New PointF(ptFrom.X + Height, ptFrom.Y + Width)
    End Function
    ''' <summary>
    ''' Gibt den System-Dezimaltrenner zurück.
    ''' </summary>
    ''' <returns>.= oder ,=</returns>
    Public Function DecimalPoint() As String
        Return Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    End Function
    ''' <summary>
    ''' ToSingle
    ''' </summary>
    ''' <returns>System.Single</returns>
    Public Function myVal(ByVal SourceString As String, ByVal RemoveLetters As Boolean) As Single
        Dim AllowVal As String = "0123456789.,-+"
        If SourceString Is Nothing Then Return 0
        If RemoveLetters Then
            ' A capital E is kept only when some "E+" or "E-" occurs, so "1.5E+3V" keeps its
            ' exponent and gives 1500. A lower-case e is always stripped.
            If SourceString.Contains("E+") Or SourceString.Contains("E-") Then
                AllowVal &= "E"
            End If
            Dim lp As Int32 = 0
            Do While lp <= SourceString.Length - 1
                If AllowVal.Contains(SourceString.Substring(lp, 1)) = False Then
                    SourceString = SourceString.Substring(0, lp) & SourceString.Substring(lp + 1)
                    ' Stepping back re-examines the same index, which now holds the character that
                    ' followed the removed one.
                    lp = lp - 1
                End If
                lp = lp + 1
            Loop
        End If
        Return CSng(myVal(SourceString))
    End Function
    ''' <summary>
    ''' Gibt einen formatierten Wert zurück.
    ''' </summary>
    ''' <returns>System.Double</returns>
    Public Function myVal(ByVal SourceString As String) As Double
        Try
            ' Nothing converts to 0 for Double.
            If SourceString Is Nothing Then Return Nothing
            If SourceString.Length = 0 Then Return Nothing
            If SourceString.StartsWith("+") Then SourceString = SourceString.Substring(1)
            ' Both "." and "," become the current decimal separator, so group separators are not
            ' supported. "1,234.5" ends up with two separators, fails, and yields 0.
            SourceString = SourceString.Replace(".", DecimalPoint)
            SourceString = SourceString.Replace(",", DecimalPoint)
            ' A lone minus sign reads as 0.
            If SourceString = "-" Then SourceString = "0"
            'Convert
            If SourceString.ToLower.Contains("e") Then
                Try
                    Return Double.Parse(SourceString, Globalization.NumberStyles.Float)
                Catch ex As Exception
                    Return Convert.ToDouble(Convert.ToDecimal(SourceString))
                End Try
            Else
                Return Convert.ToDouble(Convert.ToDecimal(SourceString))
            End If
        Catch ex As Exception
            ' Any parse failure yields 0, which looks the same as a parsed zero.
            Return 0
        End Try
    End Function
    Public Function IsLarger(ByVal V1 As String, ByVal V2 As String) As Boolean
        Dim Cnt As Int32 = V1.Length
        If V2.Length < Cnt Then Cnt = V2.Length
        For i As Int32 = 1 To Cnt
            ' Character codes are compared over the shared length only. With an equal prefix the
            ' result is False whatever the lengths, so "ab" is not larger than "a", while "b" is
            ' larger than "abc".
            If Asc(Mid(V1, i, 1)) > Asc(Mid(V2, i, 1)) Then
                Return True
            ElseIf Asc(Mid(V1, i, 1)) < Asc(Mid(V2, i, 1)) Then
                Exit For
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Switch Value from V1 with V2
    ''' </summary>
    Public Sub Swap(ByRef V1 As Date, ByRef V2 As Date)
        Dim v3 As Date = V1
        V1 = V2
        V2 = v3
    End Sub
    ''' <summary>
    ''' Switch Value from V1 with V2
    ''' </summary>
    Public Sub Swap(ByRef V1 As Int32, ByRef V2 As Int32)
        Dim v3 As Int32 = V1
        V1 = V2
        V2 = v3
    End Sub
    ''' <summary>
    ''' Switch Value from V1 with V2
    ''' </summary>
    Public Sub Swap(ByRef V1 As Object, ByRef V2 As Object)
        Dim v3 As Object = V1
        V1 = V2
        V2 = v3
    End Sub
    ''' <summary>
    ''' Switch Value from V1 with V2
    ''' </summary>
    Public Sub Swap(ByRef V1() As Byte, ByRef V2() As Byte)
        Dim v3() As Byte = V1
        V1 = V2
        V2 = v3
    End Sub
    ''' <summary>
    ''' Sortiert die Liste item auf- oder absteigend
    ''' </summary>
    ''' <param name="myArray">Das Array, das sortiert werden soll.</param>
    ''' <param name="SortKeyArray">Das Array, nachdem das myArray sortiert werden sollen.</param>
    ''' <param name="ASC">Sortierrichtung aufsteigend ja/nein</param>
    ''' <remarks>Die beiden Arrays werden sortiert.</remarks>
    Public Sub BubbleSort(ByRef myArray() As Int32, ByVal SortKeyArray() As Double, Optional ByVal ASC As Boolean = True)
        ' myArray is resized to the key count: extra slots get 0 and surplus entries are dropped.
        ' The keys are passed ByVal, but the array object is shared, so the caller's key array is
        ' reordered too.
        ReDim Preserve myArray(UBound(SortKeyArray))
        For i As Int32 = 0 To UBound(SortKeyArray)
            For j As Int32 = i + 1 To UBound(SortKeyArray)
                If ASC Then
                    If SortKeyArray(i) > SortKeyArray(j) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                Else
                    If SortKeyArray(i) < SortKeyArray(j) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sortiert die Liste item auf- oder absteigend
    ''' </summary>
    ''' <param name="myArray">Das Array, das sortiert werden soll.</param>
    ''' <param name="SortKeyArray">Das Array, nachdem das myArray sortiert werden sollen.</param>
    ''' <param name="ASC">Sortierrichtung aufsteigend ja/nein</param>
    ''' <remarks>Die beiden Arrays werden sortiert.</remarks>
    Public Sub BubbleSort(ByRef myArray() As Int32, ByVal SortKeyArray() As String, Optional ByVal ASC As Boolean = True)
        ReDim Preserve myArray(UBound(SortKeyArray))
        For i As Int32 = 0 To UBound(SortKeyArray)
            For j As Int32 = i + 1 To UBound(SortKeyArray)
                If ASC Then
                    If IsLarger(SortKeyArray(i), SortKeyArray(j)) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                Else
                    ' Descending order swaps whenever the first key is not larger, and that
                    ' includes equal keys.
                    If IsLarger(SortKeyArray(i), SortKeyArray(j)) = False Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                End If
            Next
        Next
    End Sub
    Public Sub BubbleSort(ByRef myArray() As Int32, ByVal SortKeyArray() As Date, Optional ByVal ASC As Boolean = True)
        ReDim Preserve myArray(UBound(SortKeyArray))
        For i As Int32 = 0 To UBound(SortKeyArray)
            For j As Int32 = i + 1 To UBound(SortKeyArray)
                If ASC Then
                    If SortKeyArray(i) > SortKeyArray(j) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                Else
                    If SortKeyArray(i) < SortKeyArray(j) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                End If
            Next
        Next
    End Sub
    Public Function BytesToKbMbGb(ByVal ByteSize As Int64) As String
        ' CULng throws OverflowException for negative sizes.
        Return BytesToKbMbGb(CULng(ByteSize))
    End Function
    Public Function BytesToKbMbGb(ByVal ByteSize As UInt64) As String
        Dim A() As String = {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
        Dim B As Int32 = 0
        Dim Data As Double = ByteSize
        ' Steps are 1024: 1536 gives "1.5KB", 2048 gives "2KB" and 1023 gives "1023B".
        Do Until Data < 1024
            Data = Data / 1024
            B = B + 1

        Loop
        If System.Math.Truncate(Data) = Data Then
            Return String.Format("{0:0}", (Data)) & A(B)
        Else
            Return String.Format("{0:0.0}", (Data)) & A(B)
        End If
    End Function
    Public Function HzToKhzMhz(ByVal Hertz As Single, ByVal AllowRound As Boolean) As String
        Return HzToKhzMhz(Hertz, 0, AllowRound)
    End Function
    Public Function HzToKhzMhz(ByVal Hertz As Single) As String
        Return HzToKhzMhz(Hertz, 1, True)
    End Function
    Public Function HzToKhzMhz(ByVal Hertz As Single, ByVal Digits As Int32, ByVal AllowRound As Boolean) As String
        If Single.IsInfinity(Hertz) Then Hertz = 0
        If Single.IsNaN(Hertz) Then Hertz = 0
        Dim A() As String = {"Hz", "kHz", "MHz", "GHz", "THz", "PHz", "EHz"}
        Dim Data As String = ""
        Dim B As Int32 = 0
        Dim Val As Single = Hertz
        Dim Val1k As Int32 = 1000
        ' With rounding the fraction is kept and rounded to Digits: 2,500,000 Hz becomes 2500 and
        ' then 2.5, shown in MHz. Without rounding the loop stops once the next division would
        ' leave a fraction, so the same value stays at 2500 kHz. Negative values never leave Hz.
        Do Until Val < Val1k OrElse (Not AllowRound AndAlso GetDecimals(Val / Val1k) > 0)
            Val = Val / Val1k
            B = B + 1
        Loop
        Try
            ' Only a fractional value still in Hz with rounding off is printed unformatted.
            If B = 0 And GetDecimals(Val) > 0 And AllowRound = False Then
                Data = Val.ToString & A(B)
            Else
                Data = String.Format("{0:0." & CMon.TB.[String].modString.StringDub(Digits, "0") & "}" & A(B), Val)
            End If
        Catch ex As Exception
            ' Values of 1e21 Hz or more run past EHz. The index error lands here, and the raw
            ' Hertz value is returned.
            Data = CStr(Hertz) & "Hz"
        End Try
        Return Data
    End Function
    Public Function GetDecimals(ByVal V As Single) As Single
        If Single.IsInfinity(V) Then V = 0
        If Single.IsNaN(V) Then V = 0
        ' Fix truncates toward zero, so −2.75 gives −0.75.
        Dim GV As Single = Fix(V)
        Return V - GV
    End Function
    Public Function GetDecimals(ByVal V As Double) As Double
        If Double.IsInfinity(V) Then V = 0
        If Double.IsNaN(V) Then V = 0
        Dim GV As Double = Fix(V)
        Return V - GV
    End Function
    Public Function kHzMhzToHz(ByVal ValueString As String) As Single
        Dim value As Single = 0.0
        Dim str As String = ""
        Dim i As Int16

        ' Both "," and "." are turned into the culture's separator only when that separator is
        ' absent.
        If ValueString.Contains(DecimalPoint) = False Then
            ValueString = ValueString.Replace(",", DecimalPoint).Replace(".", DecimalPoint)
        End If

        ' The scan runs back to the last digit. Everything after it is the unit, and everything up
        ' to it goes to myVal. A space before the unit leaves the suffix unmatched, so "2.5 MHz"
        ' returns 2.5 while "2.5MHz" returns 2500000. Text with no digit returns 0.
        For i = CShort(ValueString.Length) To 1 Step -1
            If IsNumeric(Mid(ValueString, i, 1)) Then
                str = Mid(ValueString, i + 1)
                value = CSng(myVal(Left(ValueString, i)))
                Exit For
            End If
        Next
        ' Units match case-insensitively. Any other suffix leaves the value as plain Hz.
        Select Case str.ToLower
            Case "", "hz"
                value = value
            Case "k", "khz"
                value = value * 1000
            Case "m", "mhz"
                value = value * 1000000
            Case "g", "ghz"
                value = value * 1000000000
        End Select
        Return value
    End Function


    'Symbolischer Name          Wert        Konvertierung
    'HZ		                    1	        HZ * 1
    'KHZ                        1000        KHZ * 1000
    'MHZ                        1000000     MHZ * 1000000
    'GHZ                        1000000000  GHZ * 1000000000
    ''' <summary>
    ''' MyTrim
    ''' </summary>
    ''' <param name="Val">Wert</param>
    ''' <param name="Min">Nicht unterschreiten</param>
    ''' <param name="Max">Nicht überschreiten</param>
    ''' <returns>Wert zwischen Min/Max</returns>
    Public Function myTrim(ByVal Val As Int32, ByVal Min As Byte, ByVal Max As Byte) As Byte
        ' Clamping in Int32 first keeps the value passed to Convert.ToByte in range. When Min
        ' exceeds Max, Min wins.
        Return Convert.ToByte(System.Math.Max(System.Math.Min(Val, CInt(Max)), CInt(Min)))
    End Function
    ''' <summary>
    ''' MyTrim
    ''' </summary>
    ''' <param name="Val">Wert</param>
    ''' <param name="Min">Nicht unterschreiten</param>
    ''' <param name="Max">Nicht überschreiten</param>
    ''' <returns>Wert zwischen Min/Max</returns>
    Public Function myTrim(ByVal Val As Int32, ByVal Min As Int32, ByVal Max As Int32) As Int32
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function
    ''' <summary>
    ''' MyTrim
    ''' </summary>
    ''' <param name="Val">Wert</param>
    ''' <param name="Min">Nicht unterschreiten</param>
    ''' <param name="Max">Nicht überschreiten</param>
    ''' <returns>Wert zwischen Min/Max</returns>
    Public Function myTrim(ByVal Val As Int64, ByVal Min As Int64, ByVal Max As Int64) As Int64
        If Single.IsNaN(Val) Then Val = Min
        If Single.IsInfinity(Val) Then Val = Min
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function
    ''' <summary>
    ''' MyTrim
    ''' </summary>
    ''' <param name="Val">Wert</param>
    ''' <param name="Min">Nicht unterschreiten</param>
    ''' <param name="Max">Nicht überschreiten</param>
    ''' <returns>Wert zwischen Min/Max</returns>
    Public Function myTrim(ByVal Val As Single, ByVal Min As Single, ByVal Max As Single) As Single
        ' NaN and both infinities become Min, positive infinity included.
        If Single.IsNaN(Val) Then Val = Min
        If Single.IsInfinity(Val) Then Val = Min
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function
    ''' <summary>
    ''' MyTrim
    ''' </summary>
    ''' <param name="Val">Wert</param>
    ''' <param name="Min">Nicht unterschreiten</param>
    ''' <param name="Max">Nicht überschreiten</param>
    ''' <returns>Wert zwischen Min/Max</returns>
    Public Function myTrim(ByVal Val As Double, ByVal Min As Double, ByVal Max As Double) As Double
        If Double.IsNaN(Val) Then Val = Min
        If Double.IsInfinity(Val) Then Val = Min
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function
    Public Function MyTrimAngle(Angle As Double) As Double
        ' The result lies in 0..360, with 360 kept as is: 725 gives 5, −30 gives 330, and −360
        ' gives 0.
        Do While Angle > 360
            Angle -= 360
        Loop
        Do While Angle < 0
            Angle += 360
        Loop
        Return Angle
    End Function
    ''' <summary>
    ''' Damit können Trapezformen-Berechnungen durchgeführt werden.
    ''' </summary>
    Public Class MathTrapezoidClass
        ''' <summary>
        ''' Holds the four side lengths; every result is recomputed on each call.
        ''' </summary>
        Private m_longBase As Double
        Private m_shortBase As Double
        ''' <summary>
        ''' Left Leg
        ''' </summary>
        Private m_leftLeg As Double
        ''' <summary>
        ''' Right Leg
        ''' </summary>
        Private m_rightLeg As Double
        ''' <summary>
        ''' Represents a trapezoid's model.
        ''' </summary>
        ''' <param name="longbase">Long Base length</param>
        ''' <param name="shortbase">Short Base length</param>
        ''' <param name="leftLeg">Left Leg length</param>
        ''' <param name="rightLeg">Right Leg length</param>
        Public Sub New(longbase As Double, shortbase As Double, leftLeg As Double, rightLeg As Double)
            ' Lengths are stored as magnitudes, so a negative argument acts like its positive
            ' value.
            m_longBase = System.Math.Abs(longbase)
            m_shortBase = System.Math.Abs(shortbase)
            m_leftLeg = System.Math.Abs(leftLeg)
            m_rightLeg = System.Math.Abs(rightLeg)
        End Sub
        Private Function GetRightSmallBase() As Double
            ' Projection of the right leg onto the long base. It comes from h² = r² − x² = l² − (d
            ' − x)² with d = longBase − shortBase, so x = (r² − l² + d²) / (2d). Example: bases 10
            ' and 4 with legs 5 and 5 give d = 6 and x = 3. Equal bases divide by zero.
            Dim smallBase As Double = (m_rightLeg ^ 2 - m_leftLeg ^ 2 + m_longBase ^ 2 + m_shortBase ^ 2 - 2 * m_shortBase * m_longBase) / (2 * (m_longBase - m_shortBase))
            Return smallBase
        End Function
        ''' <summary>
        ''' Get the trapezoid's height.
        ''' </summary>
        Public Function GetHeight() As Double
            Dim rsb As Double = GetRightSmallBase()
            ' With the example above, h = √(25 − 9) = 4. Legs too short to span the base
            ' difference make the root negative, and the result is NaN.
            Dim h As Double = System.Math.Sqrt(m_rightLeg ^ 2 - rsb ^ 2)
            Return h
        End Function
        ''' <summary>
        ''' Get the trapezoid's square
        ''' </summary>
        Public Function GetSquare() As Double
            ' This is the area: 4 × (10 + 4) / 2 = 28 for the example trapezoid.
            Dim s As Double = GetHeight() * (m_longBase + m_shortBase) / 2
            Return s
        End Function
        Public Function GetLeftBaseRadianAngle() As Double
            ' Asin only reaches π/2, so an obtuse left base angle comes back as its supplement. 4
            ' / 5 gives 0.93.
            Dim angle As Double = System.Math.Round(System.Math.Asin(GetHeight() / m_leftLeg), 2)
            Return angle
        End Function
        Public Function GetRightBaseRadianAngle() As Double
            Dim rsb As Double = GetRightSmallBase()
            ' The argument simplifies to rsb / rightLeg, so a negative projection gives an obtuse
            ' angle. 3 / 5 gives 0.93 after rounding.
            Dim angle As Double = System.Math.Round(System.Math.Acos((m_rightLeg ^ 2 + rsb ^ 2 - GetHeight() ^ 2) / (2 * rsb * m_rightLeg)), 2)
            Return angle
        End Function
        Public Function GetLeftBaseDegreeAngle() As Double
            ' This converts the already rounded radian value, so 0.93 becomes 53.29 while the
            ' unrounded angle is about 53.13.
            Dim angle As Double = System.Math.Round(GetLeftBaseRadianAngle() * 180 / System.Math.PI, 2)
            Return angle
        End Function
        Public Function GetRightBaseDegreeAngle() As Double
            Dim angle As Double = System.Math.Round(GetRightBaseRadianAngle() * 180 / System.Math.PI, 2)
            Return angle
        End Function
    End Class
End Module
End Namespace
