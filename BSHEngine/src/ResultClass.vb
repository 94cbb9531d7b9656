''' <summary>
''' Progress and outcome of one backup, restore, delete or edit run. The worker thread writes the
''' fields, the caller polls them.
''' </summary>
Public Class ResultClass
    Public Enum Action
        dobackup
        dorestore
        dodelete
        dochange
    End Enum

    ''' <summary>
    ''' running comes first, so a new ResultClass reads as running until the worker ends it.
    ''' </summary>
    Public Enum Status
        running
        stopped
        failed
    End Enum

    Public _action As Action
    Public _status As Status
    Public _error As Integer
    Public _pbMarqee As Boolean
    Public _pbTotal As Integer
    Public _pbTotalMax As Integer
    Public _StatusTitle As String
    Public _StatusText As String
    Public _SourceFile As String
    Public _BackupFile As String
    Public _endswitherrors As Boolean
End Class
