''' <summary>
''' Splits paths at the last "\" or "/", without System.IO.Path's 260-character limit.
''' </summary>
Public Class Other
    Public Shared Function GetFileName(path As String) As String
        Return path.Substring(path.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
    End Function

    Public Shared Function GetDirectoryName(path As String) As String
        Dim index As Integer = path.LastIndexOfAny(New Char() {"\"c, "/"c})
        If index < 0 Then Return ""
        Return path.Substring(0, index)
    End Function
End Class
