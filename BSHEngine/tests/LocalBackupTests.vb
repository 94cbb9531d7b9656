Imports System.IO

''' <summary>
''' Backup to and restore from a local folder.
''' </summary>
Public Class LocalBackupTests
    Private Shared Function VersionFolder(work As String, version As VersionDetails) As String
        ' Version folders are named after the version's date as day-month-year
        ' hours-minutes-seconds.
        Return work & "\backup\" & version.vDate.ToString("dd-MM-yyyy HH-mm-ss")
    End Function

    <Fact>
    Public Sub FullThenIncrementalThenDiscardedRun()
        Dim work As String = Nothing
        Dim engine As BackupEngine = NewEngine(work)
        ' The first run on an empty catalogue is the full backup; it writes both files, the
        ' catalogue copy backup.bshdb and the counter "1".
        Assert.Equal(ResultClass.Status.stopped, Backup(engine)._status)
        Dim full As VersionDetails = engine.DatabaseSystem.GetLatestBackup()
        Assert.Equal("alpha", File.ReadAllText(VersionFolder(work, full) & "\src\a.txt"))
        Assert.Equal("bravo", File.ReadAllText(VersionFolder(work, full) & "\src\sub\b.txt"))
        Assert.True(File.Exists(work & "\backup\backup.bshdb"))
        Assert.Equal("1", File.ReadAllText(work & "\backup\backup.bshv"))
        Assert.Equal(full.vId, engine.DatabaseSystem.GetLatestFullBackup().vId)

        ' Only the changed file is stored; the unchanged one is linked.
        File.WriteAllText(work & "\src\a.txt", "alpha 2")
        Assert.Equal(ResultClass.Status.stopped, Backup(engine)._status)
        Dim incremental As VersionDetails = engine.DatabaseSystem.GetLatestBackup()
        ' The new version is not a full one, so the latest full backup stays the first, and its
        ' folder holds a.txt alone.
        Assert.NotEqual(full.vId, incremental.vId)
        Assert.Equal(full.vId, engine.DatabaseSystem.GetLatestFullBackup().vId)
        Assert.Equal({"a.txt"}, Directory.GetFiles(VersionFolder(work, incremental), "*", SearchOption.AllDirectories).Select(AddressOf Path.GetFileName))
        ' Restoring the incremental version takes a.txt from its own folder and b.txt from the
        ' first version's folder.
        Restore(engine, incremental.vId, "\", work & "\restore")
        Assert.Equal("alpha 2", File.ReadAllText(work & "\restore\a.txt"))
        Assert.Equal("bravo", File.ReadAllText(work & "\restore\sub\b.txt"))

        ' Nothing changed: the run is discarded and the latest version takes its date.
        Assert.Equal(ResultClass.Status.stopped, Backup(engine)._status)
        Dim renamed As VersionDetails = engine.DatabaseSystem.GetLatestBackup()
        ' The discarded run leaves the version count at 2: the latest version keeps its ID, gets a
        ' later date and its folder is renamed to match.
        Assert.Equal(incremental.vId, renamed.vId)
        Assert.True(renamed.vDate > incremental.vDate)
        Assert.False(Directory.Exists(VersionFolder(work, incremental)))
        Assert.Equal("alpha 2", File.ReadAllText(VersionFolder(work, renamed) & "\src\a.txt"))
        Assert.Equal(2, engine.DatabaseSystem.GetVersionsCount())
    End Sub

    <Fact>
    Public Sub ConfigurationIsKeptForTheNextEngineOnTheSameCatalogue()
        Dim work As String = Nothing
        Dim engine As BackupEngine = NewEngine(work)
        ' Settings are kept in the catalogue, so a second engine opened on it reads them back.
        engine.DatabaseConfiguration.ExcludeFileTypes = "tmp"
        Backup(engine)

        Dim reopened As New BackupEngine(work & "\catalogue.db")
        Assert.Equal(work & "\backup", reopened.DatabaseConfiguration.BackupFolder)
        Assert.Equal("tmp", reopened.DatabaseConfiguration.ExcludeFileTypes)
        ' OldBackupPrevent mirrors the medium counter: "1" after one run, "2" after the next.
        Assert.Equal("1", reopened.DatabaseConfiguration.OldBackupPrevent)
        File.WriteAllText(work & "\src\new.txt", "new")
        Assert.Equal(ResultClass.Status.stopped, Backup(reopened)._status)
        Assert.Equal("2", reopened.DatabaseConfiguration.OldBackupPrevent)
        ' The second run stores only new.txt, so it is incremental and the latest full backup
        ' stays the first.
        Assert.NotEqual(reopened.DatabaseSystem.GetLatestFullBackup().vId, reopened.DatabaseSystem.GetLatestBackup().vId)
    End Sub

    <Fact>
    Public Sub ZippedAndEncryptedFilesComeBackWithTheirBytesAndDates()
        ' A fixed modification time, checked after the restore.
        Dim modified As New Date(2020, 5, 6, 7, 8, 9)
        For Each mode As String In {"zip", "enc"}
            Dim work As String = Nothing
            Dim engine As BackupEngine = NewEngine(work)
            File.SetLastWriteTime(work & "\src\a.txt", modified)
            ' 100000 equal characters compress well, so the zipped file must come out smaller than
            ' the source.
            WriteFile(work & "\src\big.txt", New String("x"c, 100000))
            StoreAs(engine, mode)
            Assert.Equal(ResultClass.Status.stopped, Backup(engine)._status)
            Dim version As VersionDetails = engine.DatabaseSystem.GetLatestBackup()
            Assert.True(File.Exists(VersionFolder(work, version) & "\src\sub\b.txt." & mode))
            Assert.False(File.Exists(VersionFolder(work, version) & "\src\sub\b.txt"))
            If mode = "zip" Then Assert.True(New FileInfo(VersionFolder(work, version) & "\src\big.txt.zip").Length < 100000)

            Restore(engine, version.vId, "\", work & "\restore")
            Assert.Equal("alpha", File.ReadAllText(work & "\restore\a.txt"))
            Assert.Equal("bravo", File.ReadAllText(work & "\restore\sub\b.txt"))
            ' The restore puts back the source file's last write time.
            Assert.Equal(modified, File.GetLastWriteTime(work & "\restore\a.txt"))
        Next
    End Sub

    <Fact>
    Public Sub CompressionTogetherWithEncryptionStoresEncryptedFiles()
        Dim work As String = Nothing
        Dim engine As BackupEngine = NewEngine(work)
        StoreAs(engine, "zip")
        StoreAs(engine, "enc")
        Backup(engine)
        Dim version As VersionDetails = engine.DatabaseSystem.GetLatestBackup()
        Assert.True(File.Exists(VersionFolder(work, version) & "\src\sub\b.txt.enc"))
        ' With both options on, files are stored as .enc and no .zip file is made anywhere.
        Assert.Empty(Directory.GetFiles(work & "\backup", "*.zip", SearchOption.AllDirectories))
        Restore(engine, version.vId, "\", work & "\restore")
        Assert.Equal("bravo", File.ReadAllText(work & "\restore\sub\b.txt"))
    End Sub

    <Fact>
    Public Sub AZippedFileThatCannotBeWrittenIsListedAsNotRestored()
        Dim work As String = Nothing
        Dim engine As BackupEngine = NewEngine(work)
        StoreAs(engine, "zip")
        Backup(engine)
        ' A folder stands where the restored file would go.
        Directory.CreateDirectory(work & "\restore\sub\b.txt")

        Dim result As New ResultClass
        ' The file that cannot be written goes to the not-copied list, one entry ending in its
        ' source path; the other file is still restored.
        engine.DatabaseSystem.StartRestore(engine.DatabaseSystem.GetLatestBackup().vId, "\", work & "\restore", result, BackupSystem.OverrideAction.override)
        Assert.EndsWith("\src\sub\b.txt", Assert.Single(CloseNotCopiedList()))
        WaitFor(result)
        Assert.Equal("alpha", File.ReadAllText(work & "\restore\a.txt"))
    End Sub

    <Fact>
    Public Sub EncryptionWithoutPasswordIsRefused()
        Dim engine As BackupEngine = NewEngine()
        engine.DatabaseConfiguration.Encrypt = 1
        ' The check comes before the run starts: StartBackup throws a plain Exception at once,
        ' with the message that a password must be given for encryption.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() engine.DatabaseSystem.StartBackup("", "", New ResultClass, ResumeOnError:=True))
        Assert.Equal("Passwort für Verschlüsselung muss angegeben werden.", ex.Message)
    End Sub

    <Fact>
    Public Sub SingleFileRestoreToTheSourceKeepsOrOverwritesAnExistingFile()
        Dim work As String = Nothing
        Dim engine As BackupEngine = NewEngine(work)
        Backup(engine)
        Dim version As String = engine.DatabaseSystem.GetLatestBackup().vId
        File.WriteAllText(work & "\src\sub\b.txt", "changed")

        ' An empty target restores to the source itself: dontcopy keeps the changed file, override
        ' writes "bravo" back. With a target, only the file comes back, under its folder relative
        ' to src.
        Restore(engine, version, "\src\sub\b.txt", "", BackupSystem.OverrideAction.dontcopy)
        Assert.Equal("changed", File.ReadAllText(work & "\src\sub\b.txt"))
        Restore(engine, version, "\src\sub\b.txt", "", BackupSystem.OverrideAction.override)
        Assert.Equal("bravo", File.ReadAllText(work & "\src\sub\b.txt"))
        Restore(engine, version, "\src\sub\b.txt", work & "\other")
        Assert.Equal("bravo", File.ReadAllText(work & "\other\sub\b.txt"))
        Assert.Single(Directory.GetFiles(work & "\other", "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub CheckMediumAndFailedRuns()
        Dim work As String = Nothing
        Dim engine As BackupEngine = NewEngine(work)
        Directory.CreateDirectory(work & "\backup")
        ' An existing local backup folder passes the check.
        Assert.True(engine.DatabaseSystem.CheckMedium())

        ' A folder below a file can neither exist nor be created.
        Dim missing As BackupEngine = NewEngine(work)
        ' A folder below a file can neither exist nor be made, so the check fails and a run fails
        ' with code 1.
        missing.DatabaseConfiguration.BackupFolder = work & "\src\a.txt\backup"
        Assert.False(missing.DatabaseSystem.CheckMedium())
        Dim result As ResultClass = Backup(missing)
        Assert.Equal(ResultClass.Status.failed, result._status)
        Assert.Equal(1, result._error)

        Dim noSource As BackupEngine = NewEngine()
        ' An empty source folder makes the run fail without a version.
        noSource.DatabaseConfiguration.SourceFolder = ""
        Assert.Equal(ResultClass.Status.failed, Backup(noSource)._status)
        Assert.Equal(0, noSource.DatabaseSystem.GetVersionsCount())
    End Sub

    <Fact>
    Public Sub EachFilterKeepsItsFileOut()
        Dim work As String = Nothing
        Dim engine As BackupEngine = NewEngine(work)
        WriteFile(work & "\src\skipfolder\c.txt", "folder")
        WriteFile(work & "\src\d.tmp", "type")
        ' A VB array bound is the upper index, so this file holds 2 * 1024 * 1024 + 1 bytes.
        File.WriteAllBytes(work & "\src\big.bin", New Byte(2 * 1024 * 1024) {})
        WriteFile(work & "\src\mask-e.txt", "mask")
        WriteFile(work & "\src\secret.txt", "file")
        With engine.DatabaseConfiguration
            ' One file per filter: the folder path, the extension without its dot, the size, the
            ' regular expression (". " matches the "e" in mask-e.txt and "\." the literal dot),
            ' and the name part "secret"; only a.txt and b.txt get through.
            .ExcludeFolder = "\src\skipfolder"
            .ExcludeFileTypes = "tmp"
            .ExcludeFileBigger = "1"
            .ExcludeMask = "mask-.\.txt$"
            .ExcludeFile = "secret"
        End With
        Backup(engine)

        Restore(engine, engine.DatabaseSystem.GetLatestBackup().vId, "\", work & "\restore")
        Dim restored = Directory.GetFiles(work & "\restore", "*", SearchOption.AllDirectories).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name)
        Assert.Equal({"a.txt", "b.txt"}, restored)
    End Sub

    ''' <summary>
    ''' The example program, run as the user nobody (root reads any folder), backs up a source
    ''' holding a folder that nobody may not read.
    ''' </summary>
    <Fact>
    Public Sub AFolderTheUserCannotReadIsLeftOut()
        ' Forward slashes, because these paths go to chmod and setpriv.
        Dim work As String = NewFolder().Replace("\", "/")
        Directory.CreateDirectory(work & "/program")
        ' Every file next to the test assembly is copied, so Example.exe runs with its libraries
        ' from a folder the user can read.
        For Each programFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(programFile, work & "/program/" & Path.GetFileName(programFile))
        Next
        WriteFile(work & "/src/ok/a.txt", "alpha")
        WriteFile(work & "/src/locked/b.txt", "bravo")
        ' 777 on the work folder lets user 65534 create the catalogue, backup and restore there;
        ' 000 on locked bars it from that folder.
        Process.Start("chmod", "777 " & work).WaitForExit()
        Process.Start("chmod", "000 " & work & "/src/locked").WaitForExit()

        ' setpriv sets the real and effective user and group IDs to 65534 and clears extra groups
        ' before mono starts the example with catalogue, source, backup and restore paths; HOME
        ' points at the work folder, where that user may write.
        Dim start As New ProcessStartInfo("setpriv", "--reuid=65534 --regid=65534 --clear-groups mono " & work & "/program/Example.exe " & work & "/catalogue.db " & work & "/src " & work & "/backup " & work & "/restore") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("HOME") = work
        Using example As Process = Process.Start(start)
            ' The output is read to its end before WaitForExit, so the child never stalls on a
            ' full pipe; it serves as the message if the exit code check fails.
            Dim output As String = example.StandardOutput.ReadToEnd()
            example.WaitForExit()
            Assert.True(example.ExitCode = 0, output)
            Assert.Contains("Backup: stopped", output)
        End Using
        Assert.Equal("alpha", File.ReadAllText(work & "/restore/ok/a.txt"))
        ' The run still ends stopped, and nothing from the unreadable folder reaches the medium.
        Assert.DoesNotContain(Directory.GetFileSystemEntries(work & "/backup", "*", SearchOption.AllDirectories), Function(entry) entry.Contains("locked"))
    End Sub
End Class
