''' <summary>
''' Handler for exceptions no worker caught; the jobs register it for their thread's domain.
''' </summary>
Public Module modError
    Public Sub errGlobalException(sender As Object, e As UnhandledExceptionEventArgs)
        BackupProtocol.AddLog("Unbehandelter Fehler: " & e.ExceptionObject.ToString, EventLogEntryType.Error, 9999)
    End Sub
End Module
