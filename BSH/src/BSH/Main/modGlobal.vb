Namespace BSH.Main
Friend Module modGlobal
    ''' <summary>
    ''' The backup engine the program works with; set by whoever creates it.
    ''' </summary>
    Public GlobalBackup As BSH.Engine.BackupEngine
End Module
End Namespace
