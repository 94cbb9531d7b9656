''' <summary>
''' One row of versiontable as the version queries return it.
''' </summary>
Public Class VersionDetails
    Public vId As String
    Public vTitle As String
    Public vDescription As String
    Public vSources As String
    Public vDate As Date
    Public vStable As Boolean
    Public vSize As Long
End Class
