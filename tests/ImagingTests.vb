Imports CMon.TB.Imaging

Public Class ImagingTests
    <Fact>
    Public Sub ColorToHexConverter_DropsAlpha()
        Assert.Equal("0AABFF", modImaging.ColorToHexConverter(Color.FromArgb(128, 10, 171, 255)))
    End Sub
End Class
