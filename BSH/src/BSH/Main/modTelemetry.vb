' Gives the user a persistent random GUID on first start; the dialog, error and flush reporting
' methods do nothing.
Namespace BSH.Main
Module modTelemetry
    Public Sub InitAppStart()
        If My.Settings.UniqueUserId = "" Then
            My.Settings.UniqueUserId = Guid.NewGuid.ToString()
            My.Settings.Save()
        End If
    End Sub

    Public Sub SendDialogLoad(name As String)
    End Sub
    Public Sub SendError(ByVal exception As Exception)
    End Sub
    Public Sub FlushTelemetry()
    End Sub

End Module
End Namespace
