Imports System.IO

''' <summary>
''' Two versions made once for the query tests: the first (full) holds a.txt, sub\b.txt and the
''' empty folder "empty"; the second stores a changed a.txt and a new new\c.txt and reuses b.txt.
''' </summary>
Public Class TwoVersionsFixture
    ''' <summary>
    ''' Root folder of the fixture's run; the tests build their expected paths from it, such as
    ''' f.Work &amp; "\src" as the recorded source and f.Work &amp; "\backup" as the medium.
    ''' </summary>
    Public Work As String
    Public Engine As BackupEngine
    ''' <summary>
    ''' Version IDs read as text right after each run; MAX(versionID) picks the run just made, and
    ''' GetLatestBackup later confirms that the second run got the higher ID.
    ''' </summary>
    Public V1 As String
    Public V2 As String

    Public Sub New()
        Engine = NewEngine(Work)
        ' Made before the first run, so the folder exists in the source for both versions even
        ' though it holds no file.
        Directory.CreateDirectory((Work & "\src\empty").Replace("\", "/"))
        Backup(Engine)
        ' ExecuteScalar returns an Object; ToString gives the ID in the string form that vId and
        ' the version queries use.
        V1 = Engine.ExecuteScalar("SELECT MAX(versionID) FROM versiontable").ToString
        WriteFile(Work & "\src\a.txt", "alpha two")
        WriteFile(Work & "\src\new\c.txt", "charlie")
        Backup(Engine)
        V2 = Engine.ExecuteScalar("SELECT MAX(versionID) FROM versiontable").ToString
    End Sub
End Class

''' <summary>
''' The catalogue queries a version browser uses. GetFileList pumps WinForms messages, so these
''' tests need a display (xvfb-run -a); without one it returns an empty list.
''' </summary>
Public Class CatalogueQueryTests
    Implements IClassFixture(Of TwoVersionsFixture)

    Private ReadOnly f As TwoVersionsFixture
    Private ReadOnly backups As BackupSystem

    ''' <summary>
    ''' xUnit builds the fixture once and hands the same instance to every test of this class, so
    ''' all tests read the same two versions and must leave them as they found them, as the reset of
    ''' the stable flag at the end of the first test does.
    ''' </summary>
    Public Sub New(fixture As TwoVersionsFixture)
        f = fixture
        backups = fixture.Engine.DatabaseSystem
    End Sub

    <Fact>
    Public Sub VersionQueriesReportTheVersionsWithTheirSizes()
        Assert.Equal(f.V2, backups.GetLatestBackup().vId)
        Assert.Equal(f.V1, backups.GetLatestFullBackup().vId)
        Assert.Equal(f.V1, backups.GetOldestBackup().vId)
        Assert.Equal(2, backups.GetVersionsCount())
        Dim versions As List(Of VersionDetails) = backups.GetVersions()
        ' GetVersions lists the newest version first; GetVersions(False) below lists the oldest
        ' first.
        Assert.Equal({f.V2, f.V1}, versions.Select(Function(v) v.vId))
        ' vSize counts the bytes a version stores itself: V2 stores "alpha two" (9) and "charlie"
        ' (7), giving 16, and V1 stores "alpha" (5) and "bravo" (5), giving 10.
        Assert.Equal({16L, 10L}, versions.Select(Function(v) v.vSize))
        Assert.Equal({f.V1, f.V2}, backups.GetVersions(False).Select(Function(v) v.vId))
        Dim v1 As VersionDetails = backups.GetVersionByID(f.V1)
        Assert.Equal(versions(1).vDate, v1.vDate)
        Assert.Equal(f.Work & "\src", v1.vSources)
        ' a.txt is stored by both versions, so two rows come back; they are sorted because the
        ' query's order is not checked. With "%" as the path, b.txt matches in any folder and has
        ' one stored copy, in V1.
        Assert.Equal({f.V1, f.V2}, backups.getVersionsByFile("a.txt", "\src\").Select(Function(r) r.filePackage).OrderBy(Function(p) p))
        Assert.Equal(f.V1, Assert.Single(backups.getVersionsByFile("b.txt", "%")).filePackage)

        ' Without a second argument SetStable marks the version stable; GetVersions(False)(0) is
        ' V1, the oldest, so its row shows the flag.
        backups.SetStable(f.V1)
        Assert.True(backups.GetStable(f.V1))
        Assert.False(backups.GetStable(f.V2))
        Assert.True(backups.GetVersions(False)(0).vStable)
        backups.SetStable(f.V1, False)
        Assert.False(backups.GetStable(f.V1))
    End Sub

    <Fact>
    Public Sub BrowsingAVersionListsItsFoldersAndFiles()
        ' Folder names come back without a leading backslash and in no fixed order, hence the
        ' sorting before comparing.
        Assert.Equal({"src", "src\sub"}, backups.GetFolderList(f.V1).OrderBy(Function(s) s))
        Assert.Equal({"src", "src\empty", "src\new", "src\sub"}, backups.GetFolderList(f.V2, "\src\%").OrderBy(Function(s) s))

        ' In V2, b.txt was only linked, so its row names V1 as the package holding the bytes; size
        ' 5 is the length of "bravo".
        Dim b As FileTableRow = Assert.Single(backups.GetFileList(f.V2, "src\sub"))
        Assert.Equal("b.txt", b.fileName)
        Assert.Equal(f.V1, b.filePackage)
        Assert.Equal(5L, b.fileSize)
        ' Only a.txt lies directly in \src\, and its row points to V2, which stores the changed
        ' copy; the folder is given as "\src\" here and as "src\sub" above.
        Assert.Equal(f.V2, Assert.Single(backups.GetFileList(f.V2, "\src\")).filePackage)

        ' True for \src\new\ because V2 stores c.txt there; false for \src\sub\ because V2 only
        ' links b.txt from V1.
        Assert.True(backups.HasChangesOrNew("\src\new\", f.V2))
        Assert.False(backups.HasChangesOrNew("\src\sub\", f.V2))
        ' The restore folder is the recorded source root joined with the relative folder, without
        ' the trailing backslash.
        Assert.Equal(f.Work & "\src\sub", backups.getFullRestoreFolder("\src\sub\", f.V1))
    End Sub

    <Fact>
    Public Sub NavigationFindsTheNearestVersionWithTheFileOrFolder()
        ' Searching back from V2 finds V1 for b.txt; c.txt exists in no older version, so the
        ' query returns the text "-1".
        Assert.Equal(f.V1, backups.getBackVersionWhereFile(f.V2, "b.txt"))
        Assert.Equal("-1", backups.getBackVersionWhereFile(f.V2, "c.txt"))
        Assert.Equal(f.V2, backups.getNextVersionWhereFile(f.V1, "c.txt"))
        Assert.Equal("-1", backups.getNextVersionWhereFile(f.V2, "a.txt"))
        ' The folder variants follow the same rule, and they accept the folder with or without its
        ' outer backslashes.
        Assert.Equal(f.V1, backups.getBackVersionWhereFilesInFolder(f.V2, "src\sub"))
        Assert.Equal("-1", backups.getBackVersionWhereFilesInFolder(f.V2, "\src\new\"))
        Assert.Equal(f.V2, backups.getNextVersionWhereFilesInFolder(f.V1, "src\new"))
        Assert.Equal("-1", backups.getNextVersionWhereFilesInFolder(f.V2, "src\sub"))
    End Sub

    <Fact>
    Public Sub FileNameFromDriveIsThePathOnTheMediumForAPlainFile()
        Dim isTemp As Boolean = False
        Dim b As FileTableRow = Assert.Single(backups.GetFileList(f.V2, "\src\sub\"))
        ' For a plain file on a local medium the returned path lies inside the backup folder
        ' itself, so the file is read where it is stored.
        Dim fileName As String = backups.getFileNameFromDrive(b, isTemp)
        Assert.StartsWith(f.Work & "\backup", fileName)
        Assert.Equal("bravo", File.ReadAllText(fileName))

        ' This overload takes the version as an Integer and the file by name and folder instead of
        ' a row; isTemp stays False because no temporary copy is made.
        fileName = backups.getFileNameFromDrive(CInt(f.V2), "a.txt", "\src\", isTemp)
        Assert.StartsWith(f.Work & "\backup", fileName)
        Assert.Equal("alpha two", File.ReadAllText(fileName))
        Assert.False(isTemp)
    End Sub
End Class

''' <summary>
''' Catalogue rows and lookups that need a backup of their own.
''' </summary>
Public Class CatalogueOwnBackupTests
    <Theory>
    <InlineData(1, 0)>
    <InlineData(0, 1)>
    Public Sub FileNameFromDriveRestoresAZippedOrEncryptedFileIntoTemp(compression As Integer, encrypt As Integer)
        Dim engine As BackupEngine = NewEngine()
        engine.DatabaseConfiguration.Compression = compression
        engine.DatabaseConfiguration.Encrypt = encrypt
        engine.DatabaseSystem.SetPassword(SecurePassword("geheim"))
        Backup(engine)

        Dim isTemp As Boolean = False
        Dim fileName As String = engine.DatabaseSystem.getFileNameFromDrive(CInt(engine.DatabaseSystem.GetLatestBackup().vId), "b.txt", "\src\sub\", isTemp)
        Assert.True(isTemp)
        Assert.StartsWith(Path.GetTempPath(), fileName)
        Assert.Equal("bravo", File.ReadAllText(fileName))
        File.Delete(fileName)
    End Sub

    <Fact>
    Public Sub BackupRecordsTheLocalizedNameOfASourceFolder()
        Dim work As String = Nothing
        Dim engine As BackupEngine = NewEngine(work)
        WriteFile(work & "\src\sub\desktop.ini", "[.ShellClassInfo]" & vbCrLf & "LocalizedResourceName=Unterordner" & vbCrLf)
        Backup(engine)
        Assert.Equal("src\sub|src\Unterordner", engine.ExecuteScalar("SELECT junction || '|' || folder FROM folderjunctiontable"))
    End Sub
End Class
