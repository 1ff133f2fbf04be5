Imports CMon.TB.Controls

Public Class ControlsTests
    <Fact>
    Public Sub SerializeToString_RoundTripsAndClones()
        Dim src As New List(Of String) From {"a", "b"}
        Dim text As String = modControls.SerializeToString(src)
        Assert.Equal(src, CType(modControls.DeserializeFromString(text, Nothing), List(Of String)))
        Assert.Null(modControls.SerializeToString(Nothing))
        Assert.Equal("dflt", modControls.DeserializeFromString(Nothing, "dflt"))
        Dim copy As Object = Nothing
        modControls.CloneObject(src, copy)
        Assert.NotSame(src, copy)
        Assert.Equal(src, CType(copy, List(Of String)))
    End Sub
End Class
