Imports System.IO

''' <summary>
''' Backup to and restore from a local folder.
''' </summary>
Public Class LocalBackupTests
    <Fact>
    Public Sub FirstBackupIsFullAndStoresTheFilesBelowTheVersionFolder()
        Dim work As String = Nothing
        Dim engine As BackupEngine = NewEngine(work)
        Assert.Equal(ResultClass.Status.stopped, Backup(engine)._status)

        Dim version As VersionDetails = engine.DatabaseSystem.GetLatestBackup()
        Dim versionFolder As String = work & "\backup\" & version.vDate.ToString("dd-MM-yyyy HH-mm-ss")
        Assert.Equal("alpha", File.ReadAllText(versionFolder & "\src\a.txt"))
        Assert.Equal("bravo", File.ReadAllText(versionFolder & "\src\sub\b.txt"))
        Assert.True(File.Exists(work & "\backup\backup.bshdb"))
        Assert.Equal("1", File.ReadAllText(work & "\backup\backup.bshv"))
        Assert.Equal(version.vId, engine.DatabaseSystem.GetLatestFullBackup().vId)
    End Sub
End Class
