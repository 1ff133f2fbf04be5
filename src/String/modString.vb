Namespace [String]
''' <summary>
''' String-Functions
''' </summary>
Public Module modString
    ''' <summary>
    ''' Wiederholt Text Count-mal: StringDub(2, "0") gives "00"; Count 0 or less gives "".
    ''' </summary>
    Public Function StringDub(ByVal Count As Int32, ByVal Text As String) As String
        Dim Rtrn As New System.Text.StringBuilder
        For i As Int32 = 1 To Count
            Rtrn.Append(Text)
        Next
        Return Rtrn.ToString
    End Function
End Module
End Namespace
