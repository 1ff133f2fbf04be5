Imports CMon.TB.Math

''' <summary>
''' Each Fact calls modMath routines with small inputs whose results can be worked out by hand.
''' Expected numbers in text go through N, so they hold whatever the culture's decimal separator is.
''' </summary>
Public Class MathTests
    ' Numbers as the current culture prints them.
    Private Shared Function N(text As String) As String
        ' Expected strings are written with "." and changed to the separator that modMath reports.
        Return text.Replace(".", modMath.DecimalPoint)
    End Function

    <Fact>
    Public Sub BitsAndHex()
        ' 22 = 16 + 4 + 2 gives eight digits, the highest bit first; an empty string gives 0.
        Assert.Equal("00010110", modMath.ByteToBitString(22))
        Assert.Equal(22, modMath.BitStringToByte("00010110"))
        Assert.Equal(0, modMath.BitStringToByte(""))
        Assert.Equal(New Byte() {&HA, &HFF}, modMath.HexToByte("0AFF"))
        ' The bytes come out highest first with the separator between them: a Short or UShort
        ' gives two bytes, an Integer four and a Long eight.
        Assert.Equal("12-34", modMath.ValueToHex(CShort(&H1234), "-"))
        Assert.Equal("FF-FE", modMath.ValueToHex(CUShort(&HFFFE), "-"))
        Assert.Equal("01020304", modMath.ValueToHex(&H1020304, ""))
        Assert.Equal("0000000000000100", modMath.ValueToHex(256L, ""))
        ' Without a separator argument "-" is used, and 1 is printed without a leading zero.
        Assert.Equal("1-AB", modMath.ByteToHex(New Byte() {1, &HAB}))
    End Sub

    <Fact>
    Public Sub HexToByte_SeparatorsAndWidening()
        ' "-" goes before ","; a trailing separator is dropped; a single digit is widened.
        Assert.Equal(New Byte() {&HA, &HFF}, modMath.HexToByte("A-FF-"))
        ' A comma also works as a separator.
        Assert.Equal(New Byte() {1, 2}, modMath.HexToByte("1,2"))
        ' A single digit becomes one byte, with or without a separator given.
        Assert.Equal(New Byte() {&HA}, modMath.HexToByte("A"))
        Assert.Equal(New Byte() {&HA}, modMath.HexToByte("A", "-"))
        ' Nothing gives an empty array, while an odd digit count with no separator throws.
        Assert.Empty(modMath.HexToByte(Nothing))
        Assert.ThrowsAny(Of Exception)(Function() modMath.HexToByte("ABC", ""))
    End Sub

    <Fact>
    Public Sub ByteToHex_PadsOnlyWithoutSeparator()
        ' Two-digit padding happens only without a separator or when the third argument is True.
        Assert.Equal("01AB", modMath.ByteToHex(New Byte() {1, &HAB}, ""))
        Assert.Equal("1 AB", modMath.ByteToHex(New Byte() {1, &HAB}, " "))
        Assert.Equal("01-AB", modMath.ByteToHex(New Byte() {1, &HAB}, "-", True))
        ' Nothing gives an empty string.
        Assert.Equal("", modMath.ByteToHex(Nothing, "-"))
    End Sub

    <Fact>
    Public Sub Percent()
        ' 50 % of the span from 10 to 20 is 10 + 0.5 × 10 = 15, and ToPercent reverses this.
        Assert.Equal(15.0F, modMath.FromPercent(50, 10, 20))
        Assert.Equal(50.0F, modMath.ToPercent(15, 10, 20))
        ' Values outside the span are not clamped: 25 gives 150 %.
        Assert.Equal(150.0F, modMath.ToPercent(25, 10, 20))
        ' An empty span of 10 to 10 gives 0 instead of a division by zero.
        Assert.Equal(0.0F, modMath.ToPercent(5, 10, 10))
    End Sub

    <Fact>
    Public Sub BooleanConverter_WholeEntryMatch()
        ' Case does not matter ("ON"), the German "ein" counts, and so do the Boolean True and the
        ' number 1.
        For Each v As Object In {"yes", "ON", "1", "y", "Enabled", "ein", "true", True, 1}
            Assert.True(modMath.BooleanConverter(v), CStr(v))
        Next
        ' "10" and "yes no" are false, since the whole entry must match a word and containing one
        ' is not enough.
        For Each v As Object In {"10", "no", "", "off", False, 0, "yes no"}
            Assert.False(modMath.BooleanConverter(v), CStr(v))
        Next
        ' Nothing is false.
        Assert.False(modMath.BooleanConverter(Nothing))
    End Sub

    <Fact>
    Public Sub PosToPixAndBack()
        Dim map As New RectangleF(100, 0, 50, 100)
        ' The map spans X 100 to 150 on a 200-pixel width, so 110 maps to (110 − 100) / 50 × 200 =
        ' 40; Y spans 0 to 100 on 100 pixels, so 20 stays 20.
        Assert.Equal(New PointF(40, 20), modMath.PosToPix(New PointF(110, 20), map, New Size(200, 100)))
        Assert.Equal(New PointF(110, 20), modMath.PixToPos(New PointF(40, 20), map, New SizeF(200, 100)))
        ' The rectangle's X range of 110 to 120 becomes 40 to 80, a width of 40, and PixToPos maps
        ' it back.
        Assert.Equal(New RectangleF(40, 0, 40, 50), modMath.PosToPix(New RectangleF(110, 0, 10, 50), map, New SizeF(200, 100)))
        Assert.Equal(New RectangleF(110, 0, 10, 50), modMath.PixToPos(New RectangleF(40, 0, 40, 50), map, New SizeF(200, 100)))
    End Sub

    <Fact>
    Public Sub PosToPix_RoundsCornersAndGuardsZeroMaps()
        ' Corners round half to even: 2.5 -> 2, 3.5 -> 4, 4.5 -> 4.
        Dim map As New RectangleF(0, 0, 100, 100)
        ' The map and the pixel size are both 100, so only rounding acts: the corners 2.5, 3.5,
        ' 3.5 and 4.5 become 2, 4, 4 and 4.
        Assert.Equal(RectangleF.FromLTRB(2, 4, 4, 4), modMath.PosToPix(New RectangleF(2.5, 3.5, 1, 1), map, New SizeF(100, 100)))
        ' A map of width 0, a NaN coordinate and an infinite coordinate all give (1, 1).
        Assert.Equal(New PointF(1, 1), modMath.PosToPix(New PointF(5, 5), New RectangleF(0, 0, 0, 10), New Size(10, 10)))
        Assert.Equal(New PointF(1, 1), modMath.PosToPix(New PointF(Single.NaN, 5), map, New Size(10, 10)))
        Assert.Equal(New PointF(1, 1), modMath.PixToPos(New PointF(Single.PositiveInfinity, 5), map, New SizeF(10, 10)))
    End Sub

    <Fact>
    Public Sub Rectangles()
        ' The two corners (10, 20) and (0, 5) give X 0, Y 5, width 10, height 15.
        Assert.Equal(New RectangleF(0, 5, 10, 15), modMath.RectToPositiveRect(10, 20, 0, 5))
        ' The text arguments accept both "," and "." as decimal separators.
        Assert.Equal(New RectangleF(0, 0.5, 10, 2), modMath.RectToPositiveRect("10", "2,5", "0", "0.5"))
        ' A negative width or height moves the origin back: X 10 with width −4 gives X 6, width 4.
        Assert.Equal(New RectangleF(6, 6, 4, 4), modMath.RectToPositiveRect(New RectangleF(10, 10, -4, -4)))
        Assert.Equal(New Rectangle(-4, 6, 4, 4), modMath.RectToPositiveRect(New Rectangle(0, 10, -4, -4)))
        ' The rectangle grows by 1 and 2 on every side, so the width and height increase by 2 and
        ' 4.
        Assert.Equal(New RectangleF(-1, -2, 12, 14), modMath.InflateRect(New RectangleF(0, 0, 10, 10), 1, 2))
        ' A flipped rectangle grows outward too: X 10, Width -4 inflated by 1 gives X 11, Width -6.
        Assert.Equal(New RectangleF(11, 11, -6, -6), modMath.InflateRect(New RectangleF(10, 10, -4, -4), 1, 1))
        ' The second rectangle is read as spanning 5 to 15, which overlaps 0 to 10; spanning 20 to
        ' 30 it does not.
        Assert.True(modMath.InsectsWith(New Rectangle(0, 0, 10, 10), New Rectangle(15, 15, -10, -10)))
        Assert.False(modMath.InsectsWith(New RectangleF(0, 0, 10, 10), New RectangleF(30, 30, -10, -10)))
        ' Edges count as inside, in either orientation.
        Assert.True(modMath.ContainsPoint(New Rectangle(10, 10, -10, -10), New Point(0, 0)))
        ' The flipped rectangle spans 0 to 10, so x = 11 lies outside.
        Assert.False(modMath.ContainsPoint(New Rectangle(10, 10, -10, -10), New Point(11, 5)))
        Assert.True(modMath.ContainsPoint(New RectangleF(0, 0, 10, 10), New PointF(10, 10)))
        Assert.False(modMath.ContainsPoint(New RectangleF(0, 0, 10, 10), New PointF(5, 10.5)))
    End Sub

    <Fact>
    Public Sub Average_RunningMean()
        ' (2 + 4 + 9) / 3 = 5.
        Assert.Equal(5.0F, modMath.Average(New List(Of Single) From {2, 4, 9}))
        Assert.Equal(5.0, modMath.Average(New List(Of Double) From {2, 4, 9}), 10)
        Assert.Equal(7.0F, modMath.Average(New List(Of Single) From {7}))
        ' Nothing and an empty list both give 0.
        Assert.Equal(0.0, modMath.Average(CType(Nothing, List(Of Double))))
        Assert.Equal(0.0F, modMath.Average(New List(Of Single)))
    End Sub

    <Fact>
    Public Sub Angles()
        ' From (1, 1) to (0, 1) points along −X, giving π; straight up +Y gives π / 2.
        Assert.Equal(System.Math.PI, modMath.GetAngle(New PointF(1, 1), New PointF(0, 1)), 10)
        Assert.Equal(System.Math.PI / 2, modMath.GetAngle(New PointF(0, 0), New PointF(0, 5)), 10)
        ' (3, −3) lies on the diagonal at −π / 4, doubled here to compare with −π / 2.
        Assert.Equal(-System.Math.PI / 2, modMath.GetAngle(New PointF(0, 0), New PointF(3, -3)) * 2, 5)
        ' Equal points give 0.
        Assert.Equal(0.0, modMath.GetAngle(New PointF(2, 2), New PointF(2, 2)))
        ' 0 degrees points along +Y, 90 along +X.
        Dim p As PointF = modMath.AngleToPoint(0, 10, New PointF(1, 1))
        ' At 0 degrees the point moves 10 along +Y from (1, 1) to (1, 11).
        Assert.Equal(1.0F, p.X, 4)
        Assert.Equal(11.0F, p.Y, 4)
        p = modMath.AngleToPoint(90, 10, New PointF(1, 1))
        ' At 90 degrees it moves along +X to (11, 1).
        Assert.Equal(11.0F, p.X, 4)
        Assert.Equal(1.0F, p.Y, 4)
        ' 725 − 2 × 360 = 5, and −30 + 360 = 330.
        Assert.Equal(5.0, modMath.MyTrimAngle(725))
        Assert.Equal(330.0, modMath.MyTrimAngle(-30))
        ' −360 becomes 0, while 360 itself stays 360.
        Assert.Equal(0.0, modMath.MyTrimAngle(-360))
        Assert.Equal(360.0, modMath.MyTrimAngle(360))
    End Sub

    <Fact>
    Public Sub MyVal_SeparatorsAndExponents()
        Assert.Equal(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, modMath.DecimalPoint)
        ' Both "." and "," are read as the decimal point.
        Assert.Equal(1.5, modMath.myVal("1.5"))
        Assert.Equal(1.5, modMath.myVal("1,5"))
        Assert.Equal(3.0, modMath.myVal("+3"))
        Assert.Equal(-2.25, modMath.myVal("-2.25"))
        ' Both separators become the decimal point, so grouped numbers fail and give 0.
        Assert.Equal(0.0, modMath.myVal("1,234.5"))
        ' A lone sign, Nothing and text without digits give 0.
        Assert.Equal(0.0, modMath.myVal("-"))
        Assert.Equal(0.0, modMath.myVal(Nothing))
        Assert.Equal(0.0, modMath.myVal("abc"))
        ' An exponent with upper- or lower-case e is read when letters are not removed.
        Assert.Equal(1500.0, modMath.myVal("1.5E+3"))
        Assert.Equal(2000.0, modMath.myVal("2e3"))
        ' Removing letters keeps a capital E only beside "E+" or "E-"; a lower-case e goes.
        Assert.Equal(1500.0F, modMath.myVal("1.5E+3V", True))
        ' With letters removed, "12abc" gives 12, and "2e3x" loses its lower-case e and becomes
        ' 23.
        Assert.Equal(12.0F, modMath.myVal("12abc", True))
        Assert.Equal(23.0F, modMath.myVal("2e3x", True))
        Assert.Equal(0.0F, modMath.myVal(Nothing, True))
    End Sub

    <Fact>
    Public Sub SortingByKeys()
        ' "b" counts as larger than "abc" at the first character, while "ab" does not count as
        ' larger than "a", nor "a" than "b".
        Assert.True(modMath.IsLarger("b", "abc"))
        Assert.False(modMath.IsLarger("ab", "a"))
        Assert.False(modMath.IsLarger("a", "b"))
        Dim x As Integer = 1, y As Integer = 2
        ' Swap exchanges the two variables through its ByRef parameters.
        modMath.Swap(x, y)
        Assert.Equal({2, 1}, {x, y})

        Dim arr() As Integer = {10, 20, 30}
        Dim keys() As Double = {3, 1, 2}
        ' The keys 3, 1, 2 put the items in the order 20, 30, 10, and the key array is sorted
        ' along with them.
        modMath.BubbleSort(arr, keys)
        Assert.Equal({20, 30, 10}, arr)
        Assert.Equal({1.0, 2.0, 3.0}, keys)
        ' The keys are now 1, 2, 3, so a descending sort reverses the items.
        modMath.BubbleSort(arr, keys, False)
        Assert.Equal({10, 30, 20}, arr)

        ' myArray takes the length of the keys: missing slots are 0.
        Dim shortArr() As Integer = {5}
        modMath.BubbleSort(shortArr, New Date() {#1/2/2020#, #1/1/2020#})
        ' The keys are out of order, so the value 5 and the added empty slot swap places.
        Assert.Equal({0, 5}, shortArr)
        Dim dates() As Integer = {1, 2}
        modMath.BubbleSort(dates, New Date() {#1/1/2020#, #1/2/2020#}, False)
        ' Ascending keys sorted descending swap the two items.
        Assert.Equal({2, 1}, dates)

        Dim s() As Integer = {1, 2, 3}
        modMath.BubbleSort(s, New String() {"b", "a", "c"})
        ' The keys b, a, c sort to a, b, c, moving item 2 first.
        Assert.Equal({2, 1, 3}, s)
    End Sub

    <Fact>
    Public Sub BubbleSort_DescendingSwapsEqualKeys()
        Dim s() As Integer = {1, 2, 3}
        modMath.BubbleSort(s, New String() {"b", "a", "c"}, False)
        ' Descending gives c, b, a, so the order becomes 3, 1, 2.
        Assert.Equal({3, 1, 2}, s)
        Dim same() As Integer = {1, 2}
        modMath.BubbleSort(same, New String() {"a", "a"}, False)
        ' With equal keys a descending sort still swaps the pair, while an ascending sort leaves
        ' it.
        Assert.Equal({2, 1}, same)
        modMath.BubbleSort(same, New String() {"a", "a"}, True)
        Assert.Equal({2, 1}, same)
    End Sub

    <Fact>
    Public Sub Units()
        ' 1536 / 1024 = 1.5 KB; a whole result such as 2 KB has no decimals.
        Assert.Equal(N("1.5KB"), modMath.BytesToKbMbGb(1536L))
        Assert.Equal("2KB", modMath.BytesToKbMbGb(2048L))
        ' Values below 1024 stay in bytes, and 2^30 is exactly 1 GB.
        Assert.Equal("1023B", modMath.BytesToKbMbGb(1023UL))
        Assert.Equal("1GB", modMath.BytesToKbMbGb(1L << 30))
        ' A negative Long throws an OverflowException.
        Assert.Throws(Of OverflowException)(Function() modMath.BytesToKbMbGb(-1L))
        Assert.Equal(N("2.5MHz"), modMath.HzToKhzMhz(2500000))
        ' The unit letter scales the number: M by a million, k by a thousand and G by a billion.
        Assert.Equal(2500000.0F, modMath.kHzMhzToHz("2.5MHz"))
        ' A space before the unit means it is not applied, so 2.5 comes back.
        Assert.Equal(2.5F, modMath.kHzMhzToHz("2.5 MHz"))
        Assert.Equal(1500.0F, modMath.kHzMhzToHz("1,5kHz"))
        Assert.Equal(3000000000.0F, modMath.kHzMhzToHz("3G"))
        ' An unknown suffix leaves the number as it is; no number at all gives 0.
        Assert.Equal(7.0F, modMath.kHzMhzToHz("7xyz"))
        Assert.Equal(0.0F, modMath.kHzMhzToHz("abc"))
        ' The fraction keeps the sign: −2.75 gives −0.75.
        Assert.Equal(-0.75F, modMath.GetDecimals(-2.75F))
        Assert.Equal(0.25, modMath.GetDecimals(3.25), 10)
        ' NaN gives 0.
        Assert.Equal(0.0, modMath.GetDecimals(Double.NaN))
    End Sub

    <Fact>
    Public Sub HzToKhzMhz_RoundsOnlyWhenAllowed()
        ' With rounding the last unit's fraction is rounded to the digits: 2,500,000 Hz -> 2.50 MHz.
        Assert.Equal(N("2.50MHz"), modMath.HzToKhzMhz(2500000, 2, True))
        ' Without rounding the division by 1000 would leave a fraction, so it stays in kHz.
        Assert.Equal(N("2500.00kHz"), modMath.HzToKhzMhz(2500000, 2, False))
        ' 3,000,000 divides by 1000 twice with nothing left over, so it becomes 3MHz even without
        ' rounding, and without decimals.
        Assert.Equal("3MHz", modMath.HzToKhzMhz(3000000, False))
        ' A fraction still in Hz without rounding is printed as it is.
        Assert.Equal(1500.5F.ToString & "Hz", modMath.HzToKhzMhz(1500.5, False))
        ' NaN prints as 0.0Hz.
        Assert.Equal(N("0.0Hz"), modMath.HzToKhzMhz(Single.NaN))
        ' A negative value is not moved to kHz.
        Assert.Equal(N("-5000.0Hz"), modMath.HzToKhzMhz(-5000))
        ' Past EHz the raw value comes back.
        Assert.Equal(CStr(1.0E+22F) & "Hz", modMath.HzToKhzMhz(1.0E+22F))
    End Sub

    <Fact>
    Public Sub Clamping()
        ' Values outside the bounds are clamped: 300 to 255 and −5 to 10.
        Assert.Equal(CByte(255), modMath.myTrim(300, CByte(0), CByte(255)))
        Assert.Equal(CByte(10), modMath.myTrim(-5, CByte(10), CByte(20)))
        Assert.Equal(10, modMath.myTrim(5, 10, 20))
        ' With a maximum of 0 below the minimum of 10, the result is the minimum.
        Assert.Equal(10, modMath.myTrim(5, 10, 0))
        Assert.Equal(20L, modMath.myTrim(25L, 0L, 20L))
        ' NaN and positive infinity both give the lower bound 1, not the upper bound.
        Assert.Equal(1.0F, modMath.myTrim(Single.NaN, 1.0F, 2.0F))
        Assert.Equal(1.0F, modMath.myTrim(Single.PositiveInfinity, 1.0F, 2.0F))
        Assert.Equal(1.5F, modMath.myTrim(1.5F, 1.0F, 2.0F))
        ' Negative infinity gives the lower bound, and 3 is clamped to the upper bound 2.
        Assert.Equal(-1.0, modMath.myTrim(Double.NegativeInfinity, -1.0, 2.0))
        Assert.Equal(2.0, modMath.myTrim(3.0, -1.0, 2.0))
    End Sub

    <Fact>
    Public Sub Trapezoid()
        ' Bases 10 and 4 with legs 5 and 5: projection 3, height 4, area 28.
        Dim t As New modMath.MathTrapezoidClass(10, 4, 5, -5)
        ' The projection is (10 − 4) / 2 = 3, so the height is √(5² − 3²) = 4 and the area is (10
        ' + 4) / 2 × 4 = 28.
        Assert.Equal(4.0, t.GetHeight(), 10)
        Assert.Equal(28.0, t.GetSquare(), 10)
        ' atan(4 / 3) = 0.927 rounds to 0.93 radians.
        Assert.Equal(0.93, t.GetLeftBaseRadianAngle())
        Assert.Equal(0.93, t.GetRightBaseRadianAngle())
        ' 0.93 × 180 / π = 53.285 gives 53.29, so the degrees come from the rounded radians and
        ' not from the exact 53.13.
        Assert.Equal(53.29, t.GetLeftBaseDegreeAngle())
        Assert.Equal(53.29, t.GetRightBaseDegreeAngle())
        ' Legs of 1 cannot span a projection of 3, so the height is NaN.
        Assert.True(Double.IsNaN(New modMath.MathTrapezoidClass(10, 4, 1, 1).GetHeight()))
    End Sub
End Class
