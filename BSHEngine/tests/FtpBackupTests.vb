Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Debian's pyftpdlib on a free loopback port, serving a new folder (Root), for the tests of one class.
''' </summary>
Public Class FtpServer
    Implements IDisposable

    ''' <summary>
    ''' Kept with forward slashes because it is passed to the server's command line and joined with
    ''' "/" paths on disk.
    ''' </summary>
    Public ReadOnly Root As String
    Public ReadOnly Port As Integer
    Private ReadOnly server As Process

    Public Sub New()
        Root = NewFolder().Replace("\", "/")
        ' Binding to port 0 lets the system choose a free port; the listener is stopped at once so
        ' the server can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' pyftpdlib options: -i the bind address, -p the port, -w write permission, -u and -P the
        ' login, -d the served folder.
        Dim start As New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & Port & " -w -u bsh -P secret -d " & Root)
        start.UseShellExecute = False
        ' Both outputs are redirected and read asynchronously, so the server never blocks on a
        ' full pipe.
        start.RedirectStandardError = True
        start.RedirectStandardOutput = True
        server = Process.Start(start)
        server.BeginErrorReadLine()
        server.BeginOutputReadLine()
        ' Connect attempts repeat every 100 ms until the server accepts; after 10 seconds the When
        ' filter is false, the SocketException escapes and the fixture fails.
        Dim limit As Date = Now.AddSeconds(10)
        Do
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException When Now < limit
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill then WaitForExit, so the server process has ended before the fixture is released.
        server.Kill()
        server.WaitForExit()
    End Sub
End Class

''' <summary>
''' Backups on an FTP server (MediumType 3). Each engine backs up into its own folder on the server.
''' </summary>
Public Class FtpBackupTests
    Implements IClassFixture(Of FtpServer)

    Private ReadOnly server As FtpServer

    ''' <summary>
    ''' xUnit passes the same server to every test of the class; each test keeps apart by using its
    ''' own folder under Root.
    ''' </summary>
    Public Sub New(server As FtpServer)
        Me.server = server
    End Sub

    ''' <summary>An engine whose medium is a new folder on the server; remote is that folder on disk.</summary>
    Private Function FtpEngine(ByRef work As String, ByRef remote As String) As BackupEngine
        Dim engine As BackupEngine = NewEngine(work)
        ' A GUID in "N" format (32 hex digits, no dashes) gives each engine a folder name no other
        ' test uses.
        Dim folder As String = "/" & Guid.NewGuid().ToString("N")
        remote = server.Root & folder
        ' The folder is created on disk first, since CheckMedium reports a folder that does not
        ' exist on the server as unavailable.
        Directory.CreateDirectory(remote)
        With engine.DatabaseConfiguration
            .MediumType = 3
            .ftpHost = "127.0.0.1"
            .ftpPort = server.Port
            .ftpUser = "bsh"
            .ftpPass = "secret"
            .ftpFolder = folder
        End With
        Return engine
    End Function

    Private Shared Function VersionFolder(remote As String, version As VersionDetails) As String
        ' Same name format as on a local medium, but joined with "/" because remote is a path on
        ' disk under Root.
        Return remote & "/" & version.vDate.ToString("dd-MM-yyyy HH-mm-ss")
    End Function

    Private Shared Function FileType(engine As BackupEngine, name As String, path As String) As String
        ' Single() throws unless the file has exactly one stored row, so this helper suits only
        ' files stored once.
        Return engine.DatabaseSystem.getVersionsByFile(name, path).Single().fileType
    End Function

    Private Shared Sub AssertRestores(engine As BackupEngine, version As VersionDetails, work As String)
        ' The version ID is appended so several restores in one test each get their own folder.
        Dim target As String = work & "\restore" & version.vId
        ' "\" restores the whole tree of the version.
        Assert.Equal(ResultClass.Status.stopped, Restore(engine, version.vId, "\", target)._status)
        Assert.Equal("alpha", File.ReadAllText(target & "\a.txt"))
        Assert.Equal("bravo", File.ReadAllText(target & "\sub\b.txt"))
    End Sub

    <Fact>
    Public Sub CheckMediumOnFtp()
        Dim work As String = Nothing, remote As String = Nothing
        Dim engine As BackupEngine = FtpEngine(work, remote)
        Assert.True(engine.DatabaseSystem.CheckMedium())

        engine.DatabaseConfiguration.ftpFolder = "/missing"
        Assert.False(engine.DatabaseSystem.CheckMedium())
        ' Stripping Root gives back the folder's path as the server sees it.
        engine.DatabaseConfiguration.ftpFolder = remote.Substring(server.Root.Length)
        engine.DatabaseConfiguration.ftpPass = "wrong"
        Assert.False(engine.DatabaseSystem.CheckMedium())
        engine.DatabaseConfiguration.ftpPass = "secret"

        ' The server holds a newer backup than the catalogue knows.
        File.WriteAllText(remote & "/backup.bshv", "7")
        ' The "7" on the server is above the catalogue's counter, so CheckMedium throws; a backup
        ' then fails with code 1 and adds no version, and StartEdit fails too.
        Assert.Throws(Of PreventOldBackupException)(Function() engine.DatabaseSystem.CheckMedium())
        Dim result As ResultClass = Backup(engine)
        Assert.Equal(ResultClass.Status.failed, result._status)
        Assert.Equal(1, result._error)
        Assert.Equal(0, engine.DatabaseSystem.GetVersionsCount())
        Dim edit As New ResultClass
        engine.DatabaseSystem.StartEdit(edit)
        WaitFor(edit)
        Assert.Equal(ResultClass.Status.failed, edit._status)
    End Sub

    <Fact>
    Public Sub PlainBackupRenameRestoreAndTempCopy()
        Dim work As String = Nothing, remote As String = Nothing
        Dim engine As BackupEngine = FtpEngine(work, remote)
        Assert.Equal(ResultClass.Status.stopped, Backup(engine)._status)
        Dim version As VersionDetails = engine.DatabaseSystem.GetLatestBackup()
        Assert.Equal("alpha", File.ReadAllText(VersionFolder(remote, version) & "/src/a.txt"))
        Assert.Equal("bravo", File.ReadAllText(VersionFolder(remote, version) & "/src/sub/b.txt"))
        ' On FTP a plain stored file has type "3", where a local one has "1".
        Assert.Equal("3", FileType(engine, "b.txt", "\src\sub\"))
        Assert.Equal("1", File.ReadAllText(remote & "/backup.bshv"))
        Assert.True(File.Exists(remote & "/backup.bshdb"))

        ' Nothing changed: the latest version folder on the server takes the new date.
        Assert.Equal(ResultClass.Status.stopped, Backup(engine)._status)
        Dim renamed As VersionDetails = engine.DatabaseSystem.GetLatestBackup()
        ' Same ID with a later date, and the old folder name is gone, so the version folder was
        ' renamed; the medium counter still rises to "2".
        Assert.Equal(version.vId, renamed.vId)
        Assert.True(renamed.vDate > version.vDate)
        Assert.False(Directory.Exists(VersionFolder(remote, version)))
        Assert.Equal("alpha", File.ReadAllText(VersionFolder(remote, renamed) & "/src/a.txt"))
        Assert.Equal("2", File.ReadAllText(remote & "/backup.bshv"))
        AssertRestores(engine, renamed, work)

        Dim isTemp As Boolean
        ' On FTP even a plain file comes back as a downloaded temporary copy, so isTemp is True
        ' and the caller deletes it.
        Dim copy As String = engine.DatabaseSystem.getFileNameFromDrive(CInt(renamed.vId), "b.txt", "\src\sub\", isTemp)
        Assert.True(isTemp)
        Assert.Equal("bravo", File.ReadAllText(copy))
        File.Delete(copy)
    End Sub

    <Fact>
    Public Sub ZippedAndEncryptedBackupsRestoreAndEditDecrypts()
        ' Each mode runs with its own engine and server folder.
        For Each mode As String In {"zip", "enc"}
            Dim work As String = Nothing, remote As String = Nothing
            Dim engine As BackupEngine = FtpEngine(work, remote)
            StoreAs(engine, mode)
            Assert.Equal(ResultClass.Status.stopped, Backup(engine)._status)
            Dim version As VersionDetails = engine.DatabaseSystem.GetLatestBackup()
            Dim stored As String = VersionFolder(remote, version) & "/src/sub/b.txt"
            ' The stored name carries the mode as extension, with no plain copy beside it; the
            ' type is "4" for zip and "5" for enc.
            Assert.True(File.Exists(stored & "." & mode))
            Assert.False(File.Exists(stored))
            Assert.Equal(If(mode = "zip", "4", "5"), FileType(engine, "b.txt", "\src\sub\"))
            Assert.True(File.Exists(remote & "/backup.bshdb"))
            AssertRestores(engine, version, work)

            If mode = "enc" Then
                ' Decrypted by a new engine, as after a restart of the program.
                Dim reopened As New BackupEngine(work & "\catalogue.db")
                reopened.DatabaseSystem.SetPassword(SecurePassword("geheim"))
                Dim edit As New ResultClass
                reopened.DatabaseSystem.StartEdit(edit)
                WaitFor(edit)
                ' The decrypted b.txt replaces the .enc file on the server, its type drops to "3"
                ' and Encrypt goes off.
                Assert.Equal("bravo", File.ReadAllText(stored))
                Assert.False(File.Exists(stored & ".enc"))
                Assert.Equal("3", FileType(reopened, "b.txt", "\src\sub\"))
                Assert.Equal(0, reopened.DatabaseConfiguration.Encrypt)
            End If
        Next
    End Sub

    <Fact>
    Public Sub CompressedAndEncryptedFilesStayEncryptedWhenTheirDecryptedUploadFails()
        Dim work As String = Nothing, remote As String = Nothing
        Dim engine As BackupEngine = FtpEngine(work, remote)
        StoreAs(engine, "zip")
        ' With both compression and encryption on, files are stored only as .enc.
        StoreAs(engine, "enc")
        Backup(engine)
        Dim folder As String = VersionFolder(remote, engine.DatabaseSystem.GetLatestBackup()) & "/src"
        Assert.True(File.Exists(folder & "/a.txt.enc"))
        Assert.True(File.Exists(folder & "/sub/b.txt.enc"))
        ' A folder stands where the decrypted a.txt would be uploaded.
        Directory.CreateDirectory(folder & "/a.txt")

        Dim edit As New ResultClass
        engine.DatabaseSystem.StartEdit(edit)
        WaitFor(edit)
        ' The failed upload leaves a.txt encrypted with type "5", while b.txt is still decrypted;
        ' with one file still encrypted, Encrypt stays 1.
        Assert.True(edit._endswitherrors)
        Assert.True(File.Exists(folder & "/a.txt.enc"))
        Assert.Equal("5", FileType(engine, "a.txt", "\src\"))
        Assert.Equal("bravo", File.ReadAllText(folder & "/sub/b.txt"))
        Assert.Equal(1, engine.DatabaseConfiguration.Encrypt)
    End Sub

    <Fact>
    Public Sub DeleteVersionAndSingleFileRemoveOnlyTheirFiles()
        Dim work As String = Nothing, remote As String = Nothing
        Dim engine As BackupEngine = FtpEngine(work, remote)
        Backup(engine)
        Dim first As VersionDetails = engine.DatabaseSystem.GetLatestBackup()
        File.WriteAllText(work & "\src\a.txt", "alpha 2")
        Backup(engine)
        Dim second As VersionDetails = engine.DatabaseSystem.GetLatestBackup()

        ' b.txt of the first version is still linked to the second, so it and its folder stay.
        Dim result As New ResultClass
        engine.DatabaseSystem.StartDelete(first.vId, result)
        WaitFor(result)
        Assert.Equal(ResultClass.Status.stopped, result._status)
        ' a.txt of the first version has no other user and goes, while the second version's own
        ' a.txt stays.
        Assert.False(File.Exists(VersionFolder(remote, first) & "/src/a.txt"))
        Assert.True(File.Exists(VersionFolder(remote, first) & "/src/sub/b.txt"))
        Assert.True(File.Exists(VersionFolder(remote, second) & "/src/a.txt"))

        ' The folder emptied by the single delete goes with the file.
        result = New ResultClass
        engine.DatabaseSystem.StartDeleteSingle("b.txt", "\src\sub\", result)
        WaitFor(result)
        Assert.Equal(ResultClass.Status.stopped, result._status)
        ' With b.txt gone, \src\sub of the first version is empty and is removed with it.
        Assert.False(Directory.Exists(VersionFolder(remote, first) & "/src/sub"))
        Assert.True(File.Exists(VersionFolder(remote, second) & "/src/a.txt"))
        Assert.Empty(engine.DatabaseSystem.getVersionsByFile("b.txt", "\src\sub\"))
    End Sub

    <Fact>
    Public Sub FtpLoggingWritesTheSessionOfARun()
        ' The FTP.log file in the roaming application data folder; it is deleted first, so what it
        ' holds comes from this run alone.
        Dim log As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welnomex\Backup Service Home 3\FTP.log"
        If File.Exists(log) Then File.Delete(log)
        Dim work As String = Nothing, remote As String = Nothing
        Dim engine As BackupEngine = FtpEngine(work, remote)
        engine.FTPLogging = True
        Backup(engine)
        ' STOR is the FTP upload command; it shows the catalogue copy being uploaded in the logged
        ' session.
        Assert.Contains("STOR backup.bshdb", File.ReadAllText(log))
    End Sub
End Class
