''' <summary>
''' Writes the engine's log to the Windows event log (source "BSH", log "Application").
''' </summary>
Public Class BackupProtocol
    Private Const LogSource As String = "BSH"

    ''' <summary>
    ''' Never throws: a log that cannot be written is dropped.
    ''' </summary>
    Public Shared Sub AddLog(message As String, type As EventLogEntryType, eventId As Integer)
        Try
            If Not EventLog.SourceExists(LogSource) Then EventLog.CreateEventSource(LogSource, "Application")
            EventLog.WriteEntry(LogSource, message, type, eventId)
        Catch ex As Exception
        End Try
    End Sub
End Class
