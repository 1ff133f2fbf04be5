Imports CMon.TB.Math

Public Class MathTests
    <Fact>
    Public Sub HzToKhzMhz_RoundsOnlyWhenAllowed()
        Dim d As String = modMath.DecimalPoint
        ' With rounding each step floors: 2,500,000 Hz -> 2500 kHz -> 2 MHz.
        Assert.Equal("2" & d & "00MHz", modMath.HzToKhzMhz(2500000, 2, True))
        ' Without rounding the division by 1000 would leave a fraction, so it stays in kHz.
        Assert.Equal("2500" & d & "00kHz", modMath.HzToKhzMhz(2500000, 2, False))
    End Sub
End Class
