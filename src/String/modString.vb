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
    ''' <summary>
    ''' The text's bytes in the given encoding, as Base64.
    ''' </summary>
    Public Function ToBase64String(ByVal value As String, ByVal Encoding As System.Text.Encoding) As String
        Return Convert.ToBase64String(Encoding.GetBytes(value))
    End Function
    ''' <summary>
    ''' Inverse of ToBase64String; malformed Base64 throws FormatException.
    ''' </summary>
    Public Function FromBase64String(ByVal value As String, ByVal Encoding As System.Text.Encoding) As String
        Return Encoding.GetString(Convert.FromBase64String(value))
    End Function
End Module
End Namespace
