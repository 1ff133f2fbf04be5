Imports CMon.TB.Controls
Imports CMon.TB.Imaging

''' <summary>
''' Both routines render a formatted RichTextBox into a bitmap, and each test checks the same colour
''' and wrapping marks in the result.
''' </summary>
Public Class RichTextTests
    ' A red, bold first word, then a line longer than the 200-pixel bitmap is wide.
    Private Shared Function Box() As RichTextBox
        Dim rtb As New RichTextBox With {.Size = New Size(200, 120), .Font = New Font("DejaVu Sans", 10)}
        rtb.Text = "Red words start a line that is far longer than the bitmap is wide"
        ' The first three characters, the word Red, are made red and bold.
        rtb.SelectionStart = 0
        rtb.SelectionLength = 3
        rtb.SelectionColor = Color.Red
        rtb.SelectionFont = New Font(rtb.Font, FontStyle.Bold)
        Return rtb
    End Function

    Private Shared Function White() As Bitmap
        ' The bitmap has the same 200 by 120 size as the box.
        Dim bm As New Bitmap(200, 120)
        Using g As Graphics = Graphics.FromImage(bm)
            ' The white background lets red and dark pixels stand out as ink.
            g.Clear(Color.White)
        End Using
        Return bm
    End Function

    ' Red where the first word stands, and ink on a second row below it.
    Private Shared Sub CheckRendered(bm As Bitmap)
        Dim red As Integer = 0
        For x As Integer = 0 To 40
            For y As Integer = 0 To 18
                Dim c As Color = bm.GetPixel(x, y)
                ' A pixel counts as red when R is high and G and B are low.
                If c.R > 180 AndAlso c.G < 100 AndAlso c.B < 100 Then red += 1
            Next
        Next
        Assert.True(red > 5, "no red pixels where the first word stands")
        Dim secondRow As Integer = 0
        For x As Integer = 0 To bm.Width - 1
            ' Rows 22 to 40 lie below the first line, so dark pixels there show that the text
            ' wrapped.
            For y As Integer = 22 To 40
                If bm.GetPixel(x, y).GetBrightness < 0.5 Then secondRow += 1
            Next
        Next
        Assert.True(secondRow > 5, "the wrapped text has no second row")
    End Sub

    <Fact>
    Public Sub RichTextBoxToBitmap_DrawsColouredAndWrappedText()
        Dim bm As Bitmap = White()
        Dim before, after As Integer
        ' The two ByRef counters are filled by the call, and the second must end larger than the
        ' first.
        modControls.RichTextBoxToBitmap(Box(), bm, Nothing, before, after)
        CheckRendered(bm)
        Assert.True(after > before)
        Dim bm2 As Bitmap = White()
        ' The overload without the counters draws the same result.
        modControls.RichTextBoxToBitmap(Box(), bm2)
        CheckRendered(bm2)
    End Sub

    <Fact>
    Public Sub RtbToBitmap_DrawsColouredAndWrappedText()
        Dim bm As Bitmap = White()
        modImaging.RtbToBitmap(Box(), bm, Nothing)
        CheckRendered(bm)
        Dim created As Bitmap = Nothing
        ' With a target of Nothing, a bitmap is created at the box's size and returned through the
        ' ByRef argument.
        modImaging.RtbToBitmap(Box(), created, Nothing)
        Assert.Equal(New Size(200, 120), created.Size)
    End Sub
End Class
