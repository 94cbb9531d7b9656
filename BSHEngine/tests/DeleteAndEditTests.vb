Imports System.IO

''' <summary>
''' Deleting versions and single files, decrypting a backup, and aborting a backup run, each on a
''' local backup folder.
''' </summary>
Public Class DeleteAndEditTests
    ''' <summary>
    ''' Two versions: the second stores a changed sub\b.txt and reuses a.txt of the first.
    ''' </summary>
    Private Function TwoVersions(ByRef work As String, ByRef folder1 As String, ByRef folder2 As String) As BackupEngine
        ' Version folders are named after the version's date as day-month-year
        ' hours-minutes-seconds, so the two folder paths are read from the catalogue after each
        ' run.
        Dim engine As BackupEngine = NewEngine(work)
        Backup(engine)
        folder1 = work & "\backup\" & engine.DatabaseSystem.GetLatestBackup().vDate.ToString("dd-MM-yyyy HH-mm-ss")
        ' Changing b.txt makes the second run store a new copy of it and link a.txt from the first
        ' version.
        WriteFile(work & "\src\sub\b.txt", "bravo two")
        Backup(engine)
        folder2 = work & "\backup\" & engine.DatabaseSystem.GetLatestBackup().vDate.ToString("dd-MM-yyyy HH-mm-ss")
        Return engine
    End Function

    <Fact>
    Public Sub DeleteVersionKeepsSharedFilesAndRemovesEmptyVersionFolders()
        Dim work As String = Nothing, folder1 As String = Nothing, folder2 As String = Nothing
        Dim engine As BackupEngine = TwoVersions(work, folder1, folder2)
        ' Newest first: versions(0) is the second version and versions(1) the first.
        Dim versions As List(Of VersionDetails) = engine.DatabaseSystem.GetVersions()

        Dim result As New ResultClass
        ' StartDelete reports through the ResultClass; WaitFor blocks until the run is over, and
        ' only then are the checks valid.
        engine.DatabaseSystem.StartDelete(versions(1).vId, result)
        WaitFor(result)
        Assert.Equal(ResultClass.Status.stopped, result._status)
        ' The first version's b.txt has no other user and is removed, while a.txt stays in folder1
        ' because the second version still links it.
        Assert.False(File.Exists(folder1 & "\src\sub\b.txt"))
        Assert.Equal("alpha", File.ReadAllText(folder1 & "\src\a.txt"))
        Assert.Equal("bravo two", File.ReadAllText(folder2 & "\src\sub\b.txt"))
        Assert.Equal(versions(0).vId, Assert.Single(engine.DatabaseSystem.GetVersions()).vId)
        ' The counter on the medium rises with each change made to it: two backup runs and one
        ' delete give "3".
        Assert.Equal("3", File.ReadAllText(work & "\backup\backup.bshv"))
        ' After the delete, the medium's catalogue copy is byte for byte the local catalogue.
        Assert.Equal(File.ReadAllBytes(work & "\catalogue.db"), File.ReadAllBytes(work & "\backup\backup.bshdb"))

        ' a.txt now belongs to the second version alone, so both version folders empty out.
        result = New ResultClass
        engine.DatabaseSystem.StartDelete(versions(0).vId, result)
        WaitFor(result)
        Assert.Empty(engine.DatabaseSystem.GetVersions())
        ' Once the last version is gone no version folder is left; only files remain directly in
        ' the backup folder.
        Assert.Empty(Directory.GetDirectories(work & "\backup"))
    End Sub

    <Fact>
    Public Sub DeleteSingleRemovesEveryStoredVersionOfTheMatchedFiles()
        Dim work As String = Nothing, folder1 As String = Nothing, folder2 As String = Nothing
        Dim engine As BackupEngine = TwoVersions(work, folder1, folder2)

        Dim result As New ResultClass
        ' Every stored copy of b.txt in \src\sub\ goes, in both version folders, along with its
        ' catalogue rows; a.txt is untouched.
        engine.DatabaseSystem.StartDeleteSingle("b.txt", "\src\sub\", result)
        WaitFor(result)
        Assert.Equal(ResultClass.Status.stopped, result._status)
        Assert.False(File.Exists(folder1 & "\src\sub\b.txt"))
        Assert.False(File.Exists(folder2 & "\src\sub\b.txt"))
        Assert.Empty(engine.DatabaseSystem.getVersionsByFile("b.txt", "%"))
        Assert.True(File.Exists(folder1 & "\src\a.txt"))

        result = New ResultClass
        ' An empty name with the "\src\%" path matches every file below \src\, so a.txt goes too
        ' and no row of any file is left.
        engine.DatabaseSystem.StartDeleteSingle("", "\src\%", result)
        WaitFor(result)
        Assert.Equal(ResultClass.Status.stopped, result._status)
        Assert.False(File.Exists(folder1 & "\src\a.txt"))
        Assert.Empty(engine.DatabaseSystem.getVersionsByFile("%", "%"))
    End Sub

    <Fact>
    Public Sub EditDecryptsEveryEncryptedFileAndTurnsEncryptionOff()
        Dim work As String = Nothing
        Dim engine As BackupEngine = NewEngine(work)
        ' Its target path is over 255 characters long, so it is stored in the _LONGFILES_ folder.
        Dim longFolder As String = New String("l"c, 100) & "\" & New String("m"c, 100)
        WriteFile(work & "\src\" & longFolder & "\c.txt", "charlie")
        ' Encryption is switched on and the password set before the run; without a password
        ' StartBackup refuses to start.
        engine.DatabaseConfiguration.Encrypt = 1
        engine.DatabaseSystem.SetPassword(SecurePassword("geheim"))
        Backup(engine)
        Dim folder As String = work & "\backup\" & engine.DatabaseSystem.GetLatestBackup().vDate.ToString("dd-MM-yyyy HH-mm-ss")
        Assert.True(File.Exists(folder & "\src\a.txt.enc"))
        ' The second version reuses the encrypted a.txt of the first.
        WriteFile(work & "\src\sub\b.txt", "bravo two")
        Backup(engine)
        Dim version As VersionDetails = engine.DatabaseSystem.GetLatestBackup()

        Dim result As New ResultClass
        ' StartEdit decrypts each stored .enc file in place, sets its type from "6" to "1" and
        ' switches Encrypt off.
        engine.DatabaseSystem.StartEdit(result)
        WaitFor(result)
        Assert.Equal(ResultClass.Status.stopped, result._status)
        Assert.Equal("alpha", File.ReadAllText(folder & "\src\a.txt"))
        Assert.Empty(Directory.GetFiles(work & "\backup", "*.enc", SearchOption.AllDirectories))
        Assert.All(engine.DatabaseSystem.getVersionsByFile("%", "%"), Sub(row) Assert.Equal("1", row.fileType))
        Assert.Equal(0, engine.DatabaseConfiguration.Encrypt)

        ' A restore after the edit reads the now plain files, including the long-path c.txt, from
        ' both version folders.
        Restore(engine, version.vId, "\src\", work & "\restore")
        Assert.Equal("alpha", File.ReadAllText(work & "\restore\a.txt"))
        Assert.Equal("bravo two", File.ReadAllText(work & "\restore\sub\b.txt"))
        Assert.Equal("charlie", File.ReadAllText(work & "\restore\" & longFolder & "\c.txt"))
    End Sub

    <Fact>
    Public Sub EditWithAWrongPasswordLeavesTheBackupEncrypted()
        Dim work As String = Nothing
        Dim engine As BackupEngine = NewEngine(work)
        StoreAs(engine, "enc")
        Backup(engine)

        ' A password other than the one the files were encrypted with.
        engine.DatabaseSystem.SetPassword(SecurePassword("falsch"))
        Dim result As New ResultClass
        engine.DatabaseSystem.StartEdit(result)
        WaitFor(result)
        ' The run ends with errors but changes nothing: both encrypted files, a.txt and sub\b.txt,
        ' stay as .enc with type "6", and Encrypt stays 1.
        Assert.True(result._endswitherrors)
        Assert.Equal(1, engine.DatabaseConfiguration.Encrypt)
        Assert.Equal(2, Directory.GetFiles(work & "\backup", "*.enc", SearchOption.AllDirectories).Length)
        Assert.All(engine.DatabaseSystem.getVersionsByFile("%", "%"), Sub(row) Assert.Equal("6", row.fileType))
    End Sub

    <Fact>
    Public Sub AbortEndsTheRunFailedWithoutVersionFolderOrRow()
        Dim work As String = Nothing
        Dim engine As BackupEngine = NewEngine(work)
        ' 300 files give the run enough to copy that the abort below arrives while it is still
        ' working.
        For i As Integer = 1 To 300
            WriteFile(work & "\src\many\f" & i & ".txt", "file " & i)
        Next

        Dim result As New ResultClass
        engine.DatabaseSystem.StartBackup("Test", "", result, ResumeOnError:=True)
        engine.DatabaseSystem.AbortCreateBackup()
        WaitFor(result)
        Assert.Equal(ResultClass.Status.failed, result._status)
        ' Error code 2 marks an aborted run, unlike code 1 of runs whose medium check fails in
        ' other tests; the abort leaves neither a version folder nor a version row.
        Assert.Equal(2, result._error)
        Assert.Empty(Directory.GetDirectories(work & "\backup"))
        Assert.Equal(0, engine.DatabaseSystem.GetVersionsCount())
    End Sub
End Class
