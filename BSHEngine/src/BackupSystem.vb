Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SQLite
Imports EnterpriseDT.Net.Ftp
Imports Welnomex.BackupService.Controls
Imports Ionic.Zip
Imports Ionic.Zlib
Imports System.Security
Imports System.Security.Cryptography

Public Class BackupSystem

    ''' <summary>
    ''' Set once by the constructor and never replaced; every method reads configuration, opens
    ''' database connections and runs ExecuteScalar/ExecuteNonQuery through it, so each method needs
    ''' it to be non-Nothing.
    ''' </summary>
    Private Super As BackupEngine
    ''' <summary>
    ''' Key for clsCryptography Encode and Decode of types 5 and 6. StartBackup and StartRestore
    ''' refuse to start when Encrypt is 1 and this has no characters.
    ''' </summary>
    Private Password As SecureString

    ''' <summary>
    ''' When True, per-file skip messages from Filter and folder exclusion and per-file success
    ''' messages from CopyFileToDevice are written to the protocol; errors are logged either way.
    ''' </summary>
    Public Debug As Boolean = False
    ''' <summary>
    ''' Cache for CheckMedium: the time of the last check, or of the last reuse of a cached success,
    ''' and that check's outcome. Paths that return PreventOldBackup() do not update either field.
    ''' </summary>
    Private LastMediaCheck As Date
    Private LastMediaCheckResult As Boolean

    ''' <summary>
    ''' Keeps a reference to the caller's SecureString object, so disposing or clearing it in the
    ''' caller also affects later encryption and decryption here.
    ''' </summary>
    Public Sub SetPassword(txt As SecureString)
        Password = txt
    End Sub
    ''' <summary>
    ''' True only for a non-Nothing password holding at least one character.
    ''' </summary>
    Public Function hasPassword() As Boolean
        If Password IsNot Nothing AndAlso Password.Length > 0 Then Return True Else Return False
    End Function
    ''' <summary>
    ''' May return Nothing before SetPassword has been called; the password checks in StartBackup
    ''' and StartRestore turn the resulting NullReferenceException into their "password required"
    ''' exception.
    ''' </summary>
    Public Function GetPassword() As SecureString
        Return Password
    End Function

    ''' <summary>
    ''' Connection shared by backup, restore and delete; ConnectToFTP creates or reuses it,
    ''' CheckMedium(False) borrows it, and each worker disposes it when it finishes.
    ''' </summary>
    Public WithEvents globalFTP As FTPConnection

    ''' <summary>
    ''' Only stores the engine; no connection, medium check or database access happens at
    ''' construction.
    ''' </summary>
    Public Sub New(SuperClass As BackupEngine)
        Try
            Super = SuperClass
        Catch ex As Exception
        End Try
    End Sub

#Region "Sicherungsmedium Prüfen"
    ''' <summary>
    ''' Returns whether the configured medium can be used and throws PreventOldBackupException when
    ''' the medium's backup.bshv counter differs from OldBackupPrevent. With OwnConnection True the
    ''' FTP check uses a private connection that is closed afterwards; with False it goes through
    ''' ConnectToFTP and globalFTP, so the same connection stays available to the caller's uploads.
    ''' </summary>
    Public Function CheckMedium(Optional OwnConnection As Boolean = True) As Boolean

        'Anti Kurzzeitdoppelpruefung
        If LastMediaCheckResult = True And Not Super.DatabaseConfiguration.MediumType = 3 Then
            ' A success younger than 30 seconds is reused without touching the medium, except for
            ' FTP (MediumType 3), which is checked every time. Example: success cached at t = 0 s,
            ' call at t = 20 s gives ts = 20 < 30 and returns True at once; the timestamp is then
            ' set to 20 s, so a call at 45 s is still inside the window.
            Dim ts As TimeSpan = Now.Subtract(LastMediaCheck)
            If ts.TotalSeconds < 30 Then
                ' Renewing the timestamp on a hit slides the window forward, so calls less than 30
                ' seconds apart keep reusing the same result.
                LastMediaCheck = Now
                Return True
            End If
        End If

        Try
            ' Share credentials are used only when both the user name and the stored password are
            ' non-empty. The password is decrypted with machine scope, and an empty result is
            ' logged as 51021; any exception here is swallowed, so the reachability test below
            ' still runs without credentials.
            If Not Super.DatabaseConfiguration.UNCUsername = "" And Not Super.DatabaseConfiguration.UNCPassword = "" Then
                Dim SecurePassword As SecureString = Crypto.DecryptString(Super.DatabaseConfiguration.UNCPassword, DataProtectionScope.LocalMachine)
                If SecurePassword.Length > 0 Then
                    Network.EnsureCredentials(Super.DatabaseConfiguration.BackupFolder, Super.DatabaseConfiguration.UNCUsername, SecurePassword)
                Else
                    BackupProtocol.AddLog("Das Kennwort für die Netzwerkfreigabe kann nicht entschlüsselt werden, da der Schlüssel für die Entschlüsselung, der an den Computer gebunden ist, nicht gültig ist.", EventLogEntryType.Error, 51021)
                End If
            End If
        Catch ex As Exception
            'Fehlschlag ist egal
        End Try


        Try
            ' MediumType 3 selects the FTP medium; every other value is treated as a folder path
            ' in BackupFolder.
            If Super.DatabaseConfiguration.MediumType = 3 Then
                Dim sFTP As FTPConnection
                ' The private connection takes host, port, user, password and command encoding
                ' from the configuration and connects at once; a failed Connect throws into the
                ' outer catch and the check returns False.
                If OwnConnection Then
                    sFTP = New FTPConnection
                    sFTP.ServerAddress = Super.DatabaseConfiguration.ftpHost
                    sFTP.ServerPort = Super.DatabaseConfiguration.ftpPort
                    sFTP.UserName = Super.DatabaseConfiguration.ftpUser
                    sFTP.Password = Super.DatabaseConfiguration.ftpPass

                    ' The value "UTF-8" is mapped to a UTF8Encoding without byte-order mark; any
                    ' other value goes to Encoding.GetEncoding, and an unknown name throws into
                    ' the outer catch, which returns False.
                    If Super.DatabaseConfiguration.ftpCoding = "UTF-8" Then
                        sFTP.CommandEncoding = New UTF8Encoding(False)
                    Else
                        sFTP.CommandEncoding = Encoding.GetEncoding(Super.DatabaseConfiguration.ftpCoding)
                    End If

                    sFTP.Connect()
                Else
                    ' ConnectToFTP swallows its own errors, so globalFTP can be disconnected or
                    ' Nothing here; the IsConnected test below then returns False, or its
                    ' exception ends in one of the catches with a False result.
                    ConnectToFTP()
                    sFTP = globalFTP
                End If

                Try
                    If Not sFTP.IsConnected Then
                        LastMediaCheck = Now
                        LastMediaCheckResult = False
                        Return False
                    End If
                    ' The single-argument ConvertSlashesFTP would read globalFTP, so the parser of
                    ' the connection in use is passed explicitly to choose the slash style for
                    ' this server.
                    sFTP.ChangeWorkingDirectory(ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder, sFTP.FileInfoParser.FileParser))
                    ' A medium without backup.bshv is accepted as one that holds no earlier
                    ' backup, and the check succeeds.
                    If sFTP.Exists(ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder & "\backup.bshv", sFTP.FileInfoParser.FileParser)) Then
                        Dim VersionNumber As String
                        ' Any stale temporary copy is deleted first so that the counter read below
                        ' comes from this download; deletion failures are ignored.
                        Try
                            File.Delete(Path.GetTempPath & "\backup.bshv")
                        Catch ex As Exception

                        End Try
                        sFTP.DownloadFile(Path.GetTempPath & "\backup.bshv", ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder & "\backup.bshv", sFTP.FileInfoParser.FileParser))
                        VersionNumber = File.ReadAllText(Path.GetTempPath & "\backup.bshv")
                        Try
                            File.Delete(Path.GetTempPath & "\backup.bshv")
                        Catch ex As Exception

                        End Try
                        ' An empty counter file passes. Otherwise both sides are parsed as
                        ' integers and any difference, higher or lower, throws. Example: medium
                        ' "7" and OldBackupPrevent "7" pass, while medium "8" and configuration
                        ' "7" throw. Non-numeric text makes Integer.Parse throw a FormatException,
                        ' which the generic catch below turns into False.
                        If Not VersionNumber = "" AndAlso Integer.Parse(VersionNumber) <> Integer.Parse(Super.DatabaseConfiguration.OldBackupPrevent) Then
                            'Medium veraltet -> Warnung ausgeben
                            Throw New PreventOldBackupException
                        End If
                    End If

                    LastMediaCheck = Now
                    LastMediaCheckResult = True
                    Return True
                Catch ex1 As PreventOldBackupException
                    Throw ex1
                Catch ex As Exception
                    ' On any other error a borrowed globalFTP is closed and disposed here, so the
                    ' next ConnectToFTP has to build a fresh connection; a private connection is
                    ' handled by the Finally instead.
                    If Not OwnConnection Then
                        sFTP.Close()
                        sFTP.Dispose()
                    End If
                    ' Matched on the exception text, case-sensitive; every other failure caches
                    ' and returns False.
                    If ex.Message.Contains("Unable to determine") Then
                        'Keine Datenmenge vorhanden, d.h. leeres Verzeichnis -> in Ordnung
                        LastMediaCheck = Now
                        LastMediaCheckResult = True
                        Return True
                    Else
                        LastMediaCheck = Now
                        LastMediaCheckResult = False
                        Return False
                    End If
                Finally
                    ' Runs on every exit, including the successful Return and the rethrown
                    ' PreventOldBackupException, so a private connection never outlives this call.
                    If OwnConnection Then
                        sFTP.Close()
                        sFTP.Dispose()
                    End If
                End Try
            Else
                ' Folder medium: the folder must exist and accept a test write; the volume serial
                ' then guards against a different disk that happens to carry the same drive
                ' letter.
                Dim sBackupFolder As String = Super.DatabaseConfiguration.BackupFolder

                ' Prüfung, ob Verzeichnis überhaupt erreichbar ist
                If Directory.Exists(sBackupFolder) Then
                    ' Prüfung erfolgreich, also darauf schreiben
                    If CanWriteToLocalDevice(sBackupFolder) Then
                        ' Zunächst mal Volume Serial holen, falls noch nicht vorhanden
                        If Super.DatabaseConfiguration.MediaVolumeSerial = "" Then
                            ' On the first successful check the serial of the drive named by the
                            ' first character of the path is recorded, e.g. "E:\Backup" queries
                            ' "E:\". A serial of "0" counts as unknown and is stored as empty.
                            Super.DatabaseConfiguration.MediaVolumeSerial = BackupHelpClass.GetVolumeSerial(Left(sBackupFolder, 1) & ":\")
                            If Super.DatabaseConfiguration.MediaVolumeSerial = "0" Then Super.DatabaseConfiguration.MediaVolumeSerial = ""
                        End If

                        ' Danach Serial mit Festplatte abgleichen
                        If Not Super.DatabaseConfiguration.MediaVolumeSerial = "" Then
                            ' Pruefung der Volume Serial aktivieren
                            If Super.DatabaseConfiguration.MediaVolumeSerial = BackupHelpClass.GetVolumeSerial(Left(sBackupFolder, 1) & ":\") Then
                                ' Volume Serial vorhanden und erkannt
                                Return PreventOldBackup()
                            Else
                                ' Volume Serial ist vorhanden, aber falsch. Backup kann so nicht angefangen werden
                                If Super.MediaSerialNumberCheck = False Then Return PreventOldBackup()

                                ' Reached only when the serial differs and
                                ' Super.MediaSerialNumberCheck is True; with that check off, a
                                ' mismatch still goes on to the counter check in PreventOldBackup.
                                LastMediaCheck = Now
                                LastMediaCheckResult = False
                                Return False
                            End If
                        Else
                            ' Kein Volume Serial vorhanden aber schreibbar. Da Volume Serial nicht hundertprozentig sicher ist, ist dieser Fall hier in Ordnung.
                            LastMediaCheck = Now
                            ' With no recorded serial a writable folder is accepted without
                            ' calling PreventOldBackup, so the backup.bshv counter is not compared
                            ' on this path.
                            LastMediaCheckResult = True
                            Return True
                        End If
                    Else
                        ' CanWriteToLocalDevice returned False after an IOException; other
                        ' exceptions from it, such as an access denial, reach the outer catch,
                        ' which also yields False.
                        LastMediaCheck = Now
                        LastMediaCheckResult = False
                        Return False
                    End If
                Else
                    ' Sicherungsmedium in C: nicht vorhanden. Pruefung auf Laufwerke

                    If Not Super.DatabaseConfiguration.MediaVolumeSerial = "" And Not Super.DatabaseConfiguration.BackupFolder.StartsWith("\\") Then
                        ' Volume Serial vorhanden 

                        Dim Drives As DriveInfo() = DriveInfo.GetDrives
                        ' The folder is not reachable: when a serial is recorded and the path is
                        ' not UNC, each drive except those whose root starts with A or B is probed
                        ' for that serial, so a disk that came back under another letter can be
                        ' found again.
                        For Each drive As DriveInfo In Drives
                            If Not Left(drive.RootDirectory.ToString(), 1).Equals("A") And Not Left(drive.RootDirectory.ToString(), 1).Equals("B") Then
                                Dim DriveSerial As String
                                DriveSerial = BackupHelpClass.GetVolumeSerial(Left(drive.RootDirectory.ToString(), 1) & ":\")
                                ' On a match the drive letter of BackupFolder is replaced in the
                                ' stored configuration, e.g. serial found on F: turns "E:\Backup"
                                ' into "F:\Backup"; all later operations use the new path.
                                If Super.DatabaseConfiguration.MediaVolumeSerial = DriveSerial Then
                                    ' Gefundenes Laufwerk mit richtiger Volume Serial
                                    ' Jetzt Inhalt pruefen

                                    Super.DatabaseConfiguration.BackupFolder = Left(drive.RootDirectory.ToString(), 1) & Mid(Super.DatabaseConfiguration.BackupFolder, 2)
                                    sBackupFolder = Super.DatabaseConfiguration.BackupFolder

                                    ' Only the first drive with a matching serial is examined:
                                    ' whatever its outcome, the method returns from inside the
                                    ' loop.
                                    If Directory.Exists(sBackupFolder) And CanWriteToLocalDevice(sBackupFolder) = True Then
                                        ' Laufwerk ist in Ordnung
                                        Return PreventOldBackup()
                                    Else
                                        ' Laufwerk ist nicht in Ordnung, kein Sicherungsmedium
                                        LastMediaCheck = Now
                                        LastMediaCheckResult = False
                                        Return False
                                    End If
                                End If
                            End If
                        Next

                    End If

                    ' Einzige Möglichkeit, dass nun ein Backup kommen kann. Keine Volume Serial vorhanden (Fehlberechnung), Laufwerk nicht gefunden

                    LastMediaCheck = Now
                    ' Reached when no serial is recorded, the path is UNC, or no drive carries the
                    ' recorded serial.
                    LastMediaCheckResult = False
                    Return False
                End If
            End If
        Catch ex As PreventOldBackupException
            Throw ex
        Catch ex As Exception
            ' Problem beim Prüfen
            LastMediaCheck = Now
            LastMediaCheckResult = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the current time into "bsh.writetest" inside the folder and deletes it again. Only
    ''' IOException is caught, logged as 401 and returned as False; other exceptions propagate to
    ''' the caller.
    ''' </summary>
    Private Function CanWriteToLocalDevice(DirectoryPath As String) As Boolean
        Try
            Dim Path As String = DirectoryPath & "\bsh.writetest"
            File.WriteAllText(Path, DateTime.Now.ToString)
            File.Delete(Path)
            Return True
        Catch ioEx As IOException
            BackupProtocol.AddLog("Auf das Sicherungsmedium kann nicht geschrieben werden: " & ioEx.Message, EventLogEntryType.Error, 401)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compares the counter in BackupFolder\backup.bshv with OldBackupPrevent. No file, an empty
    ''' file or content that TryParse rejects gives True; a parsed number different from the
    ''' configuration throws PreventOldBackupException; read errors or a non-numeric
    ''' OldBackupPrevent give False. Example: file "12", configuration "12" gives True; file "13"
    ''' throws. Results from here leave the CheckMedium cache fields untouched.
    ''' </summary>
    Private Function PreventOldBackup() As Boolean
        'Backup veraltet kontrollieren!
        Dim Path As String = Super.DatabaseConfiguration.BackupFolder & "\backup.bshv"
        ' Path is built from BackupFolder as it stands now, which CheckMedium may just have
        ' rewritten to a new drive letter.
        If File.Exists(Path) Then
            Try
                Dim VersionNumber As String = File.ReadAllText(Path)
                If Not String.IsNullOrEmpty(VersionNumber) Then
                    Dim iversionnumber As Integer = 0
                    ' AndAlso keeps Integer.Parse of the configuration from running when the file
                    ' content is not a number.
                    If Integer.TryParse(VersionNumber, iversionnumber) AndAlso iversionnumber <> Integer.Parse(Super.DatabaseConfiguration.OldBackupPrevent) Then
                        'Medium veraltet -> Warnung ausgeben
                        Throw New PreventOldBackupException
                    End If
                End If
            Catch ex1 As PreventOldBackupException
                Throw ex1
            Catch ex As Exception
                Return False
            End Try
        End If
        Return True
    End Function

#End Region


#Region "Sicherung anlegen"
    ''' <summary>
    ''' The _cb_ fields carry the StartBackup arguments and the per-run state to the worker thread,
    ''' because AsyncCreateBackup takes no parameters.
    ''' </summary>
    Private _cb_title As String
    Private _cb_description As String
    Private _cb_fullbackup As Boolean = False
    ''' <summary>
    ''' Set from another thread by AbortCreateBackup; the worker reads it after each file, so an
    ''' abort takes effect only between files.
    ''' </summary>
    Private _cb_abort As Boolean = False
    Private _cb_thread As Thread
    ''' <summary>
    ''' The caller's ResultClass object; the worker writes status, error code, progress counters and
    ''' status texts into it while it runs.
    ''' </summary>
    Private _cb_result As ResultClass
    ''' <summary>
    ''' Guards StartBackup against a second concurrent run; each Exit Sub in AsyncCreateBackup and
    ''' its normal end set it back to False.
    ''' </summary>
    Private _cb_running As Boolean = False
    ''' <summary>
    ''' Files that failed in the current run; each entry also keeps the run's connection,
    ''' transaction and insert command, and the list is shown in frmFileNotCopied unless
    ''' _cb_resumeonerror is set.
    ''' </summary>
    Private _cb_notcopied As List(Of filesnotcopied)
    ''' <summary>
    ''' When True, neither the too-long-path dialog nor the not-copied dialog is shown; too-long FTP
    ''' files are then dropped without a log entry and the run continues.
    ''' </summary>
    Private _cb_resumeonerror As Boolean = False

    ''' <summary>
    ''' "|"-separated list that replaces the configured SourceFolder for one run; empty means the
    ''' configured sources are used.
    ''' </summary>
    Private _cb_sources As String = ""

    ''' <summary>
    ''' Folders already passed through SaveJunction. StartBackup does not clear it, so on a reused
    ''' instance a folder handled in an earlier run is not recorded again.
    ''' </summary>
    Private JunctionList As New List(Of String)

    ''' <summary>
    ''' FTP directories already created or attempted, in server slash style;
    ''' FtpCreateDirectorySubdir checks it before each CreateDirectory, and ConnectToFTP adds the
    ''' base folder. It is not cleared between runs.
    ''' </summary>
    Private createdDirectories As New List(Of String)

    ''' <summary>
    ''' A call while a run is active is ignored without an exception and without touching
    ''' CreateBackupResult. Otherwise the password is checked, the arguments are stored, and
    ''' AsyncCreateBackup starts on a new thread.
    ''' </summary>
    Public Sub StartBackup(ByVal Title As String, ByVal Description As String, ByRef CreateBackupResult As ResultClass, Optional ByVal FullBackup As Boolean = False,
        Optional ByVal ResumeOnError As Boolean = False, Optional Sources As String = "")

        If Not _cb_running Then

            ' Fehlerüprüfung zuerst
            Try
                ' GetPassword returning Nothing makes .Length throw; the catch then raises the
                ' same "password required" exception, so both cases look alike to the caller.
                If Super.DatabaseConfiguration.Encrypt = 1 AndAlso GetPassword.Length = 0 Then
                    Throw New Exception("Passwort für Verschlüsselung muss angegeben werden.")
                End If
            Catch ex As Exception
                Throw New Exception("Passwort für Verschlüsselung muss angegeben werden.")
            End Try

            _cb_title = Title
            _cb_description = Description
            _cb_result = CreateBackupResult
            _cb_fullbackup = FullBackup
            _cb_abort = False
            _cb_resumeonerror = ResumeOnError
            _cb_sources = Sources

            _cb_notcopied = New List(Of filesnotcopied)

            ' The action is set before the thread starts so that a reader of the result sees
            ' dobackup from the start.
            Me._cb_result._action = ResultClass.Action.dobackup
            _cb_thread = New Thread(AddressOf AsyncCreateBackup)
            ' _cb_running is raised before Start, so a second StartBackup made right after this
            ' one is already ignored.
            _cb_running = True
            _cb_thread.Start()
        End If
    End Sub
    ''' <summary>
    ''' Only raises the flag; the worker notices it after finishing the current file and then rolls
    ''' everything back.
    ''' </summary>
    Public Sub AbortCreateBackup()
        _cb_abort = True
    End Sub
    ''' <summary>
    ''' Keeps whole seconds and labels the value as UTC; callers pass ToUniversalTime values.
    ''' Example: 12:30:15.734 becomes 12:30:15. Dropping the fraction lets dbCmdSelectNormal find an
    ''' unchanged file by an exact fileDateModified comparison across runs.
    ''' </summary>
    Public Function Truncate(dateTime As Date) As Date
        Return New Date(dateTime.Year, dateTime.Month, dateTime.Day,
            dateTime.Hour, dateTime.Minute, dateTime.Second, DateTimeKind.Utc)
    End Function
    ''' <summary>
    ''' Worker for one backup run on one connection and one transaction: decide full or incremental,
    ''' check the medium, expand the sources, insert the version row, gather files and empty
    ''' folders, confirm too-long paths, record folders, then copy or link each file. If at least
    ''' one file was copied the transaction is committed; otherwise it is rolled back and the latest
    ''' existing version is renamed to the new date. Finally the counter is raised and the database
    ''' is copied to the medium. KeepSystemAwake is paired with AllowSystemSleep on both abort paths
    ''' and at the end.
    ''' </summary>
    Public Sub AsyncCreateBackup()
        ' Fixes the culture of this thread, so implicit conversions done during the run do not
        ' depend on the machine's regional settings.
        Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("de-DE")

        ' siehe modError.vb
        RemoveHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf errGlobalException
        AddHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf errGlobalException

        Me._cb_result._status = ResultClass.Status.running

        ' zu sichernde Dateien ermitteln
        Me._cb_result._pbMarqee = True
        Me._cb_result._StatusTitle = "Vorbereiten..."
        Me._cb_result._StatusText = "Zu sichernde Dateien werden ermittelt..."

        ' Only whether any version row exists matters: an empty result means this is the first
        ' backup, which is made full.
        Dim LastVersionDate As String = Super.ExecuteScalar("SELECT versionDate FROM versiontable ORDER BY versionID LIMIT 1")
        Dim blnFullBackup As Boolean = False
        If LastVersionDate = "" Then
            blnFullBackup = True
        End If
        ' A full backup copies every file again; an incremental one links files whose size and
        ' modification time match their newest stored version.
        If _cb_fullbackup = True Then
            blnFullBackup = True
        End If


        ' The version key and folder name: two-digit day, month, four-digit year, then hour,
        ' minute and second, all separated by hyphens so the string is valid as a folder name.
        ' ReformatVersionDate parses this exact layout back.
        Dim newVersionDate As String = Now.ToString("dd-MM-yyyy HH-mm-ss")
        ' Set for the duration of the run; each abort path and the normal end reset it to empty.
        Super.DatabaseConfiguration.LastVersionDate = newVersionDate


        ' One connection and one transaction cover the whole run, so a rollback removes the
        ' version row and every catalogue row written for it together; files already written to
        ' the medium are removed separately on abort.
        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
            dbConn.Open()
            ' The protocol entry below is written before the medium check, so even a run that
            ' stops at once is logged as started.
            Using dbtrans As SQLiteTransaction = dbConn.BeginTransaction
                BackupProtocol.AddLog("Sicherung wurde gestartet" & vbCrLf & "Sicherung: " & newVersionDate & vbCrLf & "Sicherungstyp: " & IIf(blnFullBackup, "Vollsicherung", "Inkrementelle Sicherung").ToString & vbCrLf & "Quellverzeichnisse: " & Super.DatabaseConfiguration.SourceFolder, EventLogEntryType.Information, 1)

                ' Pruefen, ob Backup Medium vorhanden
                Try
                    ' Creating the folder first lets an empty target pass the Directory.Exists
                    ' test in CheckMedium; FTP targets are not created here, and failures are left
                    ' for CheckMedium to report.
                    If Not Super.DatabaseConfiguration.MediumType = 3 Then
                        Directory.CreateDirectory(Super.DatabaseConfiguration.BackupFolder)
                    End If
                Catch ex As Exception
                    'Problem beim Erstellen des Backupmedium-Verzeichnis
                End Try

                Try
                    ' False makes CheckMedium use globalFTP, so the connection opened here is the
                    ' one later uploads reuse.
                    If Not CheckMedium(False) Then
                        _cb_result._status = ResultClass.Status.failed
                        _cb_result._error = 1
                        BackupProtocol.AddLog("Sicherung wurde abgebrochen, da Medium nicht verfügbar", EventLogEntryType.Error, 2)
                        dbtrans.Rollback()
                        Super.DatabaseConfiguration.LastVersionDate = ""
                        _cb_running = False
                        Exit Sub
                    End If
                Catch ex1 As PreventOldBackupException
                    ' An outdated catalogue stops the run with the same status and error code as
                    ' an unreachable medium; only the log text differs.
                    _cb_result._status = ResultClass.Status.failed
                    _cb_result._error = 1
                    BackupProtocol.AddLog("Sicherung wurde abgebrochen, da Medium eine neuere Datensicherung enthält", EventLogEntryType.Error, 2)
                    dbtrans.Rollback()
                    Super.DatabaseConfiguration.LastVersionDate = ""
                    _cb_running = False
                    Exit Sub
                End Try

                ' The configured SourceFolder must be non-empty even when StartBackup was given
                ' its own Sources list.
                If Super.DatabaseConfiguration.SourceFolder = "" Then
                    _cb_result._status = ResultClass.Status.failed
                    _cb_result._error = 1
                    BackupProtocol.AddLog("Sicherung wurde abgebrochen, da keine Ordner zum Sichern ausgewählt wurden", EventLogEntryType.Error, 2)
                    dbtrans.Rollback()
                    Super.DatabaseConfiguration.LastVersionDate = ""
                    _cb_running = False
                    Exit Sub
                End If

                ' Becomes True when at least one file body is written; it decides between Commit
                ' and Rollback at the end.
                Dim bFileCopied As Boolean = False

                ' Welche Ordner wurden ausgewählt (Subfolder von Root inklusive)
                Dim SourcesArray As String()
                Dim SourcesList As New List(Of String)
                ' An explicit source list replaces the configured one for this run only; both use
                ' "|" as separator.
                If _cb_sources <> "" Then
                    SourcesArray = _cb_sources.Split("|")
                Else
                    SourcesArray = Super.DatabaseConfiguration.SourceFolder.Split("|")
                End If
                Dim strSources As String = ""
                For i = 0 To SourcesArray.Length - 1
                    ' Entries longer than three characters are used as folders. Shorter ones, such
                    ' as "D:\", are treated as a whole drive: its top-level directories are added
                    ' one by one, skipping reparse points, system and temporary directories, so
                    ' files lying directly in the drive root are not included.
                    If SourcesArray(i).Length > 3 Then
                        ' Eine Bedingung für den Start einer Sicherung ist, dass die zu sichernden Quellen laufwerke sind. Falls dies nicht der Fall ist:
                        SourcesList.Add(SourcesArray(i))
                        strSources &= SourcesArray(i) & "|"
                    Else
                        ' Ist ein Laufwerk ausgewählt. (Oder allgemein ist die ausgewählte Quelle 1-3 Zeichen groß. Dies kann nur den 
                        ' bedeuten, dass kein Ordner auf C oder D ausgewählt wurde, sondern das Laufwerk. In diesem Fall soll das ganze
                        ' Laufwerk gesichert werden. Dies bedeutet, dass die angegebene Quelle selbst eingetragen wird, sowie die
                        ' Root-Verzeichnisse
                        For Each child As String In Directory.GetDirectories(SourcesArray(i))
                            ' Example: "D:\" with the subfolders Data and a hidden system folder
                            ' adds only "D:\Data" to SourcesList and to strSources.
                            Dim info As New DirectoryInfo(child)
                            ' Reparse Points (symbolische Ordner (usw.)) sollen nicht gesichert werden. Siehe Systemänderungsprotokoll 2011.
                            If Not (info.Attributes And FileAttributes.ReparsePoint) = FileAttributes.ReparsePoint Then
                                ' System (alle System Idle Process Dateien sollen nicht gesichert werden.
                                If Not (info.Attributes And FileAttributes.System) = FileAttributes.System Then
                                    'TEMP Dateien nicht sichern
                                    If Not (info.Attributes And FileAttributes.Temporary) = FileAttributes.Temporary Then
                                        SourcesList.Add(child)
                                        strSources &= child & "|"
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                ' Letztes | loeschen
                strSources = strSources.Substring(0, strSources.Length - 1)

                'Versionseintrag erstellen
                Using dbCmdInsertVersion As New SQLiteCommand("INSERT INTO versiontable (versionDate, versionTitle, versionDescription, versionType, versionStatus, versionStable, versionSources) VALUES (@newVersionDate, @title, @description, @type, '0', '0', @sources)", dbConn, dbtrans)
                    ' versionSources keeps the expanded list, so restore and getFullRestoreFolder
                    ' can map stored root names back to these folders. versionType is 2 for full
                    ' and 1 for incremental; status and stable both start at 0.
                    dbCmdInsertVersion.Parameters.AddWithValue("newVersionDate", newVersionDate)
                    dbCmdInsertVersion.Parameters.AddWithValue("title", _cb_title)
                    dbCmdInsertVersion.Parameters.AddWithValue("description", _cb_description)
                    dbCmdInsertVersion.Parameters.AddWithValue("type", IIf(blnFullBackup, "2", "1").ToString)
                    dbCmdInsertVersion.Parameters.AddWithValue("sources", strSources)
                    dbCmdInsertVersion.ExecuteNonQuery()
                End Using

                'Neue Versionsnummer ermitteln
                Dim newVersionID As Double
                ' The new id is found again by its date string inside the same transaction, which
                ' assumes no other version carries the same second-resolution date.
                Using SQLCmd As New SQLiteCommand("SELECT versionID FROM versiontable WHERE versionDate = ?", dbConn, dbtrans)
                    SQLCmd.Parameters.Add("versionDate", DbType.String).Value = newVersionDate
                    ' ExecuteScalar returns the integer id, which is stored as Double and passed
                    ' on as filePackage and versionID.
                    newVersionID = SQLCmd.ExecuteScalar
                End Using


                ' Einstellungen für Excludes vorbereiten
                Dim FilterExcludeFolder As Boolean = Super.DatabaseConfiguration.ExcludeFolder <> ""
                ' Each filter counts as active when its configuration string is non-empty; the
                ' flags are computed once and handed to Filter for every file.
                Dim FilterExcludeFileTypes As Boolean = Super.DatabaseConfiguration.ExcludeFileTypes <> ""
                Dim FilterExcludeFileSize As Boolean = Super.DatabaseConfiguration.ExcludeFileBigger <> ""
                Dim FilterExcludeMask As Boolean = Super.DatabaseConfiguration.ExcludeMask <> ""
                Dim FilterExcludeFile As Boolean = Super.DatabaseConfiguration.ExcludeFile <> ""


                ' FilesToCopy and FoldersToCopy collect everything first, so the file count is
                ' known before copying and the progress bar can leave marquee mode.
                Dim FilesToCopy As New List(Of FileTableRow2)
                Dim FoldersToCopy As New List(Of FolderTableRow)
                Dim FilesHadToShorten As New List(Of FileTableRow2)

                For Each strSource In SourcesList

                    ' Returns every file under the source recursively; BackupHelpClass.EmptyFolder
                    ' is read directly after this call and each entry is tagged with the same
                    ' source.
                    Dim tmpFiles As List(Of String) = BackupHelpClass.GetLocalFileList(strSource, True)

                    ' empty folders
                    For Each emptyFolder In BackupHelpClass.EmptyFolder
                        FoldersToCopy.Add(New FolderTableRow(emptyFolder, strSource))
                    Next

                    'Alle Dateien laufen lassen
                    For Each File As String In tmpFiles

                        'Objekt erstellen
                        Dim fb As New FileTableRow2(Other.GetFileName(File), Other.GetDirectoryName(File), strSource)

                        ' Builds the target path only to measure its length: BackupFolder, version
                        ' date, root name from getRealDirectoryName, the folder relative to the
                        ' root, and the file name.
                        Dim destinationPath As New StringBuilder
                        destinationPath.Append(Super.DatabaseConfiguration.BackupFolder)
                        destinationPath.Append("\")
                        destinationPath.Append(newVersionDate)
                        destinationPath.Append("\")
                        destinationPath.Append(BackupHelpClass.getRealDirectoryName(fb.rootPath))
                        destinationPath.Append(fb.filePath.Replace(fb.rootPath, ""))
                        destinationPath.Append("\")
                        destinationPath.Append(fb.fileName)

                        ' Only FTP runs move files with a target path over 255 characters into
                        ' FilesHadToShorten; local runs keep them and CopyFileToDevice stores them
                        ' under _LONGFILES_.
                        If Super.DatabaseConfiguration.MediumType = 3 AndAlso destinationPath.Length > 255 Then
                            Try
                                ' Filter runs here so that excluded files are not reported as too
                                ' long; if FileLen or Filter throws, the catch below lets the file
                                ' fall through into FilesToCopy.
                                If IO.File.Exists(fb.fileNamePath) AndAlso Not Filter(New FileTableRow("", "", fb.fileName, fb.filePath, FileLen(fb.fileNamePath), Nothing, Nothing, "", "", "", "", "", "", ""), fb, FilterExcludeFolder, FilterExcludeFileTypes, FilterExcludeFileSize, FilterExcludeMask, FilterExcludeFile, Debug) Then
                                    FilesHadToShorten.Add(fb)
                                    Continue For
                                End If
                            Catch ex As Exception

                            End Try
                        End If

                        ' Files that do not exist any longer are still listed; the copy loop skips
                        ' them.
                        FilesToCopy.Add(fb)

                    Next
                Next

                ' With too-long files and no resume flag the user sees the list; each affected
                ' file is also logged as warning 3.
                If FilesHadToShorten.Count > 0 And Not _cb_resumeonerror Then
                    Dim frmShow As New frmPathLengthTooLong
                    frmShow.chkDetails.Text = frmShow.chkDetails.Text & " (" & FilesHadToShorten.Count & ")"
                    For Each fileEntry In FilesHadToShorten
                        frmShow.txtAffectedFiles.Text &= """" & fileEntry.fileNamePath & """ kann nicht kopiert werden, da das Zielverzeichnis zu lang ist." & vbCrLf
                        BackupProtocol.AddLog("""" & fileEntry.fileNamePath & """ kann nicht kopiert werden, da das Zielverzeichnis zu lang ist.", EventLogEntryType.Warning, 3)
                    Next
                    ' OK in this dialog means abort: the version row is rolled back and the run
                    ' ends with error 2; any other answer continues without the listed files.
                    If frmShow.ShowDialog = DialogResult.OK Then
                        _cb_result._status = ResultClass.Status.failed
                        _cb_result._error = 2
                        BackupProtocol.AddLog("Sicherung wurde abgebrochen", EventLogEntryType.Error, 2)
                        dbtrans.Rollback()
                        Super.DatabaseConfiguration.LastVersionDate = ""
                        _cb_running = False
                        Exit Sub
                    End If
                    ' Only reached when the user chose to continue.
                    frmShow = Nothing
                End If

                ' The count is taken before Filter runs, so excluded files are included in this
                ' number.
                BackupProtocol.AddLog(FilesToCopy.Count & " Dateien wurden erfasst", EventLogEntryType.Information, 4)

                ' Alle vorhandenen Dateien kopieren
                _cb_result._pbTotalMax = FilesToCopy.Count
                _cb_result._pbMarqee = False
                _cb_result._StatusTitle = "Dateien werden gesichert..."
                _cb_result._StatusText = "Neue Dateien werden auf dem Backupmedium gesichert..."


                ' Prepared once and reused for every file, with only the parameter values
                ' changing. The FTP branches of CopyFileToDevice never set longfilename, so in an
                ' FTP run that parameter keeps its initial unset value.
                Dim dbCmdInsert As New SQLiteCommand("INSERT INTO fileversiontable ( fileID, filePackage, fileSize, fileDateCreated, fileDateModified, fileHash, fileType, fileStatus, longfilename ) VALUES ( @fileID, @filePackage, @fileSize, @fileDateCreated, @fileDateModified, @fileHash, @fileType, @fileStatus, @longfilename )", dbConn, dbtrans)
                dbCmdInsert.Parameters.Add("fileID", DbType.Int32)
                dbCmdInsert.Parameters.Add("filePackage", DbType.Int32)
                dbCmdInsert.Parameters.Add("fileSize", DbType.Double)
                dbCmdInsert.Parameters.Add("fileDateCreated", DbType.Date)
                dbCmdInsert.Parameters.Add("fileDateModified", DbType.Date)
                dbCmdInsert.Parameters.Add("fileHash", DbType.StringFixedLength)
                dbCmdInsert.Parameters.Add("fileType", DbType.Double)
                dbCmdInsert.Parameters.Add("fileStatus", DbType.Double)
                dbCmdInsert.Parameters.Add("longfilename", DbType.String)

                ' Used for unchanged files: links an existing fileversion row to the new version
                ' instead of storing a new copy.
                Dim dbCmdInsertFileLink As New SQLiteCommand("INSERT INTO filelink ( fileversionID, versionID ) VALUES ( @fileversionID, @versionID )", dbConn, dbtrans)
                dbCmdInsertFileLink.Parameters.Add("fileversionID", DbType.Int32)
                dbCmdInsertFileLink.Parameters.Add("versionID", DbType.Int32)

                ' Looks up a file by name and by its stored folder key "\<root name>\<relative
                ' folder>\".
                Dim dbCmdSelectName As New SQLiteCommand("SELECT fileID FROM filetable WHERE fileName = @fileName AND filePath = @filePath LIMIT 1;", dbConn, dbtrans)
                dbCmdSelectName.Parameters.Add("fileName", DbType.String)
                dbCmdSelectName.Parameters.Add("filePath", DbType.String)

                ' Finds the newest status-1 version of the file with the same size and
                ' modification time; a hit means the file is unchanged since that version.
                Dim dbCmdSelectNormal As New SQLiteCommand("SELECT fileversionID FROM fileversiontable WHERE fileID = @fileID AND fileStatus = 1 AND fileSize = @fileSize AND fileDateModified = @fileDateModified ORDER BY fileversionID DESC LIMIT 1", dbConn, dbtrans)
                dbCmdSelectNormal.Parameters.Add("fileID", DbType.Int32)
                dbCmdSelectNormal.Parameters.Add("fileSize", DbType.Double)
                dbCmdSelectNormal.Parameters.Add("fileDateModified", DbType.Date)

                ' Inserts the name row and returns MAX(fileID), which is the row just inserted.
                Dim dbCmdInsertName As New SQLiteCommand("INSERT INTO filetable ( fileName, filePath ) VALUES ( @fileName, @filePath ); SELECT MAX(fileID) FROM filetable", dbConn, dbtrans)
                dbCmdInsertName.Parameters.Add("fileName", DbType.String)
                dbCmdInsertName.Parameters.Add("filePath", DbType.String)

                ' Uses last_insert_rowid(), so it has to run directly after dbCmdInsert on the
                ' same connection; CopyFileToDevice calls the two back to back for that reason.
                Dim dbCmdInsertFileLinkName As New SQLiteCommand("INSERT INTO filelink ( fileversionID, versionID ) VALUES ( last_insert_rowid(), @versionID )", dbConn, dbtrans)
                dbCmdInsertFileLinkName.Parameters.Add("versionID", DbType.Int32)

                ' alle Ordner aufnehmen
                Dim dbCmdInsertNewFolder As New SQLiteCommand("INSERT OR IGNORE INTO foldertable ( folder ) VALUES ( @folder ); SELECT id FROM foldertable WHERE folder = @folder", dbConn, dbtrans)
                dbCmdInsertNewFolder.Parameters.Add("folder", DbType.String)

                ' Ties a recorded folder to this version, which lets restore recreate empty
                ' folders.
                Dim dbCmdInsertFolderLink As New SQLiteCommand("INSERT INTO folderlink ( folderid, versionid ) VALUES ( @folderid, @versionID )", dbConn, dbtrans)
                dbCmdInsertFolderLink.Parameters.Add("folderid", DbType.Int32)
                dbCmdInsertFolderLink.Parameters.Add("versionID", DbType.Int32)

                ' verhindern, dass xp energiesparmodus aktiviert wird, da über ftp
                Win32Stuff.KeepSystemAwake()

                ' copy all folder
                For Each folder In FoldersToCopy


                    ' Exclude Folder
                    If FilterExcludeFolder = True Then
                        ' Two tests per exclusion entry. The first takes the root path without its
                        ' drive part and keeps it from its first backslash: "C:\Data\Projects"
                        ' gives "Data\Projects" and then "\Projects", which is compared by prefix
                        ' with the entry plus "\".
                        For Each excludeFolder As String In Super.DatabaseConfiguration.ExcludeFolder.Split("|")
                            Dim directoryCurrent As String = folder.rootPath.Substring(3)
                            If directoryCurrent.IndexOf("\") > 0 Then directoryCurrent = directoryCurrent.Substring(directoryCurrent.IndexOf("\"))
                            If (directoryCurrent & "\").StartsWith(excludeFolder & "\") Then
                                If Debug = True Then BackupProtocol.AddLog("""" & folder.folder & """ wurde aufgrund dessen Speicherorts ignoriert.", EventLogEntryType.Information, 5)
                                ' GoTo jumps to the label just before Next, skipping the catalogue
                                ' insert for this folder.
                                GoTo ContinueNextFile
                            End If
                            ' The second test looks for the entry anywhere in the folder path
                            ' relative to the root, ignoring case. Example: entry "\Temp", root
                            ' "C:\Data", folder "C:\Data\Temp\x" gives "\Temp\x", which contains
                            ' it, so the folder is skipped.
                            If InStr(folder.folder.Replace(folder.rootPath, ""), excludeFolder, CompareMethod.Text) Then
                                If Debug = True Then BackupProtocol.AddLog("""" & folder.folder & """ wurde aufgrund dessen Speicherorts ignoriert.", EventLogEntryType.Information, 5)
                                GoTo ContinueNextFile
                            End If
                        Next
                    End If

                    ' Exclude Mask
                    If FilterExcludeMask Then
                        ' The mask is a regular expression matched against the full absolute
                        ' folder path.
                        If Regex.IsMatch(folder.folder, Super.DatabaseConfiguration.ExcludeMask,
                                         RegexOptions.Singleline) Then
                            If Debug Then BackupProtocol.AddLog("""" & folder.folder & """ wurde aufgrund des Filters Maske ignoriert.", EventLogEntryType.Information, 5)
                            GoTo ContinueNextFile
                        End If
                    End If

                    Dim newFolderID As Long = -1

                    ' The stored key is "\" + root name + folder relative to the root: for root R
                    ' whose getRealDirectoryName is N, the folder R\a\b becomes "\N\a\b".
                    dbCmdInsertNewFolder.Parameters("folder").Value = "\" & BackupHelpClass.getRealDirectoryName(folder.rootPath) & folder.folder.Replace(folder.rootPath, "")
                    newFolderID = dbCmdInsertNewFolder.ExecuteScalar

                    dbCmdInsertFolderLink.Parameters("folderid").Value = newFolderID
                    dbCmdInsertFolderLink.Parameters("versionID").Value = newVersionID
                    dbCmdInsertFolderLink.ExecuteNonQuery()
' Target of the GoTo statements above; keeping it directly before Next makes them act like
' Continue For.
ContinueNextFile:
                Next

                ' copy all files
                For Each File As FileTableRow2 In FilesToCopy

                    ' Counted before any skip or failure, so every file advances the progress bar
                    ' once.
                    _cb_result._pbTotal += 1

                    ' True means a new copy is needed; it becomes False when an identical stored
                    ' version is only linked.
                    Dim bCopied As Boolean = True

                    Try
                        Dim fiCurrent As New FileInfo(File.fileNamePath)
                        ' A file that has disappeared since listing is skipped without a log entry
                        ' and without a not-copied entry.
                        If fiCurrent.Exists Then
                            Dim fw As FileTableRow
                            Try
                                ' fw holds the folder relative to the root (case-insensitive
                                ' Replace), the size, both times in whole UTC seconds via
                                ' Truncate, and the root name from getRealDirectoryName as
                                ' fileRoot.
                                fw = New FileTableRow("", "", File.fileName,
                                      Replace(File.filePath, File.rootPath, "", , , CompareMethod.Text),
                                      fiCurrent.Length, Truncate(fiCurrent.CreationTime.ToUniversalTime), Truncate(fiCurrent.LastWriteTime.ToUniversalTime), "", "", "", "", BackupHelpClass.getRealDirectoryName(File.rootPath), "", "")
                            Catch exPathtooLong As PathTooLongException
                                ' PathTooLongException is only logged (50); unlike other failures
                                ' reading the attributes, it adds no not-copied entry.
                                fw = Nothing
                                BackupProtocol.AddLog("""" & File.fileNamePath & """ konnte nicht in die Sicherung aufgenommen werden. Die Dateiattribute konnten nicht ausgelesen werden.", EventLogEntryType.Error, 50)
                                GoTo ContinueLoop
                            Catch ex As Exception
                                fw = Nothing
                                BackupProtocol.AddLog("""" & File.fileNamePath & """ konnte nicht in die Sicherung aufgenommen werden. Die Dateiattribute konnten nicht ausgelesen werden.", EventLogEntryType.Error, 51)
                                _cb_notcopied.Add(New filesnotcopied(ex, File, Nothing, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert))
                                GoTo ContinueLoop
                            End Try

                            ' Exclude
                            If Filter(fw, File, FilterExcludeFolder, FilterExcludeFileTypes, FilterExcludeFileSize, FilterExcludeMask, FilterExcludeFile, Debug) = True Then
                                GoTo ContinueLoop
                            End If

                            ' The trailing "\" makes "\" & fileRoot & filePath the folder key used
                            ' in filetable, e.g. "\N\sub\".
                            If Not fw.filePath.EndsWith("\") Then fw.filePath &= "\"
                            _cb_result._SourceFile = File.fileNamePath
                            ' Only shown as progress text; CopyFileToDevice builds the real target
                            ' path on its own.
                            _cb_result._BackupFile = Super.DatabaseConfiguration.BackupFolder &
                                "\" &
                                File.rootPath & "\" & newVersionDate & Path.Combine(fw.filePath,
                                                                       fw.fileName)

                            dbCmdSelectName.Parameters("fileName").Value = fw.fileName
                            dbCmdSelectName.Parameters("filePath").Value = "\" & fw.fileRoot & fw.filePath

                            ' ExecuteScalar gives Nothing when the name is unknown, and
                            ' IsNumeric(Nothing) is False, so a new name row is inserted below.
                            fw.fileID = dbCmdSelectName.ExecuteScalar

                            If Not IsNumeric(fw.fileID) Then
                                dbCmdInsertName.Parameters("fileName").Value = fw.fileName
                                dbCmdInsertName.Parameters("filePath").Value = "\" & fw.fileRoot & fw.filePath
                                ' A new name row always leads to a copy, in full and incremental
                                ' runs alike.
                                fw.fileID = dbCmdInsertName.ExecuteScalar.ToString
                            Else
                                ' dateiID existiert, prüfung ob aktuellste kopie bereits existiert
                                If Not blnFullBackup Then
                                    ' bei vollbackup keine prüfung nötig
                                    dbCmdSelectNormal.Parameters("fileID").Value = CInt(fw.fileID)
                                    dbCmdSelectNormal.Parameters("fileSize").Value = fw.fileSize
                                    dbCmdSelectNormal.Parameters("fileDateModified").Value = fw.fileDateModified
                                    ' Incremental runs compare size and whole-second modification
                                    ' time with the newest status-1 version. On a match only a
                                    ' filelink row is written, so the new version still lists the
                                    ' file while its body stays in the older package. Example: a
                                    ' file of 2048 bytes with the same timestamp as before gets a
                                    ' link and no copy.
                                    Dim objFileVersion = dbCmdSelectNormal.ExecuteScalar
                                    If IsNumeric(objFileVersion) Then
                                        'selbe datei mit richtigem status existiert bereits, nur filelink updaten
                                        dbCmdInsertFileLink.Parameters("fileversionID").Value = CInt(objFileVersion)
                                        dbCmdInsertFileLink.Parameters("versionID").Value = newVersionID
                                        dbCmdInsertFileLink.ExecuteNonQuery()
                                        'nicht weiter kopieren, gleich zur nächsten weiter gehn
                                        bCopied = False
                                    End If
                                End If
                            End If

                            ' SaveJunction records the file's folder once per instance before the
                            ' body is written; its return value is not used.
                            If bCopied Then
                                ' Datei kopieren
                                SaveJunction(File, dbConn, dbtrans)

                                Try
                                    ' CopyFileToDevice reports failures through _cb_notcopied and
                                    ' returns False; only a socket error escapes, as
                                    ' BackupCancelException.
                                    If CopyFileToDevice(File, fw, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert, dbCmdInsertFileLinkName) Then
                                        bFileCopied = True
                                    End If
                                Catch ex2 As BackupCancelException
                                    ' A socket error ends the run like a user abort: the FTP
                                    ' connection is disposed (already uploaded files stay on the
                                    ' server), a local version folder is deleted, and the
                                    ' transaction is rolled back.
                                    _cb_result._StatusTitle = "Vorgang wird abgebrochen"
                                    _cb_result._StatusText = "Vorgang wird abgebrochen"
                                    Try
                                        If Super.DatabaseConfiguration.MediumType = 3 Then
                                            If globalFTP IsNot Nothing Then
                                                Try
                                                    globalFTP.Dispose()
                                                Catch ex As Exception
                                                    'Failed to dipose FTP
                                                End Try
                                            End If
                                        Else
                                            If Directory.Exists(Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate) Then
                                                Directory.Delete(Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate, True)
                                            End If
                                        End If
                                    Catch ex3 As Exception
                                        ' Halt der letzte Versuch, der ebenfalls fehlgeschlagen ist. Egal. Versuch doch wenigstens gemacht zu haben
                                    End Try
                                    ' Rolls back the version row and every catalogue row of this
                                    ' run.
                                    dbtrans.Rollback()

                                    ' Alles wieder rückgänig machen
                                    dbCmdInsert.Dispose()
                                    ' These commands were created with New outside a Using block,
                                    ' so each exit path disposes them itself.
                                    dbCmdInsertFileLink.Dispose()
                                    dbCmdSelectName.Dispose()
                                    dbCmdSelectNormal.Dispose()
                                    dbCmdInsertName.Dispose()
                                    dbCmdInsertFileLinkName.Dispose()
                                    dbCmdInsertNewFolder.Dispose()
                                    dbCmdInsertFolderLink.Dispose()

                                    ' allow system to sleep after initial backup process
                                    Win32Stuff.AllowSystemSleep()

                                    ' Error 2 marks aborts and a failed database copy; error 1
                                    ' marks medium and source problems found before copying.
                                    _cb_result._status = ResultClass.Status.failed
                                    _cb_result._error = 2

                                    Super.DatabaseConfiguration.LastVersionDate = ""

                                    BackupProtocol.AddLog("Sicherung wurde abgebrochen", EventLogEntryType.Error, 2)

                                    ' Wir sind fertig
                                    _cb_running = False
                                    ' Leaving through Exit Sub still disposes the transaction and
                                    ' the connection through their Using blocks.
                                    Exit Sub
                                End Try
                            End If
                        End If
                    Catch ex1 As PathTooLongException
                        ' A PathTooLongException is logged as a warning and adds no not-copied
                        ' entry; any other exception (54) does.
                        BackupProtocol.AddLog("""" & File.fileNamePath & """ konnte nicht in die Sicherung aufgenommen werden. Die Dateiattribute konnten nicht ausgelesen werden (" & ex1.Message & ").", EventLogEntryType.Warning, 53)
                    Catch ex As Exception
                        BackupProtocol.AddLog("""" & File.fileNamePath & """ konnte nicht in die Sicherung aufgenommen werden. Die Dateiattribute konnten nicht ausgelesen werden (" & ex.Message & ").", EventLogEntryType.Error, 54)
                        _cb_notcopied.Add(New filesnotcopied(ex, File, Nothing, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert))
                    End Try
' Reached after every file, whether it was copied, linked, skipped or failed.
ContinueLoop:

                    ' The abort flag is checked after each file; the cleanup matches the
                    ' BackupCancelException path above, but the protocol records a user abort.
                    If _cb_abort Then

                        _cb_result._StatusTitle = "Vorgang wird abgebrochen"
                        _cb_result._StatusText = "Vorgang wird abgebrochen"
                        Try
                            If Super.DatabaseConfiguration.MediumType = 3 Then
                                If globalFTP IsNot Nothing Then
                                    Try
                                        globalFTP.Dispose()
                                    Catch ex As Exception
                                        'Failed to dispose FTP
                                    End Try
                                End If
                            Else
                                If Directory.Exists(Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate) Then
                                    Directory.Delete(Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate, True)
                                End If
                            End If
                        Catch ex3 As Exception
                            ' Halt der letzte Versuch, der ebenfalls fehlgeschlagen ist. Egal. Versuch doch wenigstens gemacht zu haben
                        End Try
                        ' Rolling back removes every row written so far, including links to
                        ' unchanged files.
                        dbtrans.Rollback()

                        ' Alles wieder rückgänig machen
                        dbCmdInsert.Dispose()
                        dbCmdInsertFileLink.Dispose()
                        dbCmdSelectName.Dispose()
                        dbCmdSelectNormal.Dispose()
                        dbCmdInsertName.Dispose()
                        dbCmdInsertFileLinkName.Dispose()
                        dbCmdInsertNewFolder.Dispose()
                        dbCmdInsertFolderLink.Dispose()

                        ' allow system to sleep after initial backup process
                        Win32Stuff.AllowSystemSleep()

                        _cb_result._status = ResultClass.Status.failed
                        _cb_result._error = 2

                        Super.DatabaseConfiguration.LastVersionDate = ""

                        BackupProtocol.AddLog("Sicherung wurde vom Benutzer abgebrochen", EventLogEntryType.Error, 2)

                        ' Wir sind fertig
                        _cb_running = False
                        Exit Sub
                    End If
                Next


                ' Failures mark the run as ending with errors; the dialog, unless suppressed,
                ' opens modally on this worker thread and the run waits for it to close.
                If _cb_notcopied.Count > 0 Then
                    _cb_result._endswitherrors = True
                    If Not _cb_resumeonerror Then
                        Using frmShow As New frmFileNotCopied()
                            For Each notCopiedFile In _cb_notcopied
                                Dim Entry As New ListViewItem
                                Entry.Text = notCopiedFile._fileOrigin.fileNamePath
                                Entry.SubItems.Add(notCopiedFile._Exception.Message)
                                ' Each row's Tag holds the whole failure entry for use by the
                                ' dialog.
                                Entry.Tag = notCopiedFile
                                frmShow.lvFiles.Items.Add(Entry)
                            Next
                            frmShow.ShowDialog()
                        End Using
                    End If
                End If

                ' Committed only when at least one file body was written. Otherwise the new
                ' version is discarded and the newest existing version is refreshed: its folder
                ' gets the new date as its name and its versionDate is updated, so no empty
                ' version row is kept.
                If bFileCopied Then
                    ' Datenbank bestätigen
                    dbtrans.Commit()
                Else
                    ' Links written for unchanged files are rolled back too; the refreshed older
                    ' version already contains them.
                    BackupProtocol.AddLog("Sicherung wurde verworfen, da keine neuen Dateien gesichert wurden.", EventLogEntryType.Information, 6)

                    ' Datenbank zurückrollen und letztes Backup erneuern
                    dbtrans.Rollback()

                    Try
                        ' Its date is formatted back into the folder name layout below, e.g. the
                        ' version folder of the previous run is renamed to newVersionDate.
                        Dim lastVersion As VersionDetails = Super.DatabaseSystem.GetLatestBackup

                        If Super.DatabaseConfiguration.MediumType = 3 Then
                            ' Umbenennung Ordner FTP
                            ConnectToFTP()
                            globalFTP.ChangeWorkingDirectory(ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder))
                            ' RenameFile works relative to the working directory just set to
                            ' ftpFolder, so both names are bare version folder names.
                            globalFTP.RenameFile(lastVersion.vDate.ToString("dd-MM-yyyy HH-mm-ss"), newVersionDate)
                        Else
                            ' Locally the previous version folder is moved to the new name; if it
                            ' does not exist the move throws and the failure is logged as 6000.
                            Directory.Move(Super.DatabaseConfiguration.BackupFolder & "\" & lastVersion.vDate.ToString("dd-MM-yyyy HH-mm-ss"), Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate)
                        End If

                        ' Runs through Super on its own, outside the rolled-back transaction.
                        Super.ExecuteNonQuery("UPDATE versiontable SET versionDate = '" & newVersionDate & "' WHERE versionID = " & lastVersion.vId)

                        BackupProtocol.AddLog("Sicherung wurde aktualisiert.", EventLogEntryType.Information, 6)
                    Catch ex2 As Exception
                        BackupProtocol.AddLog("Sicherung konnte nicht erneuert werden. " & ex2.Message, EventLogEntryType.Error, 6000)
                    End Try
                End If

                ' Normal end: the same eight commands are disposed before the transaction and
                ' connection leave their Using blocks.
                dbCmdInsert.Dispose()
                dbCmdInsertFileLink.Dispose()
                dbCmdSelectName.Dispose()
                dbCmdSelectNormal.Dispose()
                dbCmdInsertName.Dispose()
                dbCmdInsertFileLinkName.Dispose()
                dbCmdInsertNewFolder.Dispose()
                dbCmdInsertFolderLink.Dispose()

            End Using
        End Using

        ' Datenbank kopieren und Einstellungen ändern
        Super.DatabaseConfiguration.LastBackupDone = newVersionDate
        ' LastBackupDone is set even when the run was discarded and the previous version was
        ' refreshed.
        Super.DatabaseConfiguration.LastVersionDate = ""
        ' The counter goes up after every finished run, including a discarded one. A non-numeric
        ' value parses as 0 and becomes 1. Example: 4 becomes 5 and "5" is written to backup.bshv
        ' below, so another catalogue copy that still holds 4 makes CheckMedium throw
        ' PreventOldBackupException.
        Dim VersionNumber As Integer = 0
        Integer.TryParse(Super.DatabaseConfiguration.OldBackupPrevent, VersionNumber)
        Super.DatabaseConfiguration.OldBackupPrevent = VersionNumber + 1

        ' Verbindungen beenden
        SQLiteConnection.ClearAllPools()
        ' Clearing the pools and finalising releases pooled SQLite connections before the database
        ' file is copied to the medium below.
        GC.Collect()
        GC.WaitForPendingFinalizers()


        Try
            ' The counter file and the database copy are written only after the catalogue work is
            ' finished, so the medium reflects the committed state.
            If Super.DatabaseConfiguration.MediumType = 3 Then
                ConnectToFTP()
                globalFTP.ChangeWorkingDirectory(ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder))
                ' FTP needs a local file to upload, so the counter goes through a temporary
                ' backup.bshv; the database is uploaded as backup.bshdb next to it.
                File.WriteAllText(Path.GetTempPath & "\backup.bshv", Super.DatabaseConfiguration.OldBackupPrevent)
                globalFTP.UploadFile(Path.GetTempPath & "\backup.bshv", "backup.bshv")
                globalFTP.UploadFile(Super.DatabaseFile, "backup.bshdb")
            Else
                File.WriteAllText(Super.DatabaseConfiguration.BackupFolder & "\backup.bshv", Super.DatabaseConfiguration.OldBackupPrevent)
                File.Copy(Super.DatabaseFile, Super.DatabaseConfiguration.BackupFolder & "\backup.bshdb", True)
            End If
        Catch ex As Exception
            BackupProtocol.AddLog("Die Datenbankdatei konnte nicht kopiert werden. " & ex.Message, EventLogEntryType.Error, 6000)
            ' A failed database copy marks the run failed with error 2 even though the files were
            ' copied and the catalogue committed.
            _cb_result._status = ResultClass.Status.failed
            _cb_result._error = 2
        End Try

        ' The shared connection ends with the run; the next operation connects again through
        ' ConnectToFTP.
        If globalFTP IsNot Nothing Then
            Try
                globalFTP.Dispose()
            Catch ex As Exception
                'Failed to dispose FTP
            End Try
        End If

        'Freier Speicherplatz einlesen
        Try
            ' Free space cannot be read over FTP, so it is stored as "0" and BackupSize is not
            ' updated.
            If Super.DatabaseConfiguration.MediumType = 3 Then
                ' speicherplatz leider nicht möglich
                Super.DatabaseConfiguration.FreeSpace = "0"
            Else
                ' BackupSize is the sum of the original, uncompressed file sizes stored in all
                ' versions.
                Super.DatabaseConfiguration.FreeSpace = My.Computer.FileSystem.GetDriveInfo(IO.Path.GetPathRoot(Super.DatabaseConfiguration.BackupFolder)).AvailableFreeSpace.ToString

                'BackupSize berechnen
                Super.DatabaseConfiguration.BackupSize = Super.ExecuteScalar("SELECT SUM(FileSize) FROM fileversiontable")
            End If
        Catch ex As Exception

        End Try

        ' allow system to sleep after initial backup process
        Win32Stuff.AllowSystemSleep()

        BackupProtocol.AddLog("Sicherung wurde abgeschlossen", EventLogEntryType.Information, 7)

        ' stopped means success; a failure recorded above stays failed.
        If Me._cb_result._status <> ResultClass.Status.failed Then
            Me._cb_result._status = ResultClass.Status.stopped
        End If

        ' Wir sind fertig
        _cb_running = False

    End Sub
    ''' <summary>
    ''' Returns True when the file is to be skipped. Tests run in this order and stop at the first
    ''' hit: the application's own data folder, folder exclusions, file types, size limit,
    ''' regular-expression mask, name fragments.
    ''' </summary>
    Private Function Filter(fileInfo As FileTableRow, File As FileTableRow2, FilterExcludeFolder As Boolean, FilterExcludeFileTypes As Boolean, FilterExcludeFileSize As Boolean, FilterExcludeMask As Boolean, FilterExcludeFile As Boolean, Debug As Boolean) As Boolean
        ' Exclude _bshtemp
        If File.filePath.ToLower.StartsWith(APP_DATA_FOLDER_BSH.ToLower) Then
            ' Anything under the application's own AppData folder is skipped, compared
            ' case-insensitively by prefix.
            Return True
        End If

        ' An empty entry, such as one produced by a trailing "|", becomes the prefix "\" and so
        ' matches every file.
        If FilterExcludeFolder = True Then
            For Each excludeFolder As String In Super.DatabaseConfiguration.ExcludeFolder.Split("|")
                ' The key is "\" + root name + relative folder + "\", compared by prefix and
                ' ignoring case. Example: entry "\N\Cache" matches "\N\Cache\x\" but not
                ' "\N\Cache2\", thanks to the added trailing "\".
                If ("\" & fileInfo.fileRoot & fileInfo.filePath & "\").StartsWith(excludeFolder & "\", StringComparison.CurrentCultureIgnoreCase) Then
                    If Debug = True Then BackupProtocol.AddLog("""" & File.fileNamePath & """ wurde aufgrund dessen Speicherorts ignoriert.", EventLogEntryType.Information, 5)
                    Return True
                End If
            Next
        End If

        If FilterExcludeFileTypes = True Then
            ' Entries are written without a dot: "tmp" matches ".TMP". A file without an extension
            ' yields "" against "." and never matches.
            For Each excludeFile As String In Super.DatabaseConfiguration.ExcludeFileTypes.Split("|")
                excludeFile = excludeFile.ToLower
                ' Compared with the extension of the source path, so only the last extension
                ' counts: "a.tar.gz" is matched by "gz".
                If StrComp(IO.Path.GetExtension(File.fileNamePath).ToLower, "." & excludeFile, CompareMethod.Text) = 0 Then
                    If Debug = True Then BackupProtocol.AddLog("""" & File.fileNamePath & """ wurde aufgrund dessen Dateityps ignoriert.", EventLogEntryType.Information, 5)
                    Return True
                End If
            Next
        End If

        If FilterExcludeFileSize = True Then
            ' The limit is in mebibytes and strictly greater-than: "100" allows files up to
            ' 104857600 bytes.
            If fileInfo.fileSize > CLng(Super.DatabaseConfiguration.ExcludeFileBigger) * 1024 * 1024 Then
                If Debug = True Then BackupProtocol.AddLog("""" & File.fileNamePath & """ wurde aufgrund dessen Dateigröße ignoriert.", EventLogEntryType.Information, 5)
                Return True
            End If
        End If

        If FilterExcludeMask Then
            ' Matched against the full source path, so a pattern can refer to drive letter, folder
            ' and name together.
            If Regex.IsMatch(File.fileNamePath, Super.DatabaseConfiguration.ExcludeMask, RegexOptions.Singleline) Then
                If Debug Then BackupProtocol.AddLog("""" & File.fileNamePath & """ wurde aufgrund des Filters Maske ignoriert.", EventLogEntryType.Information, 5)
                Return True
            End If
        End If

        If FilterExcludeFile = True Then
            For Each excludeFile As String In Super.DatabaseConfiguration.ExcludeFile.Split("|")
                ' InStr returns the 1-based position or 0, so any fragment found anywhere in the
                ' full path, ignoring case, excludes the file. An empty entry yields 1 and
                ' excludes every file.
                If InStr(File.fileNamePath, excludeFile, CompareMethod.Text) Then
                    If Debug = True Then BackupProtocol.AddLog("""" & File.fileNamePath & """ wurde aufgrund Dateifilter ignoriert.", EventLogEntryType.Information, 5)
                    Return True
                End If
            Next
        End If
        ' Only a file that passes every active filter is copied.
        Return False
    End Function
    ''' <summary>
    ''' Records folders for which GetLocalizedFolderName returns a name, once per instance, as a
    ''' pair of paths rewritten onto the root name, inside the run's transaction. Returns True
    ''' unless an exception occurs; the caller ignores the result.
    ''' </summary>
    Private Function SaveJunction(Path As FileTableRow2, dbConn As SQLiteConnection, dbtrans As SQLiteTransaction) As Boolean
        'Reparse Points werden übersprungen um Absturz zu vermeiden
        Try
            Dim ReparsePoint As String = Path.filePath
            ' The trailing "\" is stripped so that a folder matches JunctionList whichever way its
            ' path was written.
            If ReparsePoint.EndsWith("\") Then ReparsePoint = Left(ReparsePoint, ReparsePoint.Length - 1)
            ' Added before the lookup, so a folder whose lookup fails is not tried again in later
            ' calls.
            If JunctionList.Contains(ReparsePoint) Then Return True
            JunctionList.Add(ReparsePoint)
            Dim ReparseDestination As String = BackupHelpClass.GetLocalizedFolderName(ReparsePoint)
            ' An empty name means nothing is recorded for this folder.
            If ReparseDestination = "" Then Return True

            ' For the root itself only the point is rewritten to the root name. For any other
            ' folder the returned name becomes a sibling of that folder, and both paths are
            ' rewritten. Example: root "C:\Data", folder "C:\Data\Docs", name "X" gives
            ' destination N & "\X" and point N & "\Docs".
            If ReparsePoint.ToLower = Path.rootPath.ToLower Then
                'Reparse Point ist der Root-Ordner der Sicherung
                ReparsePoint = BackupHelpClass.getRealDirectoryName(Path.rootPath) & ReparsePoint.Replace(Path.rootPath, "")
            Else
                'Reparse Point ist anderweitig
                ReparseDestination = Left(ReparsePoint, InStrRev(ReparsePoint, "\", , CompareMethod.Text)) & ReparseDestination
                ' Left up to InStrRev keeps the parent with its trailing "\", e.g. "C:\Data\" &
                ' "X".
                ReparseDestination = BackupHelpClass.getRealDirectoryName(Path.rootPath) & ReparseDestination.Replace(Path.rootPath, "")
                ReparsePoint = BackupHelpClass.getRealDirectoryName(Path.rootPath) & ReparsePoint.Replace(Path.rootPath, "")
            End If

            ' Written in the run's transaction, so a rollback also removes these rows; OR IGNORE
            ' skips a pair the table already holds.
            Using dbCmdInsertReparse As New SQLiteCommand("INSERT OR IGNORE INTO folderjunctiontable VALUES (@reparsePoint, @reparseDestination)", dbConn, dbtrans)
                dbCmdInsertReparse.Parameters.AddWithValue("reparsePoint", ReparsePoint)
                dbCmdInsertReparse.Parameters.AddWithValue("reparseDestination", ReparseDestination)
                dbCmdInsertReparse.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception

        End Try
        ' Any exception in the lookup or the insert is swallowed and reported only as False.
        Return False
    End Function

    ''' <summary>
    ''' Creates each level of the path on the server, skipping levels already in createdDirectories.
    ''' Example: "base\V\N\sub\" becomes "base/V/N/sub" and then "/base", "/base/V", "/base/V/N" and
    ''' "/base/V/N/sub" are tried in turn. Returns True; other exceptions are rethrown.
    ''' </summary>
    Public Function FtpCreateDirectorySubdir(ftp As FTPConnection, ByVal dirpath As String) As Boolean
        Try

            ' Working internally with "/" makes the Split below independent of the input style;
            ' ConvertSlashesFTP restores the server style for each level.
            dirpath = dirpath.Replace("\", "/")
            dirpath = dirpath.Replace("//", "/")

            If dirpath.StartsWith("/") Then dirpath = Mid(dirpath, 2)
            If dirpath.EndsWith("/") Then dirpath = Left(dirpath, dirpath.Length - 1)


            Dim patharray() As String
            Dim creatingpath As String = ""

            ' The levels are rebuilt as absolute paths starting with "/".
            patharray = dirpath.Split("/")

            For Each path As String In patharray
                creatingpath &= "/" & path
                ' The single-argument ConvertSlashesFTP reads the parser from globalFTP, so
                ' globalFTP has to be set even though CreateDirectory goes to the ftp parameter.
                creatingpath = ConvertSlashesFTP(creatingpath)
                ' Cached levels skip the round trip; this only works while paths are built the
                ' same way each time.
                If Not createdDirectories.Contains(creatingpath) Then
                    Try
                        ftp.CreateDirectory(creatingpath)
                    Catch ex As Exception
                        'Already exists
                    End Try
                    ' Recorded even when CreateDirectory failed, since a failure usually means the
                    ' level exists; a real failure surfaces at the following upload.
                    createdDirectories.Add(creatingpath)
                End If
            Next


            ' Alles erstellt!
        Catch ex As Exception
            ' Rethrows the original exception unchanged to the caller.
            Throw
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Copies one file to the medium and writes its fileversiontable and filelink rows. fileType
    ''' values: 1 local plain, 2 local zip, 3 FTP plain, 4 FTP zip, 5 FTP encrypted, 6 local
    ''' encrypted. Encryption takes precedence over compression, so an encrypted file is not
    ''' compressed. An IOException or an FTP "Failed to open" error leads to one retry through a VSS
    ''' snapshot. A closed connection reconnects and retries. A socket error ends the whole run.
    ''' </summary>
    Private Function CopyFileToDevice(fileOrigin As FileTableRow2, File As FileTableRow, newVersionID As Double, newVersionDate As String, dbConn As SQLiteConnection, dbtrans As SQLiteTransaction,
                                      dbCmdInsert As SQLiteCommand, dbCmdInsertFileLink As SQLiteCommand, Optional NormalCopy As Boolean = False, Optional UseVSS As Boolean = False) As Boolean

        ' Set only in VSS mode, to the temporary snapshot copy; deleted after a successful copy.
        Dim TempFile As String = Nothing

        ' fw points at the file actually read. In VSS mode it is redirected to the temporary copy,
        ' while naming and catalogue values keep coming from File.
        Dim fw As New FileTableRow2(fileOrigin.fileName, fileOrigin.filePath, fileOrigin.rootPath)

        'VSS-Modus einrichten
        If UseVSS = True Then
            Try

                ' The snapshot copy goes to the temp directory under the original name, so two
                ' files with the same name overwrite each other's snapshot there.
                TempFile = Path.GetTempPath() & "\" & fileOrigin.fileName
                Dim VSSException As Exception = Nothing
                ' Success without a resulting file, a reported failure, and an exception all log
                ' error 7, add a not-copied entry and return False.
                If VSS.PerformVSSCopy(fileOrigin.fileNamePath, TempFile, VSSException) = True Then
                    ' funktioniert
                    If Not IO.File.Exists(TempFile) Then
                        BackupProtocol.AddLog("""" & fileOrigin.fileNamePath & """ aufgrund unbekanntem Problem ignoriert", EventLogEntryType.Error, 7)
                        _cb_notcopied.Add(New filesnotcopied(New Exception("VSS-Dienst konnte die Datei nicht kopieren"), fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert))
                        Return False
                    End If
                    fw.fileName = Path.GetFileName(TempFile)
                    fw.filePath = Path.GetDirectoryName(TempFile)
                    ' NormalCopy is reset, so a retried file is still compressed or encrypted
                    ' according to the configuration, now read from the snapshot.
                    NormalCopy = False
                Else
                    ' Fehlgeschlagen
                    If IO.File.Exists(TempFile) Then
                        Try
                            IO.File.Delete(TempFile)
                        Catch
                        End Try
                    End If
                    ' The VSS exception text is logged when one was reported; the not-copied entry
                    ' carries a generic message in both cases.
                    If Not VSSException Is Nothing Then
                        BackupProtocol.AddLog("""" & fileOrigin.fileNamePath & """ aufgrund Problem (" & VSSException.Message & ") ignoriert", EventLogEntryType.Error, 7)
                        _cb_notcopied.Add(New filesnotcopied(New Exception("VSS-Dienst konnte die Datei nicht kopieren"), fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert))
                        Return False
                    Else
                        BackupProtocol.AddLog("""" & fileOrigin.fileNamePath & """ aufgrund Problem ignoriert", EventLogEntryType.Error, 7)
                        _cb_notcopied.Add(New filesnotcopied(New Exception("VSS-Dienst konnte die Datei nicht kopieren"), fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert))
                        Return False
                    End If
                End If

            Catch ex As Exception
                'Fehlschlag
                BackupProtocol.AddLog("""" & fileOrigin.fileNamePath & """ aufgrund Problem (" & ex.Message & ") ignoriert(", EventLogEntryType.Error, 7)
                _cb_notcopied.Add(New filesnotcopied(New Exception("VSS-Dienst konnte die Datei nicht kopieren"), fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert))
                Return False
            End Try

        End If

        ' Compression exceptions are only worked out when compression is on; bExclude then forces
        ' a plain copy.
        Dim bExclude As Boolean = False
        If Super.DatabaseConfiguration.Compression = 1 Then
            Try
                If (Not Path.GetExtension(fileOrigin.fileNamePath) = "") Then

                    For Each strExclude In Super.DatabaseConfiguration.ExcludeCompression.Split("|")
                        ' Unlike ExcludeFileTypes, these entries are compared including the dot,
                        ' e.g. ".jpg".
                        If Path.GetExtension(fileOrigin.fileNamePath).ToLower = strExclude.ToLower Then
                            bExclude = True
                            Exit For
                        End If
                    Next
                End If

                ' Zip archives, shortcuts and empty files are never compressed.
                If Path.GetExtension(fileOrigin.fileNamePath).ToLower = ".zip" Or Path.GetExtension(fileOrigin.fileNamePath).ToLower = ".lnk" Then bExclude = True
                If File.fileSize = 0 Then bExclude = True

            Catch ex As Exception

            End Try
        End If

        Try
            ' Branch order is the same for FTP and local: compression when enabled, not excluded
            ' and encryption off; otherwise encryption when enabled; otherwise a plain copy.
            ' NormalCopy forces the plain copy.
            If Super.DatabaseConfiguration.MediumType = 3 Then
                ' Checks connect or reconnect the shared connection before the remote folders are
                ' created.
                If Super.DatabaseConfiguration.Compression = 1 And Not NormalCopy And Not bExclude And Not Super.DatabaseConfiguration.Encrypt = 1 Then
                    'Zip
                    If globalFTP IsNot Nothing Then
                        If Not globalFTP.IsConnected Then
                            ConnectToFTP()
                        End If
                    Else
                        ConnectToFTP()
                    End If
                    ' The remote folder is ftpFolder/versionDate/fileRoot+filePath, e.g.
                    ' "base/V/N/sub/"; it is created level by level and then entered, so the
                    ' upload below needs only the file name.
                    FtpCreateDirectorySubdir(globalFTP, ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder & "/" & newVersionDate & "/" & File.fileRoot & File.filePath))
                    ' ChangeWorkingDirectory swallows its errors, so a wrong folder shows up as a
                    ' failure of the following upload.
                    ChangeWorkingDirectory(ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder & "/" & newVersionDate & "/" & File.fileRoot & File.filePath))

                    ' The zip is staged in the temp folder as "<name>.zip"; a leftover that cannot
                    ' be deleted fails this file through the general catch.
                    Dim zippedfile As String = Path.Combine(Path.GetTempPath(), File.fileName & ".zip")

                    If IO.File.Exists(zippedfile) Then
                        Try
                            IO.File.Delete(zippedfile)
                        Catch ex As Exception
                            Throw New Exception("Datei konnte nicht kopiert werden, da im temporären Verzeichnis die Datei """ & zippedfile & """ nicht gelöscht werden konnte.")
                        End Try
                    End If

                    Using zip As New ZipFile(zippedfile)
                        ' -1 turns off parallel deflating in Ionic.Zip; Zip64 is used only when
                        ' the archive needs it; the level comes from the configuration as an
                        ' integer.
                        zip.ParallelDeflateThreshold = -1
                        zip.UseZip64WhenSaving = Zip64Option.AsNecessary
                        zip.CompressionLevel = CInt(Super.DatabaseConfiguration.CompressionLevel)
                        ' Adding under "\" gives an archive with a single entry at its root, which
                        ' restore reads back as entry 0.
                        zip.AddFile(fw.fileNamePath, "\")
                        zip.Save()
                    End Using

                    ' The temp zip is deleted whether the upload succeeds or throws.
                    Try
                        globalFTP.UploadFile(zippedfile, File.fileName & ".zip")
                    Finally
                        Try
                            IO.File.Delete(zippedfile)
                        Catch ex As Exception
                        End Try
                    End Try

                    ' DB schreiben (fileType=4)
                    dbCmdInsert.Parameters("fileID").Value = File.fileID
                    ' The catalogue row is written only after the upload succeeded, so a failed
                    ' upload leaves no row behind.
                    dbCmdInsert.Parameters("filePackage").Value = newVersionID
                    dbCmdInsert.Parameters("fileSize").Value = File.fileSize
                    dbCmdInsert.Parameters("fileDateCreated").Value = File.fileDateCreated
                    dbCmdInsert.Parameters("fileDateModified").Value = File.fileDateModified
                    dbCmdInsert.Parameters("fileHash").Value = File.fileHash
                    dbCmdInsert.Parameters("fileType").Value = 4
                    dbCmdInsert.Parameters("fileStatus").Value = 1
                    dbCmdInsert.ExecuteNonQuery()
                    ' This is dbCmdInsertFileLinkName, which links last_insert_rowid() and so has
                    ' to follow dbCmdInsert directly.
                    dbCmdInsertFileLink.Parameters("versionID").Value = newVersionID
                    dbCmdInsertFileLink.ExecuteNonQuery()

                ElseIf Super.DatabaseConfiguration.Encrypt = 1 And Not NormalCopy Then
                    'Verschlüsseln
                    If globalFTP IsNot Nothing Then
                        If Not globalFTP.IsConnected Then
                            ConnectToFTP()
                        End If
                    Else
                        ConnectToFTP()
                    End If
                    FtpCreateDirectorySubdir(globalFTP, ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder & "/" & newVersionDate & "/" & File.fileRoot & File.filePath))
                    ChangeWorkingDirectory(ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder & "/" & newVersionDate & "/" & File.fileRoot & File.filePath))
                    ' The encrypted file is staged in the temp folder as "<name>.enc" before being
                    ' uploaded under the same name.
                    Dim encryptedFile As String = Path.Combine(Path.GetTempPath(), File.fileName & ".enc")

                    If IO.File.Exists(encryptedFile) Then
                        Try
                            IO.File.Delete(encryptedFile)
                        Catch ex As Exception
                            Throw New Exception("Datei konnte nicht kopiert werden, da im temporären Verzeichnis die Datei """ & encryptedFile & """ nicht gelöscht werden konnte.")
                        End Try
                    End If
                    Dim cryptoclass As New clsCryptography
                    cryptoclass.BitLen = 256
                    ' BitLen 256, RIJNDAEL and 4096 are repeated in every Encode and Decode call;
                    ' the same values have to be used on both sides for a file to be readable. An
                    ' empty result for a non-empty source counts as a failed encryption, while
                    ' empty sources pass: a 0-byte source with 0-byte output is stored, a 10-byte
                    ' source with 0-byte output throws.
                    cryptoclass.Encode(fw.fileNamePath, encryptedFile, GetPassword, clsCryptography.ALGO.RIJNDAEL, 4096)
                    ' Ausnahme, datei wird ohne errorcode zu werfen nicht kopiert (lock), außerdem sollen 0 bytes dateien weiter kopiert werden, da sie meistens ohne fehler wieder hergestellt werden können
                    If (FileLen(encryptedFile) > 0 Or File.fileSize = 0) Then

                        Try
                            globalFTP.UploadFile(encryptedFile, File.fileName & ".enc")
                        Finally
                            Try
                                IO.File.Delete(encryptedFile)
                            Catch ex As Exception
                            End Try
                        End Try

                        ' DB schreiben (fileType=5)
                        dbCmdInsert.Parameters("fileID").Value = File.fileID
                        dbCmdInsert.Parameters("filePackage").Value = newVersionID
                        dbCmdInsert.Parameters("fileSize").Value = File.fileSize
                        dbCmdInsert.Parameters("fileDateCreated").Value = File.fileDateCreated
                        dbCmdInsert.Parameters("fileDateModified").Value = File.fileDateModified
                        dbCmdInsert.Parameters("fileHash").Value = File.fileHash
                        dbCmdInsert.Parameters("fileType").Value = 5
                        dbCmdInsert.Parameters("fileStatus").Value = 1
                        dbCmdInsert.ExecuteNonQuery()
                        dbCmdInsertFileLink.Parameters("versionID").Value = newVersionID
                        dbCmdInsertFileLink.ExecuteNonQuery()
                    Else
                        ' The IOException leads into the IOException catch, which retries once
                        ' through VSS.
                        Throw New IOException("Die Datei konnte nicht verschlüsselt werden.")
                    End If

                Else
                    'Normal Kopieren
                    ConnectToFTP()
                    ' ConnectToFTP returns at once when globalFTP is already connected, so calling
                    ' it unconditionally costs little.
                    FtpCreateDirectorySubdir(globalFTP, ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder & "/" & newVersionDate & "/" & File.fileRoot & File.filePath))
                    ChangeWorkingDirectory(ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder & "/" & newVersionDate & "/" & File.fileRoot & File.filePath))
                    ' The plain upload reads fw, which is the VSS snapshot in retry mode, and
                    ' stores it under the original name.
                    globalFTP.UploadFile(fw.fileNamePath, File.fileName)

                    ' DB schreiben (fileType=3)
                    dbCmdInsert.Parameters("fileID").Value = File.fileID
                    dbCmdInsert.Parameters("filePackage").Value = newVersionID
                    dbCmdInsert.Parameters("fileSize").Value = File.fileSize
                    dbCmdInsert.Parameters("fileDateCreated").Value = File.fileDateCreated
                    dbCmdInsert.Parameters("fileDateModified").Value = File.fileDateModified
                    dbCmdInsert.Parameters("fileHash").Value = File.fileHash
                    dbCmdInsert.Parameters("fileType").Value = 3
                    dbCmdInsert.Parameters("fileStatus").Value = 1
                    dbCmdInsert.ExecuteNonQuery()
                    dbCmdInsertFileLink.Parameters("versionID").Value = newVersionID
                    dbCmdInsertFileLink.ExecuteNonQuery()

                End If


            Else
                'Backup auf Festplatte
                Dim strTargetFile As String = Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate & "\" & File.fileRoot & Path.Combine(File.filePath, File.fileName)
                ' The local target is BackupFolder\versionDate\fileRoot+filePath+name. Over 255
                ' characters the body goes to "_LONGFILES_" under a GUID name that keeps the
                ' extension, and the GUID name is stored in longfilename so restore, delete and
                ' edit can find it. Example: a 300-character target ending ".docx" becomes
                ' "_LONGFILES_\<guid>.docx".
                Dim destinationFile As String = ""
                Dim destinationLongPath As String = ""

                ' The length is measured before ".zip" or ".enc" is appended, so those suffixes
                ' can push a stored name slightly beyond 255 characters.
                If strTargetFile.Length > 255 Then
                    ' dateiname lang
                    destinationLongPath = Guid.NewGuid().ToString
                    destinationLongPath &= Path.GetExtension(strTargetFile)
                    destinationFile = Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate & "\" & "_LONGFILES_\" & destinationLongPath
                    IO.Directory.CreateDirectory(Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate & "\" & "_LONGFILES_\")
                Else
                    ' kurzer dateiname
                    destinationFile = strTargetFile
                    ' Short targets get their mirrored folder structure, created as needed.
                    IO.Directory.CreateDirectory(Super.DatabaseConfiguration.BackupFolder & "\" & newVersionDate & "\" & File.fileRoot & File.filePath)
                End If

                ' A compressed body is stored as "<target>.zip"; restore and delete append the
                ' same suffix.
                If Super.DatabaseConfiguration.Compression = 1 And Not NormalCopy And Not bExclude And Not Super.DatabaseConfiguration.Encrypt = 1 Then
                    'Komprimiert
                    Using zip As New ZipFile(destinationFile & ".zip")
                        zip.ParallelDeflateThreshold = -1 '-1 = disabled
                        zip.CompressionLevel = CInt(Super.DatabaseConfiguration.CompressionLevel)
                        zip.UseZip64WhenSaving = Zip64Option.AsNecessary
                        ' A single root entry, as in the FTP branch.
                        zip.AddFile(fw.fileNamePath, "\")
                        zip.Save()
                    End Using
                    If Not File.filePath.EndsWith("\") Then File.filePath &= "\"
                    dbCmdInsert.Parameters("fileID").Value = File.fileID
                    dbCmdInsert.Parameters("filePackage").Value = newVersionID
                    dbCmdInsert.Parameters("fileSize").Value = File.fileSize
                    dbCmdInsert.Parameters("fileDateCreated").Value = File.fileDateCreated
                    dbCmdInsert.Parameters("fileDateModified").Value = File.fileDateModified
                    dbCmdInsert.Parameters("fileHash").Value = File.fileHash
                    dbCmdInsert.Parameters("fileType").Value = 2
                    dbCmdInsert.Parameters("fileStatus").Value = 1
                    ' Empty for short names; a non-empty value tells every reader to look under
                    ' _LONGFILES_.
                    dbCmdInsert.Parameters("longfilename").Value = destinationLongPath
                    dbCmdInsert.ExecuteNonQuery()
                    dbCmdInsertFileLink.Parameters("versionID").Value = newVersionID
                    dbCmdInsertFileLink.ExecuteNonQuery()


                ElseIf Super.DatabaseConfiguration.Encrypt = 1 And Not NormalCopy Then
                    'Datei kopieren
                    Dim cryptoclass As New clsCryptography
                    cryptoclass.BitLen = 256
                    ' An encrypted body is stored as "<target>.enc" and recorded as type 6.
                    cryptoclass.Encode(fw.fileNamePath, destinationFile & ".enc", GetPassword, clsCryptography.ALGO.RIJNDAEL, 4096)
                    ' Ausnahme, datei wird ohne errorcode zu werfen nicht kopiert (lokc), außerdem sollen 0 bytes dateien weiter kopiert werden, da sie meistens ohne fehler wieder hergestellt werden können
                    If FileLen(destinationFile & ".enc") > 0 Or File.fileSize = 0 Then
                        If Not File.filePath.EndsWith("\") Then File.filePath &= "\"
                        dbCmdInsert.Parameters("fileID").Value = File.fileID
                        dbCmdInsert.Parameters("filePackage").Value = newVersionID
                        dbCmdInsert.Parameters("fileSize").Value = File.fileSize
                        dbCmdInsert.Parameters("fileDateCreated").Value = File.fileDateCreated
                        dbCmdInsert.Parameters("fileDateModified").Value = File.fileDateModified
                        dbCmdInsert.Parameters("fileHash").Value = File.fileHash
                        dbCmdInsert.Parameters("fileType").Value = 6 'fileType6=verschlüsselt normal kopiert
                        dbCmdInsert.Parameters("fileStatus").Value = 1
                        dbCmdInsert.Parameters("longfilename").Value = destinationLongPath
                        dbCmdInsert.ExecuteNonQuery()
                        dbCmdInsertFileLink.Parameters("versionID").Value = newVersionID
                        dbCmdInsertFileLink.ExecuteNonQuery()
                    Else
                        Throw New IOException("Die Datei konnte nicht verschlüsselt werden.")
                    End If

                Else
                    'Normales kopieren
                    IO.File.Copy(fw.fileNamePath, destinationFile)
                    ' File.Copy does not overwrite, so an existing target throws IOException; the
                    ' VSS retry meets the same file and the file ends up in the not-copied list.
                    If Not File.filePath.EndsWith("\") Then File.filePath &= "\"
                    dbCmdInsert.Parameters("fileID").Value = File.fileID
                    dbCmdInsert.Parameters("filePackage").Value = newVersionID
                    dbCmdInsert.Parameters("fileSize").Value = File.fileSize
                    dbCmdInsert.Parameters("fileDateCreated").Value = File.fileDateCreated
                    dbCmdInsert.Parameters("fileDateModified").Value = File.fileDateModified
                    dbCmdInsert.Parameters("fileHash").Value = File.fileHash
                    dbCmdInsert.Parameters("fileType").Value = 1
                    dbCmdInsert.Parameters("fileStatus").Value = 1
                    dbCmdInsert.Parameters("longfilename").Value = destinationLongPath
                    dbCmdInsert.ExecuteNonQuery()
                    ' Index 0 is versionID, the only parameter of dbCmdInsertFileLinkName.
                    dbCmdInsertFileLink.Parameters(0).Value = newVersionID
                    dbCmdInsertFileLink.ExecuteNonQuery()

                End If

            End If

            ' The snapshot copy is removed only after success; failed paths leave it in the temp
            ' folder.
            If UseVSS = True Then
                Try
                    If IO.File.Exists(TempFile) Then IO.File.Delete(TempFile)
                Catch ex As Exception

                End Try
            End If


            ' Reached only after the body and both catalogue rows were written.
            If Debug = True Then BackupProtocol.AddLog("""" & fileOrigin.fileNamePath & """ wurde erfolgreich gesichert.", EventLogEntryType.Information, 8)
            Return True

        Catch ex1 As PathTooLongException
            ' PathTooLongException derives from IOException and is caught first, so it never
            ' triggers the VSS retry.
            BackupProtocol.AddLog("""" & fileOrigin.fileNamePath & """ wurde aufgrund Problem (" & ex1.Message & ") nicht gesichert.", EventLogEntryType.Error, 7)
            _cb_notcopied.Add(New filesnotcopied(ex1, fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert))
            Return False
        Catch ex4 As System.Net.Sockets.SocketException
            ' A socket error is logged twice, listed, and then ends the whole run through
            ' BackupCancelException, which AsyncCreateBackup handles.
            BackupProtocol.AddLog("""" & fileOrigin.fileNamePath & """ wurde aufgrund Problem (" & ex4.Message & ") nicht gesichert.", EventLogEntryType.Error, 7)
            _cb_notcopied.Add(New filesnotcopied(ex4, fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert))
            BackupProtocol.AddLog("Sicherung wurde unerwartet abgebrochen. " & ex4.Message, EventLogEntryType.Error, 100)
            ' The new exception carries no inner exception; the cause is kept in the not-copied
            ' entry and the protocol.
            Throw New BackupCancelException
        Catch ex_io As System.IO.IOException
            ' A first IOException is retried once with NormalCopy and UseVSS both True; since the
            ' retry sets UseVSS, a second IOException ends in the not-copied list, so the retry
            ' depth is one. DirectoryNotFoundException is never retried.
            If NormalCopy Or UseVSS Or TypeOf ex_io Is System.IO.DirectoryNotFoundException Then
                ' bereits einmal normal kopiert oder mit VSS kopiert worden => fehlschlag!
                BackupProtocol.AddLog("""" & fileOrigin.fileNamePath & """ wurde aufgrund Problem (" & ex_io.Message & ") nicht gesichert.", EventLogEntryType.Error, 7)
                _cb_notcopied.Add(New filesnotcopied(ex_io, fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert))
                Return False
            Else
                ' noch nicht kopiert, VSS ist möglicherweise sinnlos
                BackupProtocol.AddLog("""" & fileOrigin.fileNamePath & """ konnte aufgrund Problem (" & ex_io.Message & ") nicht gesichert werden. Zweiter Versuch mit Volume Shadow Copy Service.", EventLogEntryType.Information, 7)
                ' The retry writes its own catalogue rows; its result is passed straight back to
                ' the caller.
                If CopyFileToDevice(fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert, dbCmdInsertFileLink, True, True) Then
                    Return True
                End If
                Return False
            End If
            ' FTP File cannot be created.
        Catch ex_ftp_open As EnterpriseDT.Net.Ftp.FTPException When TypeOf ex_ftp_open Is EnterpriseDT.Net.Ftp.FileTransferException AndAlso ex_ftp_open.Message.Contains("Failed to open")
            ' This is a special catcher for the FileTransferException in combination of the failed to open text.
            If NormalCopy Or UseVSS Then
                ' bereits einmal normal kopiert oder mit VSS kopiert worden => fehlschlag!
                BackupProtocol.AddLog("""" & fileOrigin.fileNamePath & """ wurde aufgrund Problem (" & ex_ftp_open.Message & ") nicht gesichert.", EventLogEntryType.Error, 7)
                ' The retry already ran, so this file is listed and given up.
                _cb_notcopied.Add(New filesnotcopied(ex_ftp_open, fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert))
                Return False
            Else
                ' noch nicht kopiert, VSS ist möglicherweise sinnlos
                BackupProtocol.AddLog("""" & fileOrigin.fileNamePath & """ konnte aufgrund Problem (" & ex_ftp_open.Message & ") nicht kopiert werden. Zweiter Versuch mit Volume Shadow Copy Service.", EventLogEntryType.Information, 7)
                ' The When filter limits this catch to FileTransferException with "Failed to open"
                ' in its text; these get the same single VSS retry as an IOException, and other
                ' FTP errors reach the general catch.
                If CopyFileToDevice(fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert, dbCmdInsertFileLink, True, True) Then
                    Return True
                End If
                Return False
            End If
        Catch ex_ftp_close As EnterpriseDT.Net.Ftp.FTPConnectionClosedException
            ' FTP connection closed? Neu verbinden
            ConnectToFTP()
            ' Erneuter kopiervorgang (ende)
            If CopyFileToDevice(fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert, dbCmdInsertFileLink, NormalCopy, UseVSS) Then
                ' After reconnecting, the call repeats with the same flags, so this retry does not
                ' use up the VSS attempt.
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any other failure lists the file and returns False; the run continues with the next
            ' file.
            BackupProtocol.AddLog("""" & fileOrigin.fileNamePath & """ wurde aufgrund Problem (" & ex.Message & ") nicht gesichert.", EventLogEntryType.Error, 7)
            _cb_notcopied.Add(New filesnotcopied(ex, fileOrigin, File, newVersionID, newVersionDate, dbConn, dbtrans, dbCmdInsert))
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Returns at once when globalFTP exists and is connected. Otherwise it builds a new connection
    ''' with strict return codes and binary transfers, optional protocol logging, connects, enters
    ''' ftpFolder and records the base folder in createdDirectories. All errors are swallowed, so
    ''' callers learn of a failed connection from their next FTP call.
    ''' </summary>
    Private Sub ConnectToFTP()
        Try
            ' An existing but disconnected connection is replaced by a new object.
            If Not globalFTP Is Nothing Then
                If globalFTP.IsConnected Then Exit Sub
            End If

            globalFTP = New FTPConnection
            globalFTP.ServerAddress = Super.DatabaseConfiguration.ftpHost
            globalFTP.ServerPort = Super.DatabaseConfiguration.ftpPort

            If Super.DatabaseConfiguration.ftpCoding = "UTF-8" Then
                globalFTP.CommandEncoding = New UTF8Encoding(False)
            Else
                globalFTP.CommandEncoding = Encoding.GetEncoding(Super.DatabaseConfiguration.ftpCoding)
            End If

            globalFTP.UserName = Super.DatabaseConfiguration.ftpUser
            globalFTP.Password = Super.DatabaseConfiguration.ftpPass
            ' Strict return codes make unexpected server replies raise exceptions; binary mode
            ' keeps zip and encrypted bodies byte-exact.
            globalFTP.StrictReturnCodes = True
            globalFTP.TransferType = FTPTransferType.BINARY
            ' LogFile and LogLevel are set on the FTPConnection type, so once enabled they apply
            ' to every connection in the process, including private ones.
            If Super.FTPLogging Then
                FTPConnection.LogFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welnomex\Backup Service Home 3\FTP.log"
                FTPConnection.LogLevel = 10
            End If
            globalFTP.Connect()
            ' The two-argument ConvertSlashesFTP is not needed here because globalFTP is connected
            ' and supplies the parser.
            globalFTP.ChangeWorkingDirectory(ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder))


            ' The base folder is cached with a trailing separator, e.g. "base/" on a Unix-style
            ' server.
            Dim ftpBaseFolder As String = Super.DatabaseConfiguration.ftpFolder
            If Not ftpBaseFolder.EndsWith("\") And Not ftpBaseFolder.EndsWith("/") Then ftpBaseFolder &= "\"
            If Not createdDirectories.Contains(ConvertSlashesFTP(ftpBaseFolder)) Then createdDirectories.Add(ConvertSlashesFTP(ftpBaseFolder))

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Strips one trailing separator, skips the call when ServerDirectory already equals the path
    ''' by exact string comparison, and swallows all errors.
    ''' </summary>
    Private Sub ChangeWorkingDirectory(Dir As String)
        Try
            If Dir.EndsWith("/") Or Dir.EndsWith("\") Then
                Dir = Left(Dir, Dir.Length - 1)
            End If
            ' Avoids a round trip for consecutive files in the same folder.
            If globalFTP.ServerDirectory = Dir Then Exit Sub
            globalFTP.ChangeWorkingDirectory(Dir)
        Catch ex As Exception
            'Das Problem wird später ausgelöst
        End Try
    End Sub
    ''' <summary>
    ''' Unix-style listing parsers get "/", every other parser gets "\"; doubled separators are then
    ''' collapsed in one pass. Example on a Unix server: "base\V//N" becomes "base/V/N".
    ''' </summary>
    Private Function ConvertSlashesFTP(Path As String, Parser As FTPFileParser) As String
        If TypeOf Parser Is UnixFileParser OrElse TypeOf Parser Is UnixFileParser2 Then
            'unix
            Path = Path.Replace("\", "/")
        Else
            'Win
            Path = Path.Replace("/", "\")
        End If
        ' A path joined as "a/" & "\N" turns into "a//N" after conversion and is collapsed here to
        ' "a/N".
        Path = Path.Replace("\\", "\")
        Path = Path.Replace("//", "/")
        Return Path
    End Function
    ''' <summary>
    ''' Same conversion using globalFTP's parser; globalFTP has to be non-Nothing, or the call
    ''' throws NullReferenceException.
    ''' </summary>
    Private Function ConvertSlashesFTP(Path As String) As String
        If TypeOf globalFTP.FileInfoParser.FileParser Is UnixFileParser OrElse TypeOf globalFTP.FileInfoParser.FileParser Is UnixFileParser2 Then
            'unix
            Path = Path.Replace("\", "/")
        Else
            'Win
            Path = Path.Replace("/", "\")
        End If
        Path = Path.Replace("\\", "\")
        Path = Path.Replace("//", "/")
        Return Path
    End Function

#End Region

#Region "Sicherungsteil wiederherstellen"
    ''' <summary>
    ''' The _rb_ fields carry the StartRestore arguments to AsyncRestoreBackup, which takes no
    ''' parameters.
    ''' </summary>
    Private _rb_version As String
    Private _rb_file As String
    Private _rb_destination As String
    Private _rb_abort As Boolean = False
    Private _rb_thread As Thread
    Private _rb_result As ResultClass

    ''' <summary>
    ''' Failures of the current restore, shown in frmFileNotCopied when the run ends.
    ''' </summary>
    Private _rb_notcopied As List(Of FilesNotCopied2)

    ''' <summary>
    ''' How an existing target file is handled; the conflict dialog can change it to override or
    ''' dontcopy for the rest of the run, and StartRestore sets it again.
    ''' </summary>
    Public _rb_fileexistsaction As OverrideAction = OverrideAction.ask

    ''' <summary>
    ''' ask shows frmFileOverrides per conflict; override replaces the target; dontcopy keeps it.
    ''' </summary>
    Public Enum OverrideAction
        ask
        override
        dontcopy
    End Enum

    ''' <summary>
    ''' Version is a versionID string placed directly into the SQL text. File is a stored path such
    ''' as "\N\sub\a.txt" for one file or "\N\sub\" for a folder. An empty Destination restores into
    ''' the version's original source folders. There is no running guard as in StartBackup.
    ''' </summary>
    Public Sub StartRestore(ByVal Version As String, ByVal File As String, ByVal Destination As String, ByRef RestoreBackupResult As ResultClass, _
                            Optional ByVal OverrideAction As BackupSystem.OverrideAction = BackupSystem.OverrideAction.ask)
        _rb_version = Version
        _rb_file = File
        _rb_result = RestoreBackupResult
        _rb_destination = Destination
        _rb_abort = False
        _rb_fileexistsaction = OverrideAction

        ' Set before the password check, so a thrown check still leaves the action set on the
        ' result object.
        Me._rb_result._action = ResultClass.Action.dorestore

        _rb_notcopied = New List(Of FilesNotCopied2)

        ' Same check as StartBackup; a Nothing password becomes the same "password required"
        ' exception.
        Try
            If Super.DatabaseConfiguration.Encrypt = 1 AndAlso GetPassword.Length = 0 Then
                Throw New Exception("Passwort für Verschlüsselung muss angegeben werden.")
            End If
        Catch ex As Exception
            Throw New Exception("Passwort für Verschlüsselung muss angegeben werden.")
        End Try

        ' The thread starts only after the password check passed.
        _rb_thread = New Thread(AddressOf AsyncRestoreBackup)
        _rb_thread.Start()
    End Sub
    Public Sub AbortRestoreBackup()
        _rb_abort = True
    End Sub
    ''' <summary>
    ''' Worker for a restore: checks the medium, builds the query for one file or a whole folder,
    ''' maps each stored path onto a target folder, copies the files, then recreates the recorded
    ''' folders (including empty ones) and shows any failures.
    ''' </summary>
    Public Sub AsyncRestoreBackup()
        Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("de-DE")

        Me._rb_result._status = ResultClass.Status.running
        Me._rb_result._StatusText = "Dateien werden wiederhergestellt..."

        BackupProtocol.AddLog("Wiederherstellung wurde gestartet" & vbCrLf & "Wiederherstellungsparameter: " & _rb_file & vbCrLf & _
                              "Version: " & _rb_version, EventLogEntryType.Information, 9)

        ' Pruefen, ob Backup Medium vorhanden
        Try
            ' Uses a private FTP connection for the check; the copies below open globalFTP through
            ' ConnectToFTP.
            If Not CheckMedium() Then
                _rb_result._status = ResultClass.Status.failed
                _rb_result._error = 1
                BackupProtocol.AddLog("Wiederherstellung abgebrochen, da Medium nicht verfügbar", EventLogEntryType.Error, 2)
                Exit Sub
            End If
        Catch ex1 As PreventOldBackupException
            _rb_result._status = ResultClass.Status.failed
            _rb_result._error = 1
            BackupProtocol.AddLog("Wiederherstellung wurde abgebrochen, da Medium eine neuere Datensicherung enthält", EventLogEntryType.Error, 2)
            Exit Sub
        End Try

        ' Dateiliste mit Rewrite-Option erstellen und zählen
        Dim dbAnz As Integer = 0
        ' A non-empty Destination replaces the source folders as the single target root.
        Dim FolderFilter As String = _rb_destination
        Dim SQL As String = ""
        Dim SQLFileName As String = ""
        Dim SQLFilePath As String = ""

        ' A non-empty name part means a single file. Example: "\N\sub\a.txt" gives name "a.txt"
        ' and path "\N\sub\". A folder has to end with "\" to be recognised: "\N\sub" would be
        ' looked up as a file "sub" in "\N\".
        If Not Trim(Path.GetFileName(_rb_file)) = "" Then
            ' es wird NICHT der ganze Ordner sondern nur ein File wiederhergestellt
            Dim fileName As String = Path.GetFileName(_rb_file)
            ' Replace removes every occurrence of "\" & name, not just the last one.
            Dim FilePath As String = _rb_file.Replace("\" & fileName, "")
            If Not FilePath.EndsWith("\") Then FilePath &= "\"
            ' LIKE is used with the exact name and path, so "_" and "%" in them act as wildcards;
            ' LIMIT 1 takes the first match.
            SQL = "SELECT fileversiontable.*, filetable.*, versiontable.versionDate FROM filetable, fileversiontable, versiontable, filelink WHERE " & _
                  "filelink.fileversionID = fileversiontable.fileversionID AND " & _
                  "filelink.versionID = " & _rb_version & " AND " & _
                  "fileversiontable.filePackage = versiontable.versionID AND " & _
                  "filetable.fileName LIKE @fileName AND " & _
                  "filetable.filePath LIKE @filePath AND " & _
                  "fileversiontable.fileID = filetable.fileID LIMIT 1"
            SQLFileName = fileName
            SQLFilePath = FilePath
            ' A single file is counted as 1 without querying, and the bar runs in marquee mode.
            dbAnz = 1
            Me._rb_result._pbMarqee = True
        Else
            ' ganzer ordner wird sichergestellt. Level check by abschließendes \ am Ende
            If Not _rb_file.EndsWith("\") Then _rb_file &= "\"
            ' A separate connection only for the count, closed before the copy query opens its
            ' own.
            Using dbConnCount As SQLiteConnection = Super.GetDatabaseConnection
                dbConnCount.Open()
                Using dbCmdCount As New SQLiteCommand("SELECT COUNT(*) FROM filetable, fileversiontable, filelink WHERE " & _
                                           "filelink.fileversionID = fileversiontable.fileversionID AND " & _
                                           "fileversiontable.fileID = filetable.fileID AND " & _
                                           "filelink.versionID = " & _rb_version & " AND " & _
                                           "filetable.filePath LIKE @filePath", dbConnCount)
                    ' The prefix pattern "<folder>%" includes every subfolder, e.g. "\N\sub\%"
                    ' also matches "\N\sub\deep\".
                    dbCmdCount.Parameters.AddWithValue("filePath", _rb_file & "%")
                    dbAnz = CInt(dbCmdCount.ExecuteScalar)
                End Using
            End Using
            ' versionDate comes from the version in filePackage, the one that physically holds the
            ' body, which can be older than _rb_version for files that were only linked.
            SQL = "SELECT filetable.*, versiontable.versionDate, fileversiontable.* " & _
                  "FROM filetable, versiontable, fileversiontable, filelink " & _
                  "WHERE filelink.fileversionID = fileversiontable.fileversionID AND " & _
                  "fileversiontable.fileID = filetable.fileID AND " & _
                  "filePackage = versiontable.versionID AND " & _
                  "filelink.versionID = " & _rb_version & " AND " & _
                  "filePath LIKE @filePath"
            ' Same prefix pattern as the count, so the progress maximum matches the rows read.
            SQLFilePath = _rb_file & "%"
        End If

        Dim SourceFolders As New List(Of String)
        ' The version's own source list is preferred; versions stored without one fall back to the
        ' current configuration.
        If FolderFilter = "" Then
            Dim arrSources As String = Super.DatabaseSystem.GetVersionByID(_rb_version).vSources
            ' An empty versionSources falls back to the currently configured SourceFolder.
            If arrSources.Equals("") Then arrSources = Super.DatabaseConfiguration.SourceFolder
            For Each strSources In arrSources.Split("|")
                SourceFolders.Add(strSources)
            Next
        Else
            SourceFolders.Add(FolderFilter)
        End If


        BackupProtocol.AddLog("Dateien, die wiederhergestellt werden sollen: " & dbAnz, EventLogEntryType.Information, 10)

        ' For a single file the maximum stays 1 whether or not the lookup finds a row.
        Me._rb_result._pbTotalMax = dbAnz

        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
            dbConn.Open()
            Using dbCmd As New SQLiteCommand(SQL, dbConn)
                ' The fileName parameter is added only for a single file, because only that query
                ' contains it.
                If SQLFileName <> "" Then dbCmd.Parameters.AddWithValue("fileName", SQLFileName)
                dbCmd.Parameters.AddWithValue("filePath", SQLFilePath)
                Using dbReader As SQLiteDataReader = dbCmd.ExecuteReader
                    While dbReader.Read
                        _rb_result._pbTotal += 1
                        ' Shows the stored path, not the target path.
                        _rb_result._SourceFile = dbReader("filePath").ToString & dbReader("fileName").ToString

                        Dim strPath As String = dbReader("filePath").ToString
                        ' With several sources the root name in the stored path selects the
                        ' source. Example: sources "C:\A|D:\B" whose names are NA and NB; stored
                        ' "\NB\x\" finds "\NB\" at position 1 and Substring(1 + 2 + 1) yields
                        ' "x\", giving "D:\B\x\". A path matching no source keeps its stored form.
                        If SourceFolders.Count > 1 Then
                            ' mehrere vorhanden, änderung filter zu ersetzen
                            For Each strSource In SourceFolders
                                If strPath.StartsWith("\" & BackupHelpClass.getRealDirectoryName(strSource) & "\") Then
                                    Dim val As Integer = InStr(strPath, "\" & BackupHelpClass.getRealDirectoryName(strSource) & "\", CompareMethod.Text)
                                    ' val is 1-based while Substring is 0-based, so val + name
                                    ' length + 1 lands just after the second backslash.
                                    strPath = strSource & "\" & strPath.Substring(val + BackupHelpClass.getRealDirectoryName(strSource).Length + 1)
                                    Exit For
                                End If
                            Next
                        Else
                            ' With one target the first path segment, the root name, is dropped.
                            ' Example: "\N\x\y\" with target "E:\Restore" gives "E:\Restore\x\y\".
                            strPath = Mid(strPath, InStr(2, strPath, "\", CompareMethod.Text) + 1)
                            strPath = SourceFolders(0) & "\" & strPath
                        End If
                        ' The target folder ends with "\" because CopyFileFromDevice appends the
                        ' file name directly.
                        If Not strPath.EndsWith("\") Then strPath &= "\"
                        Try
                            ' Errors are ignored here; a folder that could not be created shows up
                            ' as a failed copy.
                            IO.Directory.CreateDirectory(strPath)
                        Catch ex As Exception

                        End Try

                        ' Gets the reader at its current row and reads every column it needs from
                        ' it.
                        CopyFileFromDevice(dbReader, strPath)
                    End While
                End Using
            End Using
        End Using


        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
            dbConn.Open()
            ' Second pass: the folders recorded for the version under the requested path are
            ' recreated, which brings back empty folders; the path mapping is the same as for
            ' files.
            Using dbcmd As New SQLiteCommand("SELECT folder FROM foldertable, folderlink WHERE foldertable.id = folderlink.folderid AND folderlink.versionid = " & _rb_version & " AND foldertable.folder LIKE @folder", dbConn)
                ' For a single-file request the pattern starts with the file's path plus name, so
                ' normally no folder matches.
                dbcmd.Parameters.AddWithValue("folder", _rb_file & "%")
                Using reader As SQLiteDataReader = dbcmd.ExecuteReader
                    While reader.Read
                        Dim strPath As String = reader("folder").ToString
                        If SourceFolders.Count > 1 Then
                            ' mehrere vorhanden, änderung filter zu ersetzen
                            For Each strSource In SourceFolders
                                If strPath.StartsWith("\" & BackupHelpClass.getRealDirectoryName(strSource) & "\") Then
                                    Dim val As Integer = InStr(strPath, "\" & BackupHelpClass.getRealDirectoryName(strSource) & "\", CompareMethod.Text)
                                    strPath = strSource & "\" & strPath.Substring(val + BackupHelpClass.getRealDirectoryName(strSource).Length + 1)
                                    Exit For
                                End If
                            Next
                        Else
                            strPath = Mid(strPath, InStr(2, strPath, "\", CompareMethod.Text) + 1)
                            strPath = SourceFolders(0) & "\" & strPath
                        End If
                        If Not strPath.EndsWith("\") Then strPath &= "\"
                        Try
                            IO.Directory.CreateDirectory(strPath)
                        Catch ex As Exception

                        End Try
                    End While
                End Using
            End Using
        End Using

        'Backup und Destination verbindung beenden
        If Not globalFTP Is Nothing Then
            Try
                ' Ends the connection opened for FTP copies; errors from an already closed
                ' connection are ignored.
                globalFTP.Dispose()
            Catch ex As Exception
                'Verbindung bereits getrennt
            End Try
        End If

        ' The dialog is modal and opens on this worker thread; the list is cleared before it is
        ' shown.
        If _rb_notcopied.Count > 0 Then
            Using ncFrm As New frmFileNotCopied()
                For Each notCopiedFile In _rb_notcopied
                    Dim Entry As New ListViewItem
                    Entry.Text = notCopiedFile._File
                    Entry.SubItems.Add(notCopiedFile._Exception.Message)
                    Entry.Tag = notCopiedFile
                    ncFrm.lvFiles.Items.Add(Entry)
                Next
                ' Cleared before ShowDialog; the dialog items keep their entries through their
                ' Tag.
                _rb_notcopied.Clear()
                ncFrm.ShowDialog()
            End Using
        End If

        BackupProtocol.AddLog("Wiederherstellung abgeschlossen", EventLogEntryType.Information, 7)

        ' Set to stopped even when files failed; failures are visible only in the dialog and the
        ' protocol.
        Me._rb_result._status = ResultClass.Status.stopped

    End Sub

    ''' <summary>
    ''' Maps a stored folder key onto the real source folder of a version. Example: "N\x" becomes
    ''' "\N\x\", matches source "C:\A" with name N and gives "C:\A\x\", which is returned as
    ''' "C:\A\x". Without a matching source, the normalised key is returned without its trailing
    ''' "\".
    ''' </summary>
    Public Function getFullRestoreFolder(folder As String, versionID As String) As String
        Dim SourceFolders As New List(Of String)
        If Not folder.StartsWith("\") Then folder = "\" & folder
        If Not folder.EndsWith("\") Then folder &= "\"
        Dim arrSources As String = Super.DatabaseSystem.GetVersionByID(versionID).vSources
        If arrSources.Equals("") Then arrSources = Super.DatabaseConfiguration.SourceFolder
        For Each strSource As String In arrSources.Split("|")
            SourceFolders.Add(strSource)
        Next

        ' änderung filter zu ersetzen
        For Each strSource As String In SourceFolders
            ' The first source whose name matches wins.
            If folder.StartsWith("\" & BackupHelpClass.getRealDirectoryName(strSource) & "\") Then
                Dim val As Integer = InStr(folder, "\" & BackupHelpClass.getRealDirectoryName(strSource) & "\", CompareMethod.Text)
                folder = strSource & "\" & folder.Substring(val + BackupHelpClass.getRealDirectoryName(strSource).Length + 1)
                Exit For
            End If
        Next
        ' Joining a source ending in "\", such as "D:\", with "\" would double the separator,
        ' which is collapsed here.
        folder = folder.Replace("\\", "\")
        If folder.EndsWith("\") Then folder = folder.Substring(0, folder.Length - 1)
        Return folder
    End Function

    ''' <summary>
    ''' Picks the unit by steps of 1024 and formats with two decimals in the current culture.
    ''' Example: 500 gives "500.00 Bytes", 1536 gives "1.50 KB" (or "1,50 KB" under de-DE); sizes
    ''' from 1024 GB upward stay in GB.
    ''' </summary>
    Public Function getFileSize(ByVal size As Long) As String
        Dim Result As String
        If size < 1024 Then
            Dim division As Double = size
            Result = division.ToString("n2") & " Bytes"
        Else
            Dim division As Double = size / 1024
            If division < 1024 Then
                Result = division.ToString("n2") & " KB"
            Else

                Dim division2 As Double = size / (1024 * 1024)
                If division2 < 1024 Then
                    Result = division2.ToString("n2") & " MB"
                Else
                    ' Dividing in steps avoids an integer product of 1024³ in the expression.
                    Dim division3 As Double = size / (1024 * 1024) / 1024
                    Result = division3.ToString("n2") & " GB"
                End If
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Restores the row's file into Destination, which has to end with "\" because the name is
    ''' appended directly. Warning False skips the conflict check and overwrites silently. All
    ''' errors are logged and collected in _rb_notcopied when that list exists.
    ''' </summary>
    Public Sub CopyFileFromDevice(ByVal File As SQLiteDataReader, ByVal Destination As String, Optional ByVal Warning As Boolean = True)
        Try
            ' Ermittelt, ob die Datei bereits vorhanden ist. Wenn ja, kann geprüft werden, welcher Nutzer dies überschreiben soll.

            Dim bContinue As Boolean = True

            ' The conflict check needs both Warning and an existing target file.
            If Warning = True And IO.File.Exists(Destination & File("fileName").ToString) Then
                If _rb_fileexistsaction = OverrideAction.ask Then
                    Dim fileOverwrites As New frmFileOverrides
                    fileOverwrites.lblFileName1.Text = File("fileName").ToString
                    fileOverwrites.lblFileName2.Text = fileOverwrites.lblFileName1.Text
                    fileOverwrites.lblFileDateChanged1.Text = "Änderungsdatum: " & File("fileDateModified").ToString
                    fileOverwrites.lblFileDateChanged2.Text = "Änderungsdatum: " & IO.File.GetLastWriteTime(Destination & File("fileName").ToString)
                    fileOverwrites.lblFileSize1.Text = "Größe: " & getFileSize(CLng(File("fileSize").ToString))
                    fileOverwrites.lblFileSize2.Text = "Größe: " & getFileSize(FileLen(Destination & File("fileName").ToString))
                    ' Icons are taken only for local destinations; the second picture shows the
                    ' same icon as the first.
                    If Not Destination.StartsWith("\\") Then
                        fileOverwrites.picIco1.Image = System.Drawing.Icon.ExtractAssociatedIcon(Destination & File("fileName").ToString).ToBitmap
                    End If
                    fileOverwrites.picIco2.Image = fileOverwrites.picIco1.Image
                    ' Cancel skips this file; any other result lets the copy go ahead.
                    If fileOverwrites.ShowDialog = DialogResult.Cancel Then
                        bContinue = False
                    End If

                    ' With "all conflicts" checked, OK remembers override and any other result
                    ' remembers dontcopy for the rest of the run.
                    If fileOverwrites.chkAllConflicts.Checked Then
                        If fileOverwrites.DialogResult = DialogResult.OK Then
                            _rb_fileexistsaction = OverrideAction.override
                        Else
                            _rb_fileexistsaction = OverrideAction.dontcopy
                        End If
                    End If
                    fileOverwrites = Nothing
                Else
                    ' Remembered choice from an earlier dialog or from StartRestore.
                    If _rb_fileexistsaction = OverrideAction.override Then
                        bContinue = True
                    Else
                        bContinue = False
                    End If
                End If
            End If

            If bContinue Then

                ' Schreibschutz aufheben
                BackupHelpClass.RemoveWriteProtection(Destination & File("fileName").ToString)

                Dim SourceFile As String = ""
                ' Long names live under "versionDate\_LONGFILES_\<guid>"; other files under
                ' versionDate plus the stored folder key and name. versionDate is that of the
                ' package holding the body.
                If File("longfilename").ToString <> "" Then
                    SourceFile = Super.DatabaseConfiguration.BackupFolder & "\" & File("versionDate").ToString & "\_LONGFILES_\" & File("longfilename").ToString
                Else
                    SourceFile = Super.DatabaseConfiguration.BackupFolder & "\" & File("versionDate").ToString & File("filePath").ToString & File("fileName").ToString
                End If


                ' Type 1: plain copy with overwrite, then both timestamps are restored from the
                ' catalogue; errors while setting them are ignored.
                If File("fileType").ToString = "1" Then

                    'Normaldatei
                    IO.File.Copy(SourceFile, Destination & File("fileName").ToString, True)
                    Try
                        ' CDate parses the stored date text with this thread's culture, which the
                        ' restore worker sets to de-DE.
                        IO.File.SetCreationTime(Destination & File("fileName").ToString, CDate(File("fileDateCreated").ToString))
                        IO.File.SetLastWriteTime(Destination & File("fileName").ToString, CDate(File("fileDateModified").ToString))
                    Catch

                    End Try

                ElseIf File("fileType").ToString = "2" Then

                    'Komprimiert
                    Dim SourceZip As String = SourceFile & ".zip"
                    ' The archive holds a single entry at index 0. Extraction errors reach the
                    ' outer catch, which lists the file as not restored.
                    Dim zip As ZipFile = ZipFile.Read(SourceZip)
                    ' The archive is disposed in Finally even when extraction fails.
                    Try
                        Using compressedfile As New FileStream(Destination & File("fileName").ToString, FileMode.Create, FileAccess.Write)
                            zip(0).Extract(compressedfile)
                            compressedfile.Flush()
                            compressedfile.Close()
                        End Using
                    Finally
                        zip.Dispose()
                    End Try
                    Try
                        IO.File.SetCreationTime(Destination & File("fileName").ToString, CDate(File("fileDateCreated").ToString))
                        IO.File.SetLastWriteTime(Destination & File("fileName").ToString, CDate(File("fileDateModified").ToString))
                    Catch

                    End Try

                ElseIf File("fileType").ToString = "3" Then

                    'ftp

                    If globalFTP IsNot Nothing Then
                        ' Reconnects the shared connection when needed; ConnectToFTP keeps an
                        ' existing live connection.
                        If Not globalFTP.IsConnected Then
                            ConnectToFTP()
                        End If
                    Else
                        ConnectToFTP()
                    End If

                    ' ftpFolder + "/" + versionDate + "/" + the stored key: "base/V/\N\sub\" is
                    ' normalised by ConvertSlashesFTP, e.g. on a Unix server to "base/V/N/sub/".
                    Dim FilePath As String = Super.DatabaseConfiguration.ftpFolder & "/" & File("versionDate").ToString & "/" & File("filePath").ToString
                    FilePath = ConvertSlashesFTP(FilePath)
                    ChangeWorkingDirectory(FilePath)
                    ' The FTP download target inserts an extra "\" between Destination and the
                    ' name, unlike the local branches.
                    globalFTP.DownloadFile(Destination & "\" & File("fileName").ToString, File("fileName").ToString)
                    Try
                        IO.File.SetCreationTime(Destination & File("fileName").ToString, CDate(File("fileDateCreated").ToString))
                        IO.File.SetLastWriteTime(Destination & File("fileName").ToString, CDate(File("fileDateModified").ToString))
                    Catch

                    End Try

                ElseIf File("fileType").ToString = "4" Then

                    'ftp komprimiert
                    If globalFTP IsNot Nothing Then
                        If Not globalFTP.IsConnected Then
                            ConnectToFTP()
                        End If
                    Else
                        ConnectToFTP()
                    End If

                    Dim FilePath As String = Super.DatabaseConfiguration.ftpFolder & "/" & File("versionDate").ToString & "/" & File("filePath").ToString
                    FilePath = ConvertSlashesFTP(FilePath)
                    ChangeWorkingDirectory(FilePath)

                    ' Temp names follow the original file name plus ".zip", so two restores of
                    ' equally named files share this temp path in turn.
                    Dim zippedfile As String = Path.Combine(Path.GetTempPath(), File("fileName").ToString) & ".zip"

                    globalFTP.DownloadFile(zippedfile, File("fileName").ToString & ".zip")
                    Dim zip As ZipFile = ZipFile.Read(zippedfile)
                    Try
                        Using compressedfile As New FileStream(Destination & File("fileName").ToString, FileMode.Create, FileAccess.Write)
                            zip(0).Extract(compressedfile)
                            compressedfile.Flush()
                            compressedfile.Close()
                        End Using
                    Finally
                        zip.Dispose()
                    End Try

                    Try
                        ' The temp archive is deleted after extraction; deletion failures are
                        ' ignored.
                        IO.File.Delete(zippedfile)
                    Catch ex As Exception
                    End Try
                    Try
                        IO.File.SetCreationTime(Destination & File("fileName").ToString, CDate(File("fileDateCreated").ToString))
                        IO.File.SetLastWriteTime(Destination & File("fileName").ToString, CDate(File("fileDateModified").ToString))
                    Catch

                    End Try

                ElseIf File("fileType").ToString = "5" Then
                    'ftp verschlüsselt
                    If globalFTP IsNot Nothing Then
                        If Not globalFTP.IsConnected Then
                            ConnectToFTP()
                        End If
                    Else
                        ConnectToFTP()
                    End If

                    Dim FilePath As String = Super.DatabaseConfiguration.ftpFolder & "/" & File("versionDate").ToString & "/" & File("filePath").ToString
                    FilePath = ConvertSlashesFTP(FilePath)
                    ChangeWorkingDirectory(FilePath)

                    ' The encrypted body is downloaded to the temp folder, decrypted into the
                    ' destination and then deleted.
                    Dim encryptedfile As String = Path.Combine(Path.GetTempPath(), File("fileName").ToString) & ".enc"

                    globalFTP.DownloadFile(encryptedfile, File("fileName").ToString & ".enc")
                    Dim cryptoclass As New clsCryptography
                    cryptoclass.BitLen = 256
                    ' Decoding uses the current password, so it has to be the one in use when the
                    ' file was backed up.
                    cryptoclass.Decode(encryptedfile, Destination & "\" & File("fileName").ToString, GetPassword, clsCryptography.ALGO.RIJNDAEL, 4096)

                    Try
                        IO.File.Delete(encryptedfile)
                    Catch ex As Exception
                    End Try
                    Try
                        IO.File.SetCreationTime(Destination & File("fileName").ToString, CDate(File("fileDateCreated").ToString))
                        IO.File.SetLastWriteTime(Destination & File("fileName").ToString, CDate(File("fileDateModified").ToString))
                    Catch

                    End Try

                ElseIf File("fileType").ToString = "6" Then
                    'Verschlüsselt normal kopiert
                    Dim cryptoclass As New clsCryptography
                    cryptoclass.BitLen = 256
                    ' Type 6 is decrypted straight from "<source>.enc" on the medium, with no
                    ' temporary copy.
                    cryptoclass.Decode(SourceFile & ".enc", Destination & File("fileName").ToString, GetPassword, clsCryptography.ALGO.RIJNDAEL, 4096)
                    Try
                        IO.File.SetCreationTime(Destination & File("fileName").ToString, CDate(File("fileDateCreated").ToString))
                        IO.File.SetLastWriteTime(Destination & File("fileName").ToString, CDate(File("fileDateModified").ToString))
                    Catch

                    End Try

                End If
                ' The logged path is the stored location on the medium, not the restore target.
                BackupProtocol.AddLog("""" & Super.DatabaseConfiguration.BackupFolder & "\" & File("versionDate").ToString & File("filePath").ToString & File("fileName").ToString & """ wurde erfolgreich wiederhergestellt.", EventLogEntryType.Information, 11)

            End If
        Catch ex As Exception
            BackupProtocol.AddLog("""" & Super.DatabaseConfiguration.BackupFolder & "\" & File("versionDate").ToString & File("filePath").ToString & File("fileName").ToString & """ wurde nicht wiederhergestellt: " & ex.Message, EventLogEntryType.Error, 11)
            ' The entry records the medium path and the destination; a caller without a list, as
            ' after construction, only gets the log entry.
            If _rb_notcopied IsNot Nothing Then _rb_notcopied.Add(New FilesNotCopied2(ex, Super.DatabaseConfiguration.BackupFolder & "\" & File("versionDate").ToString & File("filePath").ToString & File("fileName").ToString, Destination))
        End Try

    End Sub
#End Region

#Region "Sicherungsteil loeschen"
    ''' <summary>
    ''' The _db_ fields carry the StartDelete arguments and result to AsyncDeleteBackup.
    ''' </summary>
    Private _db_version As String
    Private _db_file As String
    Private _db_destination As String
    Private _db_result As ResultClass

    Private _db_abort As Boolean = False
    Private _db_thread As Thread


    ''' <summary>
    ''' Starts removing one version; there is no password check and no running guard.
    ''' </summary>
    Public Sub StartDelete(ByVal Version As String, ByRef DeleteBackupResult As ResultClass)
        _db_version = Version
        _db_result = DeleteBackupResult

        _db_abort = False

        Me._db_result._action = ResultClass.Action.dodelete

        _db_thread = New Thread(AddressOf AsyncDeleteBackup)
        _db_thread.Start()


    End Sub

    ''' <summary>
    ''' Worker for deleting a version: file bodies linked only by this version are deleted from the
    ''' medium and from fileversiontable in one transaction; then links, orphaned names, folder
    ''' links and unused folders are removed, empty version folders are deleted, the version is
    ''' hidden, and the counter and database copy on the medium are updated.
    ''' </summary>
    Public Sub AsyncDeleteBackup()
        Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("de-DE")
        Me._db_result._status = ResultClass.Status.running
        Me._db_result._StatusText = "Datensicherung wird gelöscht..."
        Me._db_result._pbMarqee = True

        BackupProtocol.AddLog("Löschen der Datensicherung wird gestartet" & vbCrLf & "Version:" & _db_version, EventLogEntryType.Information, 12)

        ' Pruefen, ob Backup Medium vorhanden
        Try
            If Not CheckMedium() Then
                _db_result._status = ResultClass.Status.failed
                Exit Sub
            End If
        Catch ex1 As PreventOldBackupException
            _db_result._status = ResultClass.Status.failed
            BackupProtocol.AddLog("Löschen wurde abgebrochen, da Medium eine neuere Datensicherung enthält", EventLogEntryType.Error, 2)
            Exit Sub
        End Try

        'zu löschende Dateien in eine DataTable laden
        Dim dtAll As New DataTable

        'get the table data
        Try
            Using dbConn As SQLiteConnection = Super.GetDatabaseConnection()
                ' Selects the fileversions linked to this version and to no other. Example:
                ' version 5 links fileversion 10 (stored in package 3) and 11 (stored in 5), and
                ' version 6 also links 10; only 11 is deleted. Bodies stored in this version but
                ' still linked by other versions stay on the medium.
                Using daCur As New SQLiteDataAdapter("SELECT b.fileName, b.filePath, c.fileversionid, c.fileType, d.versionDate, c.longfilename FROM filelink a, filetable b, fileversiontable c, versiontable d WHERE a.versionID = " & _db_version & " AND a.fileversionid NOT IN " & _
                "   (SELECT fileversionid FROM filelink WHERE (versionID <> " & _db_version & ")) AND a.fileversionid = c.fileversionid " & _
                "AND c.fileid = b.fileid AND d.versionid = c.filepackage", dbConn)
                    ' The adapter opens and closes the connection by itself.
                    daCur.Fill(dtAll)
                End Using
                dbConn.Close()
            End Using
        Catch ex As Exception
            ' When the query fails, nothing is deleted and the run ends failed.
            _db_result._status = ResultClass.Status.failed
            Exit Sub
        End Try

        Me._db_result._pbMarqee = False
        Me._db_result._pbTotalMax = dtAll.Rows.Count
        BackupProtocol.AddLog(dtAll.Rows.Count & " Dateien zum Löschen ermittelt.", EventLogEntryType.Information, 13)

        ' Alle zu sichernden Dateien löschen

        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
            dbConn.Open()
            Using dbtrans As SQLiteTransaction = dbConn.BeginTransaction
                ' Deletions share one transaction, committed after all rows.
                Dim dbCmdDelete As New SQLiteCommand("DELETE FROM fileversiontable WHERE fileversionid = @id", dbConn, dbtrans)

                ' The id parameter receives the string form of the fileversionid column.
                dbCmdDelete.Parameters.Add("id", DbType.VarNumeric)

                For Each dr As DataRow In dtAll.Rows
                    With dr
                        ' The body is deleted first; the row is deleted even when that failed,
                        ' since the return value is not checked.
                        DeleteFileFromDevice(.Item("fileName").ToString, .Item("filePath").ToString, .Item("longfilename").ToString, .Item("versionDate").ToString, .Item("fileType").ToString)
                    End With
                    Try
                        ' Column index 2 is fileversionid, by the order of the SELECT list.
                        dbCmdDelete.Parameters("id").Value = dr.Item(2).ToString
                        dbCmdDelete.ExecuteNonQuery()
                    Catch ex As Exception

                    End Try
                    Me._db_result._pbTotal += 1
                Next
                ' Committed whatever the outcome per row; failed row deletes were swallowed above.
                dbtrans.Commit()
            End Using
            dbConn.Close()
        End Using

        ' Progress text during the catalogue cleanup that follows.
        Me._db_result._SourceFile = "Datenbankdatei wird aktualisiert..."
        BackupProtocol.AddLog("Ermittelte Dateien gelöscht. Datenbank wird aktualisiert.", EventLogEntryType.Information, 14)

        dtAll.Dispose()



        ' Links, orphaned filetable rows, folder links and unused folders are removed, and the
        ' version is hidden through status 1.
        ' Aus der Datenbank löschen
        Super.ExecuteNonQuery("DELETE FROM filelink WHERE versionID = " & _db_version)
        ' A name row is removed only when no fileversion of any version refers to it any more.
        Super.ExecuteNonQuery("DELETE FROM filetable WHERE fileid NOT IN (SELECT fileid FROM fileversiontable)")
        ' The version row is kept with status 1, so queries that filter on versionStatus = 0 no
        ' longer list it, while GetOldestBackup still can.
        Super.ExecuteNonQuery("UPDATE versiontable SET versionStatus = 1 WHERE versionID = " & _db_version)
        Super.ExecuteNonQuery("DELETE FROM folderlink WHERE versionID = " & _db_version)
        ' Run after the folderlink delete so that folders used only by this version become
        ' unreferenced and are removed.
        Super.ExecuteNonQuery("DELETE FROM foldertable WHERE id NOT IN (SELECT folderid FROM folderlink)")

        'Freier Speicherplatz einlesen
        Try
            If Super.DatabaseConfiguration.MediumType = 3 Then
                ' Free space cannot be read over FTP.
                Super.DatabaseConfiguration.FreeSpace = "0"
            Else
                Super.DatabaseConfiguration.FreeSpace = My.Computer.FileSystem.GetDriveInfo(IO.Path.GetPathRoot(Super.DatabaseConfiguration.BackupFolder)).AvailableFreeSpace.ToString
                Super.DatabaseConfiguration.BackupSize = Super.ExecuteScalar("SELECT SUM(FileSize) FROM fileversiontable")
            End If
        Catch ex As Exception

        End Try

        ' Local media only: every version folder whose package holds no fileversion rows is
        ' deleted recursively, which includes this version's folder once none of its bodies is
        ' still referenced.
        If Not Super.DatabaseConfiguration.MediumType = 3 Then
            'Alle leeren Backup-Verzeichnisse löschen
            Try
                Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
                    dbConn.Open()
                    ' The command object is created inline and is not placed in a Using block.
                    Using reader As SQLiteDataReader = (New SQLiteCommand("SELECT versiondate FROM versiontable WHERE versionid NOT IN (SELECT filepackage FROM fileversiontable)", dbConn)).ExecuteReader
                        While reader.Read

                            Try
                                If IO.Directory.Exists(Super.DatabaseConfiguration.BackupFolder & "\" & reader("versiondate").ToString) Then
                                    ' Folders that cannot be deleted are skipped without a log
                                    ' entry.
                                    IO.Directory.Delete(Super.DatabaseConfiguration.BackupFolder & "\" & reader("versiondate").ToString, True)
                                End If
                            Catch ex As Exception
                                'Incase tjere is a subfolder or file inside the folder
                            End Try
                        End While
                        reader.Close()
                    End Using
                    dbConn.Close()
                End Using
            Catch ex As Exception

            End Try
        End If


        ' Datenbank kopieren und Einstellungen ändern
        Dim VersionNumber As Integer = 0
        ' Same counter rule as after a backup: the value goes up by one and is written to the
        ' medium, so older catalogue copies are refused afterwards.
        Integer.TryParse(Super.DatabaseConfiguration.OldBackupPrevent, VersionNumber)
        Super.DatabaseConfiguration.OldBackupPrevent = VersionNumber + 1

        'Verbindungen beenden
        SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' The database copy follows the counter, so the medium holds both the new counter and the
        ' matching catalogue.
        Try
            If Super.DatabaseConfiguration.MediumType = 3 Then
                ConnectToFTP()
                globalFTP.ChangeWorkingDirectory(ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder))
                File.WriteAllText(Path.GetTempPath & "\backup.bshv", Super.DatabaseConfiguration.OldBackupPrevent)
                globalFTP.UploadFile(Path.GetTempPath & "\backup.bshv", "backup.bshv")
                globalFTP.UploadFile(Super.DatabaseFile, "backup.bshdb")
            Else
                File.WriteAllText(Super.DatabaseConfiguration.BackupFolder & "\backup.bshv", Super.DatabaseConfiguration.OldBackupPrevent)
                File.Copy(Super.DatabaseFile, Super.DatabaseConfiguration.BackupFolder & "\backup.bshdb", True)
            End If
        Catch ex As Exception
            ' Unlike the backup run, a failed copy here only logs; the status is still set to
            ' stopped.
            BackupProtocol.AddLog("Die Datenbankdatei konnte nicht kopiert werden. " & ex.Message, EventLogEntryType.Error, 6000)
        End Try

        If globalFTP IsNot Nothing Then
            Try
                globalFTP.Dispose()
            Catch ex As Exception
                'Keine ftp-Verbindung vorhanden
            End Try
        End If

        BackupProtocol.AddLog("Löschung wurde abgeschlossen", EventLogEntryType.Information, 7)
        Me._db_result._status = ResultClass.Status.stopped
    End Sub

    ''' <summary>
    ''' Deletes one body from the medium by type. Returns False and logs 15 on any error, True
    ''' otherwise, including when a local type 2 or 6 body no longer exists.
    ''' </summary>
    Private Function DeleteFileFromDevice(ByVal FileName As String, ByVal FilePath As String, ByVal FileLongName As String, ByVal VersionDate As String, ByVal DataType As String) As Boolean
        Try
            Dim FileNameFull As String
            ' Only local types can have a long name; their body sits under "_LONGFILES_\<guid>"
            ' plus the type's suffix.
            If (DataType = "1" Or DataType = "2" Or DataType = "6") And FileLongName <> "" Then
                ' lange Datei
                FileNameFull = Super.DatabaseConfiguration.BackupFolder & "\" & VersionDate & "\_LONGFILES_\" & FileLongName
            Else
                FileNameFull = Super.DatabaseConfiguration.BackupFolder & "\" & VersionDate & FilePath
                ' Adds the separator only when the stored folder key does not already end with
                ' one.
                If FileNameFull.EndsWith("\") Then FileNameFull += FileName Else FileNameFull = FileNameFull & "\" & FileName
            End If

            ' _db_result takes precedence whenever an earlier StartDelete has set it, so progress
            ' text then goes to that object even during a single-file delete.
            If _db_result IsNot Nothing Then
                _db_result._SourceFile = FileNameFull
            ElseIf _dsb_result IsNot Nothing Then
                _dsb_result._SourceFile = FileNameFull
            End If
            If DataType = "1" Then
                ' For a type 1 body that does not exist, SetAttributes throws, so the call logs
                ' and returns False.
                IO.File.SetAttributes(FileNameFull, IO.FileAttributes.Normal)
                If IO.File.Exists(FileNameFull) Then IO.File.Delete(FileNameFull)

            ElseIf DataType = "2" Then
                ' Type 2 removes "<path>.zip", and type 6 below removes "<path>.enc".
                If IO.File.Exists(FileNameFull & ".zip") Then IO.File.Delete(FileNameFull & ".zip")
            ElseIf DataType = "3" Then
                'ftp löschung
                If globalFTP IsNot Nothing Then
                    If Not globalFTP.IsConnected Then
                        ConnectToFTP()
                    End If
                Else
                    ConnectToFTP()
                End If

                ' Builds the same remote folder as the upload and enters it before deleting the
                ' file by name.
                Dim FTPFilePath As String = Super.DatabaseConfiguration.ftpFolder & "/" & VersionDate & "/" & FilePath
                FTPFilePath = ConvertSlashesFTP(FTPFilePath)
                ChangeWorkingDirectory(FTPFilePath)

                ' The FTP delete throws when the file is not there, which is logged and returned
                ' as False.
                globalFTP.DeleteFile(FileName)
                Try
                    ' Removing the folder succeeds only once it is empty; the failure while other
                    ' files remain is ignored.
                    globalFTP.DeleteDirectory(FTPFilePath)
                Catch ex As Exception
                    'Geht nicht löschen und Issue egal
                End Try
            ElseIf DataType = "4" Then
                'ftp zip löschung
                If globalFTP IsNot Nothing Then
                    If Not globalFTP.IsConnected Then
                        ConnectToFTP()
                    End If
                Else
                    ConnectToFTP()
                End If

                Dim FTPFilePath As String = Super.DatabaseConfiguration.ftpFolder & "/" & VersionDate & "/" & FilePath
                FTPFilePath = ConvertSlashesFTP(FTPFilePath)
                ChangeWorkingDirectory(FTPFilePath)

                globalFTP.DeleteFile(FileName & ".zip")
                Try
                    globalFTP.DeleteDirectory(FTPFilePath)
                Catch ex As Exception
                    'Geht nicht löschen und Issue egal
                End Try
            ElseIf DataType = "5" Then
                'ftp enc löschung
                If globalFTP IsNot Nothing Then
                    If Not globalFTP.IsConnected Then
                        ConnectToFTP()
                    End If
                Else
                    ConnectToFTP()
                End If

                Dim FTPFilePath As String = Super.DatabaseConfiguration.ftpFolder & "/" & VersionDate & "/" & FilePath
                FTPFilePath = ConvertSlashesFTP(FTPFilePath)
                ChangeWorkingDirectory(FTPFilePath)

                globalFTP.DeleteFile(FileName & ".enc")
                Try
                    globalFTP.DeleteDirectory(FTPFilePath)
                Catch ex As Exception
                    'Geht nicht löschen und Issue egal
                End Try
            ElseIf DataType = "6" Then
                If IO.File.Exists(FileNameFull & ".enc") Then IO.File.Delete(FileNameFull & ".enc")
            End If
            Return True
        Catch ex As Exception
            ' The log shows the stored folder key and name, not the full medium path.
            BackupProtocol.AddLog("""" & FilePath & "\" & FileName & """ wurde nicht gelöscht: " & ex.Message, EventLogEntryType.Error, 15)
            Return False
        End Try
    End Function
#End Region

#Region "Sicherungsteil Einzelteil loeschen"
    ''' <summary>
    ''' _dsb_result is also read by DeleteFileFromDevice when no _db_result is set.
    ''' </summary>
    Private _dsb_result As ResultClass
    Private _dsb_thread As Thread

    ''' <summary>
    ''' With both filters the file is matched exactly by name and folder key. Otherwise only
    ''' PathFilter is used, as a LIKE pattern, e.g. "\N\sub\%" selects every file under that folder;
    ''' a file filter given without a path matches only rows whose path equals the empty pattern.
    ''' </summary>
    Public Sub StartDeleteSingle(ByVal FileFilter As String, ByVal PathFilter As String, ByRef DeleteSingleFileFolderResult As ResultClass)
        _dsb_result = DeleteSingleFileFolderResult

        _dsb_result._action = ResultClass.Action.dodelete

        ' The lambda captures both filters, so no fields are needed to pass them to the thread.
        _dsb_thread = New Thread(Sub()
                                     AsyncDeleteSingleFileFolderBackup(FileFilter, PathFilter)
                                 End Sub)
        _dsb_thread.Start()
    End Sub

    ''' <summary>
    ''' Removes the selected files from every version: all their stored bodies are deleted from the
    ''' medium, then their links, fileversion rows and name rows.
    ''' </summary>
    Private Sub AsyncDeleteSingleFileFolderBackup(FileFilter As String, PathFilter As String)
        Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("de-DE")
        Me._dsb_result._status = ResultClass.Status.running
        Me._dsb_result._StatusText = "Einzelne Dateien aus Sicherung löschen..."
        Me._dsb_result._pbMarqee = True

        BackupProtocol.AddLog("Löschen einer Datei/Ordner aus der Datensicherung wird gestartet" & vbCrLf & "Datei:" & FileFilter & "; Ordner:" & PathFilter, EventLogEntryType.Information, 20)

        ' Pruefen, ob Backup Medium vorhanden
        Try
            If Not CheckMedium() Then
                _dsb_result._status = ResultClass.Status.failed
                Exit Sub
            End If
        Catch ex1 As PreventOldBackupException
            _dsb_result._status = ResultClass.Status.failed
            BackupProtocol.AddLog("Löschen wurde abgebrochen, da Medium eine neuere Datensicherung enthält", EventLogEntryType.Error, 2)
            Exit Sub
        End Try

        ' neue Basismethode
        Dim ids As New List(Of Integer)
        Dim failedDeletion As New List(Of Integer)
        'Nach Dateien suchen
        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection()
            dbConn.Open()

            Using dbCmd As New SQLiteCommand(dbConn)
                ' String.IsNullOrEmpty treats Nothing and "" alike for both filters.
                If Not String.IsNullOrEmpty(FileFilter) And Not String.IsNullOrEmpty(PathFilter) Then
                    dbCmd.CommandText = "SELECT ft.fileID FROM fileTable AS ft WHERE fileName = @fileName AND filePath = @filePath"
                    dbCmd.Parameters.AddWithValue("fileName", FileFilter)
                    dbCmd.Parameters.AddWithValue("filePath", PathFilter)
                Else
                    dbCmd.CommandText = "SELECT ft.fileID FROM fileTable AS ft WHERE filePath LIKE @filePath"
                    dbCmd.Parameters.AddWithValue("filePath", PathFilter)
                End If
                Using dbReader As SQLiteDataReader = dbCmd.ExecuteReader()
                    While dbReader.Read
                        ' Only file ids are collected here; the bodies are looked up per id below.
                        ids.Add(dbReader.GetInt32(0))
                    End While
                End Using
            End Using

            Me._dsb_result._pbMarqee = False
            Me._dsb_result._pbTotalMax = ids.Count
            BackupProtocol.AddLog(ids.Count & " Dateien zum Löschen ermittelt.", EventLogEntryType.Information, 13)

            ' Each id covers every stored version of the file in every package, so the file
            ' vanishes from the whole history, not only from one version.
            For Each id As Integer In ids
                ' One row per stored body, each with the versionDate of the package that holds it.
                Using dbCmd As New SQLiteCommand("SELECT * FROM fileVersionTable AS fvt " & _
                                                 "INNER JOIN fileTable AS ft ON " & _
                                                 "  ft.fileID = fvt.fileID " & _
                                                 "INNER JOIN versionTable AS vt ON " & _
                                                 "  fvt.filePackage = vt.versionID " & _
                                                 "WHERE fvt.fileID = @fileId", _
                                                 dbConn)
                    dbCmd.Parameters.AddWithValue("fileId", id)
                    Using dbReader As SQLiteDataReader = dbCmd.ExecuteReader
                        While dbReader.Read
                            Me._dsb_result._SourceFile = dbReader("filePath").ToString & dbReader("fileName").ToString
                            Dim DeleteFileSuccess As Boolean = DeleteFileFromDevice(dbReader("fileName").ToString, dbReader("filePath").ToString, dbReader("longfilename").ToString, dbReader("versionDate").ToString, dbReader("fileType").ToString)
                            If Not DeleteFileSuccess Then
                                ' Failed body deletes are counted only to set the final status.
                                failedDeletion.Add(CInt(dbReader("fileversionid")))
                            End If
                        End While
                    End Using
                End Using
                Me._dsb_result._pbTotal += 1
            Next

            ' The catalogue rows go even when a body could not be deleted. There is no transaction
            ' here, so each statement takes effect on its own.
            Dim dbDeleteFileLink As New SQLiteCommand("DELETE FROM fileLink WHERE fileversionid IN (SELECT fileversionid FROM fileversiontable AS fvt WHERE fvt.fileID = @fileId)", dbConn)
            dbDeleteFileLink.Parameters.Add("fileId", DbType.Int32)
            Dim dbDeleteFileVersionTable As New SQLiteCommand("DELETE FROM fileversiontable WHERE fileID = @fileId", dbConn)
            dbDeleteFileVersionTable.Parameters.Add("fileId", DbType.Int32)
            Dim dbDeleteFileTable As New SQLiteCommand("DELETE FROM fileTable WHERE fileID = @fileId", dbConn)
            dbDeleteFileTable.Parameters.Add("fileId", DbType.Int32)
            ' Links are removed first, then fileversion rows, then the name row.
            For Each id As Integer In ids
                dbDeleteFileLink.Parameters("fileId").Value = id
                dbDeleteFileLink.ExecuteNonQuery()

                dbDeleteFileVersionTable.Parameters("fileId").Value = id
                dbDeleteFileVersionTable.ExecuteNonQuery()

                dbDeleteFileTable.Parameters("fileId").Value = id
                dbDeleteFileTable.ExecuteNonQuery()
            Next
        End Using

        'Freier Speicherplatz einlesen
        Try
            If Super.DatabaseConfiguration.MediumType = 3 Then
                Super.DatabaseConfiguration.FreeSpace = "0"
            Else
                Super.DatabaseConfiguration.FreeSpace = My.Computer.FileSystem.GetDriveInfo(IO.Path.GetPathRoot(Super.DatabaseConfiguration.BackupFolder)).AvailableFreeSpace.ToString
                Super.DatabaseConfiguration.BackupSize = Super.ExecuteScalar("SELECT SUM(FileSize) FROM fileversiontable")
            End If
        Catch ex As Exception

        End Try

        ' Datenbank kopieren und Einstellungen ändern
        Dim VersionNumber As Integer = 0
        Integer.TryParse(Super.DatabaseConfiguration.OldBackupPrevent, VersionNumber)
        Super.DatabaseConfiguration.OldBackupPrevent = VersionNumber + 1

        'Verbindungen beenden
        SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Try
            If Super.DatabaseConfiguration.MediumType = 3 Then
                ConnectToFTP()
                globalFTP.ChangeWorkingDirectory(ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder))
                File.WriteAllText(Path.GetTempPath & "\backup.bshv", Super.DatabaseConfiguration.OldBackupPrevent)
                globalFTP.UploadFile(Path.GetTempPath & "\backup.bshv", "backup.bshv")
                globalFTP.UploadFile(Super.DatabaseFile, "backup.bshdb")
            Else
                File.WriteAllText(Super.DatabaseConfiguration.BackupFolder & "\backup.bshv", Super.DatabaseConfiguration.OldBackupPrevent)
                File.Copy(Super.DatabaseFile, Super.DatabaseConfiguration.BackupFolder & "\backup.bshdb", True)
            End If
        Catch ex As Exception
            BackupProtocol.AddLog("Die Datenbankdatei konnte nicht kopiert werden. " & ex.Message, EventLogEntryType.Error, 6000)
        End Try

        If globalFTP IsNot Nothing Then
            Try
                globalFTP.Dispose()
            Catch ex As Exception
                'Keine ftp-Verbindung vorhanden
            End Try
        End If

        BackupProtocol.AddLog("Löschung wurde abgeschlossen", EventLogEntryType.Information, 7)
        ' Any failed body delete marks the run failed, although the catalogue rows are already
        ' gone.
        If failedDeletion.Count > 0 Then
            Me._dsb_result._status = ResultClass.Status.failed
        Else
            Me._dsb_result._status = ResultClass.Status.stopped
        End If
    End Sub
#End Region

#Region "Sicherung Eigenschaften editieren"
    Private _eb_abort As Boolean = False
    Private _eb_thread As Thread
    Private _eb_result As ResultClass

    ''' <summary>
    ''' Starts the decryption worker; no medium or password check happens before the thread starts.
    ''' </summary>
    Public Sub StartEdit(ByRef EditBackupResult As ResultClass)
        _eb_result = EditBackupResult
        _eb_abort = False

        Me._eb_result._action = ResultClass.Action.dochange

        _eb_thread = New Thread(AddressOf AsyncEditBackup)
        _eb_thread.Start()
    End Sub

    ''' <summary>
    ''' Types 5 and 6 are decrypted in place and become types 3 and 1. Afterwards Encrypt is 0 and
    ''' the stored hash is cleared, unless a file failed (_endswitherrors).
    ''' </summary>
    Public Sub AsyncEditBackup()
        ' Same fixed culture as the other workers.
        Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("de-DE")
        Me._eb_result._StatusText = "Datensicherung wird geändert..."
        Me._eb_result._pbMarqee = True

        ' Pruefen, ob Backup Medium vorhanden
        Try
            If Not CheckMedium() Then
                _eb_result._status = ResultClass.Status.failed
                Exit Sub
            End If
        Catch ex1 As PreventOldBackupException
            _eb_result._status = ResultClass.Status.failed
            _eb_result._error = 1
            BackupProtocol.AddLog("Editieren wurde abgebrochen, da Medium eine neuere Datensicherung enthält", EventLogEntryType.Error, 2)
            Exit Sub
        End Try


        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
            dbConn.Open()
            Using dbtrans As SQLiteTransaction = dbConn.BeginTransaction


                ' Joins filelink, so each stored body appears once per version that links it; the
                ' progress maximum counts links, not bodies.
                Dim SQL As String = "FROM filetable a, fileversiontable b, filelink c, versiontable d WHERE(c.fileversionid = b.fileversionid And a.fileid = b.fileid) and d.versionid = b.filepackage"
                ' The count runs through Super on a separate connection while this transaction is
                ' open.
                Dim count As Integer = Integer.Parse(Super.ExecuteScalar("SELECT COUNT(1) " & SQL).ToString)
                Me._eb_result._pbMarqee = False
                Me._eb_result._pbTotalMax = count

                Dim reader As SQLiteDataReader
                Try
                    ' The reader runs inside the transaction, so the type updates of
                    ' EditFileFromDevice join the same commit.
                    reader = New SQLiteCommand("SELECT * " & SQL, dbConn, dbtrans).ExecuteReader
                Catch ex As Exception
                    ' When the reader cannot be created, the transaction is committed with no
                    ' changes and encryption stays on.
                    Me._eb_result._endswitherrors = True
                    GoTo cancel
                End Try

                While reader.Read
                    With reader
                        ' Built as for restore; EditFileFromDevice uses it only for type 6.
                        Dim fullPath As String = Super.DatabaseConfiguration.BackupFolder & "\" & .Item("versionDate").ToString & .Item("filePath").ToString
                        ' Long names are found under _LONGFILES_, and the decrypted file keeps
                        ' that GUID name.
                        If .Item("longfilename").ToString <> "" Then
                            fullPath = Super.DatabaseConfiguration.BackupFolder & "\" & .Item("versionDate").ToString & "\_LONGFILES_\" & .Item("longfilename").ToString
                        ElseIf fullPath.EndsWith("\") Then
                            fullPath &= .Item("fileName").ToString
                        Else
                            fullPath = fullPath & "\" & .Item("fileName").ToString
                        End If

                        Me._eb_result._SourceFile = fullPath
                        ' Failures inside are logged and set _endswitherrors; the loop goes on
                        ' with the next row.
                        EditFileFromDevice(fullPath, reader, dbConn, dbtrans)
                        Me._eb_result._pbTotal += 1
                    End With
                End While
cancel:
                ' Committed whatever the per-file outcome, so converted files keep their new type.
                dbtrans.Commit()
            End Using
            dbConn.Close()
        End Using



        ' New backups are written unencrypted from now on, unless a file could not be decrypted.
        If Not Me._eb_result._endswitherrors Then
            Super.DatabaseConfiguration.Encrypt = 0
            Super.DatabaseConfiguration.EncryptPassMD5 = ""
        End If

        'Verbindungen beenden
        SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' The database copy is written without touching the counter in backup.bshv.
        Try
            If Super.DatabaseConfiguration.MediumType = 3 Then
                Dim sFTP As New FTPConnection
                sFTP.ServerAddress = Super.DatabaseConfiguration.ftpHost
                sFTP.ServerPort = Super.DatabaseConfiguration.ftpPort
                sFTP.UserName = Super.DatabaseConfiguration.ftpUser
                sFTP.Password = Super.DatabaseConfiguration.ftpPass

                If Super.DatabaseConfiguration.ftpCoding = "UTF-8" Then
                    sFTP.CommandEncoding = New UTF8Encoding(False)
                Else
                    sFTP.CommandEncoding = Encoding.GetEncoding(Super.DatabaseConfiguration.ftpCoding)
                End If

                sFTP.Connect()
                ' Binary mode is set after Connect on this private connection, before the upload.
                sFTP.TransferType = FTPTransferType.BINARY
                sFTP.ChangeWorkingDirectory(ConvertSlashesFTP(Super.DatabaseConfiguration.ftpFolder, sFTP.FileInfoParser.FileParser))
                sFTP.UploadFile(Super.DatabaseFile, "backup.bshdb")
                sFTP.Dispose()
            Else
                File.Copy(Super.DatabaseFile, Super.DatabaseConfiguration.BackupFolder &
                          "\backup.bshdb", True)
            End If
        Catch ex As Exception
            BackupProtocol.AddLog("Die Datenbankdatei konnte nicht kopiert werden. " &
                                  ex.Message, EventLogEntryType.Error, 6000)
        End Try


        Me._eb_result._status = ResultClass.Status.stopped
    End Sub

    ''' <summary>
    ''' Only types 5 and 6 are changed. A file that fails keeps its type; the error is logged and
    ''' the run ends with errors.
    ''' </summary>
    Private Sub EditFileFromDevice(BackupFileName As String, DatabaseEntry As SQLiteDataReader, dbconn As SQLiteConnection, dbtrans As SQLiteTransaction)
        Try
            ' Types 1 to 4 are already unencrypted and are passed over.
            Dim DatabaseDataType As String = DatabaseEntry.Item("fileType").ToString

            If DatabaseDataType <> "1" AndAlso DatabaseDataType <> "2" AndAlso DatabaseDataType <> "3" AndAlso DatabaseDataType <> "4" Then


                If DatabaseDataType = "5" Then
                    'FTP verschlüsselt zu unverschlüsselt kopiert

                    Dim sFTP As New FTPConnection
                    ' Each type 5 body opens and disposes its own connection.
                    sFTP.ServerAddress = Super.DatabaseConfiguration.ftpHost
                    sFTP.ServerPort = Super.DatabaseConfiguration.ftpPort
                    sFTP.UserName = Super.DatabaseConfiguration.ftpUser
                    sFTP.Password = Super.DatabaseConfiguration.ftpPass

                    If Super.DatabaseConfiguration.ftpCoding = "UTF-8" Then
                        sFTP.CommandEncoding = New UTF8Encoding(False)
                    Else
                        sFTP.CommandEncoding = Encoding.GetEncoding(Super.DatabaseConfiguration.ftpCoding)
                    End If

                    ' Binary mode keeps the decrypted body byte-exact on upload.
                    sFTP.Connect()
                    sFTP.TransferType = FTPTransferType.BINARY
                    ' Same remote folder layout as in the copy and delete routines.
                    Dim FTPFilePath As String = Super.DatabaseConfiguration.ftpFolder & "/" & DatabaseEntry.Item("versionDate").ToString & "/" & DatabaseEntry.Item("filePath").ToString

                    FTPFilePath = ConvertSlashesFTP(FTPFilePath, sFTP.FileInfoParser.FileParser)
                    sFTP.ChangeWorkingDirectory(FTPFilePath)


                    ' The encrypted body is downloaded into the temp folder as "<name>.enc".
                    Dim sourceEncryptedFile As String = Path.GetTempPath() & "\" & DatabaseEntry.Item("fileName").ToString & ".enc"

                    sFTP.DownloadFile(sourceEncryptedFile, DatabaseEntry.Item("fileName").ToString & ".enc")
                    Dim cryptoclass As New clsCryptography
                    cryptoclass.BitLen = 256
                    ' Decrypts next to the download under the plain name, using the current
                    ' password.
                    cryptoclass.Decode(sourceEncryptedFile, Path.GetTempPath() & "\" & DatabaseEntry.Item("fileName").ToString, GetPassword, clsCryptography.ALGO.RIJNDAEL, 4096)
                    File.Delete(sourceEncryptedFile)

                    ' The plain body is uploaded before the .enc file is deleted, so a failure
                    ' between the two leaves both on the server.
                    sFTP.UploadFile(Path.GetTempPath() & "\" & DatabaseEntry.Item("fileName").ToString, DatabaseEntry.Item("fileName").ToString)
                    sFTP.DeleteFile(DatabaseEntry.Item("fileName").ToString & ".enc")
                    sFTP.Dispose()
                    File.Delete(Path.GetTempPath() & "\" & DatabaseEntry.Item("fileName").ToString)
                    ' The type changes to 3 only after the remote files were replaced.
                    Dim dbCmdUpdateFileType As New SQLiteCommand("UPDATE fileversiontable SET fileType = 3 WHERE fileversionid = " & DatabaseEntry.Item("fileversionid").ToString, dbconn, dbtrans)

                    dbCmdUpdateFileType.ExecuteNonQuery()

                ElseIf DatabaseDataType = "6" Then
                    'Verschlüsselt normal kopiert
                    Dim cryptoclass As New clsCryptography
                    cryptoclass.BitLen = 256
                    ' Decrypts next to the .enc file under the plain name, then removes the .enc
                    ' file; the row becomes type 1 with the same longfilename.
                    cryptoclass.Decode(BackupFileName & ".enc", BackupFileName, GetPassword, clsCryptography.ALGO.RIJNDAEL, 4096)
                    File.Delete(BackupFileName & ".enc")

                    ' Restore and delete then look for the body without a suffix.
                    Dim dbCmdUpdateFileType As New SQLiteCommand("UPDATE fileversiontable SET fileType = 1 WHERE fileversionid = " & DatabaseEntry.Item("fileversionid").ToString, dbconn, dbtrans)

                    dbCmdUpdateFileType.ExecuteNonQuery()
                End If
            End If
        Catch ex As Exception
            ' A failure leaves the row's type unchanged and marks the run as ending with errors.
            BackupProtocol.AddLog("""" & BackupFileName & """ wurde nicht entschlüsselt: " & ex.Message, EventLogEntryType.Error, 7)
            Me._eb_result._endswitherrors = True
        End Try
    End Sub

#End Region


#Region "Versionen abrufen"

    ''' <summary>
    ''' Hand-over fields between GetFileList and the thread running asyncGetFileList.
    ''' </summary>
    Dim _agfl_sVersion As String
    Dim _agfl_sPath As String
    Dim _agfl_return As List(Of FileTableRow)

    ''' <summary>
    ''' Per-user AppData folder of the application; Filter skips every file below it.
    ''' </summary>
    Private APP_DATA_FOLDER_BSH As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Welnomex\Backup Service Home 3"

    ''' <summary>
    ''' Highest versionID among visible versions; an empty VersionDetails when there is none.
    ''' </summary>
    Public Function GetLatestBackup() As VersionDetails
        Dim result As New VersionDetails

        'get the table data
        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
            dbConn.Open()
            ' Status 0 excludes versions hidden by AsyncDeleteBackup.
            Using dbCmdName As New SQLiteCommand("SELECT * FROM versiontable WHERE versionStatus = 0 ORDER BY versionID DESC LIMIT 1", dbConn)
                Using dbRdr As SQLiteDataReader = dbCmdName.ExecuteReader
                    If dbRdr.Read Then
                        result.vId = dbRdr("versionID").ToString
                        result.vDate = ReformatVersionDate(dbRdr("versionDate").ToString)
                        result.vTitle = dbRdr("versionTitle").ToString
                        result.vDescription = dbRdr("versionDescription").ToString
                        result.vStable = CBool(dbRdr("versionStable"))
                        result.vSources = dbRdr("versionSources").ToString
                    End If
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Same as GetLatestBackup, restricted to versionType 2 (full backups).
    ''' </summary>
    Public Function GetLatestFullBackup() As VersionDetails
        Dim result As New VersionDetails

        'get the table data
        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
            dbConn.Open()
            Using dbCmdName As New SQLiteCommand("SELECT * FROM versiontable WHERE versionStatus = 0 AND versionType = 2 ORDER BY versionID DESC LIMIT 1", dbConn)
                Using dbRdr As SQLiteDataReader = dbCmdName.ExecuteReader
                    If dbRdr.Read Then
                        result.vId = dbRdr("versionID").ToString
                        result.vDate = ReformatVersionDate(dbRdr("versionDate").ToString)
                        result.vTitle = dbRdr("versionTitle").ToString
                        result.vDescription = dbRdr("versionDescription").ToString
                        result.vStable = CBool(dbRdr("versionStable"))
                        result.vSources = dbRdr("versionSources").ToString
                    End If
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Parses the version date layout. Removing "-" and " " leaves 14 digits ddMMyyyyHHmmss;
    ''' inserting at 2, 5, 10, 13 and 16 gives dd.MM.yyyy HH:mm:ss, from which Substring reads day
    ''' at 0, month at 3, year at 6, hour at 11, minute at 14 and second at 17.
    ''' </summary>
    Public Function ReformatVersionDate(ByVal Datum As String) As Date
        ' Any other layout gives wrong fields or an exception from CInt or the Date constructor.
        Datum = Datum.Replace("-", "").Replace(" ", "")
        Datum = Datum.Insert(2, ".")
        Datum = Datum.Insert(5, ".")
        Datum = Datum.Insert(10, " ")
        Datum = Datum.Insert(13, ":")
        Datum = Datum.Insert(16, ":")

        ' Builds the Date from its parts, independent of the thread culture.
        Return New Date(CInt(Datum.Substring(6, 4)), CInt(Datum.Substring(3, 2)), CInt(Datum.Substring(0, 2)), CInt(Datum.Substring(11, 2)), CInt(Datum.Substring(14, 2)), CInt(Datum.Substring(17, 2)))
    End Function

    ''' <summary>
    ''' Lowest versionID of any status, including versions hidden by a delete.
    ''' </summary>
    Public Function GetOldestBackup() As VersionDetails
        Dim result As New VersionDetails

        'get the table data
        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
            dbConn.Open()
            Using dbCmdName As New SQLiteCommand("SELECT * FROM versiontable ORDER BY versionID ASC LIMIT 1", dbConn)
                Using dbRdr As SQLiteDataReader = dbCmdName.ExecuteReader
                    If dbRdr.Read Then
                        result.vId = dbRdr("versionID").ToString
                        result.vDate = ReformatVersionDate(dbRdr("versionDate").ToString)
                        result.vTitle = dbRdr("versionTitle").ToString
                        result.vDescription = dbRdr("versionDescription").ToString
                        result.vStable = CBool(dbRdr("versionStable"))
                        result.vSources = dbRdr("versionSources").ToString
                    End If
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Lists visible versions; versionSize sums the bodies stored in each version's own package,
    ''' not files it only links, and a version without own bodies gets 0.
    ''' </summary>
    Public Function GetVersions(Optional desc As Boolean = True) As List(Of VersionDetails)
        Dim result As New List(Of VersionDetails)

        'get the table data
        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
            dbConn.Open()
            ' The sort direction is chosen by the desc flag.
            Using dbCmdName As New SQLiteCommand("SELECT v.*, (SELECT SUM(fileSize) FROM fileversiontable WHERE filepackage = v.versionid) AS versionSize FROM versiontable AS v WHERE v.versionStatus = 0 ORDER BY v.versionID " & IIf(desc = True, "DESC", "ASC").ToString, dbConn)
                Using dbRdr As SQLiteDataReader = dbCmdName.ExecuteReader
                    While dbRdr.Read
                        Dim nVd As New VersionDetails
                        nVd.vId = dbRdr("versionID").ToString
                        nVd.vDate = ReformatVersionDate(dbRdr("versionDate").ToString)
                        nVd.vTitle = dbRdr("versionTitle").ToString
                        nVd.vDescription = dbRdr("versionDescription").ToString
                        nVd.vStable = CBool(dbRdr("versionStable"))
                        nVd.vSources = dbRdr("versionSources").ToString
                        ' SUM gives NULL when the package holds no rows, which reads as an empty
                        ' string here.
                        If dbRdr("versionSize").ToString.Length > 0 Then
                            nVd.vSize = CLng(dbRdr("versionSize").ToString)
                        Else
                            nVd.vSize = 0
                        End If
                        result.Add(nVd)
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Counts visible versions only.
    ''' </summary>
    Public Function GetVersionsCount() As Integer
        Return Super.ExecuteScalar("SELECT COUNT(*) FROM versiontable WHERE versionStatus = 0")
    End Function

    ''' <summary>
    ''' One row per stored body of files matching both LIKE patterns, across all versions including
    ''' hidden ones; versionStatus is passed on so callers can filter.
    ''' </summary>
    Public Function getVersionsByFile(fileName As String, filePath As String) As List(Of FileTableRow)
        Dim result As New List(Of FileTableRow)

        ' get the table data

        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection()
            dbConn.Open()
            Using dbCmd As New SQLiteCommand("SELECT filetable.fileID AS fileID, fileName, filePath, fileSize, " & _
                                             "fileDateCreated, fileDateModified, " & _
                                             "filePackage, fileType, fileStatus, " & _
                                             "versionDate, versionStatus " & _
                                             "FROM filetable, fileversiontable, versiontable " & _
                                             "WHERE versiontable.versionID = fileversiontable.filePackage " & _
                                             "AND filetable.fileID = fileversiontable.fileID " & _
                                             "AND fileName LIKE @fileName AND filePath LIKE @filePath", dbConn)
                dbCmd.Parameters.AddWithValue("fileName", fileName)
                dbCmd.Parameters.AddWithValue("filePath", filePath)
                Using dbRdr As SQLiteDataReader = dbCmd.ExecuteReader
                    While dbRdr.Read
                        Dim versionDate As String = ReformatVersionDate(dbRdr.Item("versionDate").ToString).ToString()
                        ' GetDateTime(4) and (5) are fileDateCreated and fileDateModified by the
                        ' order of the SELECT list.
                        Dim file As New FileTableRow("", dbRdr.Item("fileID").ToString, dbRdr.Item("fileName").ToString, dbRdr.Item("filePath").ToString, _
                                                     CLng(dbRdr.Item("fileSize")), dbRdr.GetDateTime(4), dbRdr.GetDateTime(5), "", dbRdr.Item("filePackage").ToString, _
                                                     dbRdr.Item("fileType").ToString, dbRdr.Item("fileStatus").ToString, "", versionDate, "")
                        ' versionStatus is set after construction, on the same FileTableRow.
                        file.versionStatus = dbRdr.Item("versionStatus").ToString
                        result.Add(file)
                    End While
                End Using
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' ID is placed directly into the SQL text; an unknown id returns an empty VersionDetails.
    ''' </summary>
    Public Function GetVersionByID(ID As String) As VersionDetails
        Dim result As New VersionDetails

        'get the table data
        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection()
            dbConn.Open()
            Using dbCmd As New SQLiteCommand("SELECT * FROM versiontable WHERE versionID = " & ID, dbConn)
                Using dbReader As SQLiteDataReader = dbCmd.ExecuteReader
                    If dbReader.Read Then
                        result.vId = dbReader("versionID").ToString
                        result.vDate = ReformatVersionDate(dbReader("versionDate").ToString)
                        result.vTitle = dbReader("versionTitle").ToString
                        result.vDescription = dbReader("versionDescription").ToString
                        result.vStable = CBool(dbReader("versionStable"))
                        ' Unlike the other readers, versionSources goes through CStr here, so a
                        ' NULL value raises an exception instead of giving an empty string.
                        result.vSources = CStr(dbReader("versionSources"))
                    End If
                End Using
            End Using
        End Using
        Return result
    End Function

#End Region

#Region "Sicherung stable schalten"

    ''' <summary>
    ''' CInt(True) is -1 in Visual Basic, so stable is stored as -1 and not stable as 0; GetStable's
    ''' CBool reads any non-zero value as True.
    ''' </summary>
    Public Sub SetStable(ByVal sVersion As String, Optional ByVal bStable As Boolean = True)
        Super.ExecuteNonQuery("UPDATE versiontable SET versionStable = " & CStr(CInt(bStable)) & " WHERE versionID = " & sVersion)
    End Sub

    ''' <summary>
    ''' An unknown version gives Nothing from ExecuteScalar, which CBool turns into False.
    ''' </summary>
    Public Function GetStable(ByVal sVersion As String) As Boolean
        Return CBool(Super.ExecuteScalar("SELECT versionStable FROM versiontable WHERE versionID = " & sVersion))
    End Function

#End Region

#Region "Ordnerliste abrufen"

    ''' <summary>
    ''' Distinct folder keys of the files linked into a version, with the leading and trailing "\"
    ''' removed. On an error the folders collected up to that point are returned.
    ''' </summary>
    Public Function GetFolderList(ByVal sVersion As String) As List(Of String)
        Dim Result As New List(Of String)

        Try


            'get the table data
            Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
                dbConn.Open()
                Using dbCmdName As New SQLiteCommand("SELECT DISTINCT filePath FROM filetable, fileversiontable, filelink WHERE filelink.versionID = " & _
                                                     sVersion & " AND filelink.fileversionID = fileversiontable.fileversionID AND fileversiontable.fileID = filetable.fileID", _
                                                     dbConn)
                    Using dbRdr As SQLiteDataReader = dbCmdName.ExecuteReader
                        While dbRdr.Read
                            Dim sPath As String = dbRdr("filePath").ToString
                            ' "\N\sub\" becomes "N\sub".
                            If sPath.StartsWith("\") Then sPath = Mid(sPath, 2)
                            If sPath.EndsWith("\") Then sPath = Left(sPath, Len(sPath) - 1)
                            Result.Add(sPath)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception

        End Try

        ' Empty when the version links no files or the query failed before the first row.
        Return Result
    End Function

    ''' <summary>
    ''' Same as above for folders matching the LIKE pattern, plus recorded folders, which also
    ''' brings in empty ones; duplicates between the two queries are added only once.
    ''' </summary>
    Public Function GetFolderList(ByVal sVersion As String, ByVal sPath As String) As List(Of String)
        Dim Result As New List(Of String)

        Try
            Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
                dbConn.Open()
                Using dbCmd As New SQLiteCommand("SELECT DISTINCT filePath " & _
                                                 " FROM filelink " & _
                                                 " INNER JOIN fileversiontable ON " & _
                                                 "	filelink.fileversionID = fileversiontable.fileversionID " & _
                                                 "INNER JOIN filetable ON " & _
                                                 "	fileversiontable.fileID = filetable.fileID " & _
                                                 "	AND filetable.filePath LIKE @sPath " & _
                                                 "WHERE filelink.versionID = " & sVersion & "", dbConn)
                    dbCmd.Parameters.AddWithValue("sPath", sPath)

                    Using dbReader As SQLiteDataReader = dbCmd.ExecuteReader()
                        While dbReader.Read()
                            Dim s As String = dbReader(0).ToString

                            If s.StartsWith("\") Then s = Mid(s, 2)
                            If s.EndsWith("\") Then s = Left(s, Len(s) - 1)

                            Result.Add(s)
                        End While
                    End Using
                End Using
                ' Recorded folders come from folderlink, so empty folders backed up by the run
                ' appear here.
                Using dbcmd As New SQLiteCommand("Select DISTINCT folder FROM foldertable, folderlink WHERE folderlink.versionID = " & sVersion & _
                                                 " And folderlink.folderid = foldertable.id And foldertable.folder Like @sPath", dbConn)
                    dbcmd.Parameters.AddWithValue("sPath", sPath)
                    Using dbReader As SQLiteDataReader = dbcmd.ExecuteReader
                        While dbReader.Read

                            Dim s As String = dbReader(0).ToString

                            If s.StartsWith("\") Then s = Mid(s, 2)
                            If s.EndsWith("\") Then s = Left(s, Len(s) - 1)
                            ' Contains is a case-sensitive comparison, so keys differing only in
                            ' case are both listed.
                            If Not Result.Contains(s) Then
                                Result.Add(s)
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception

        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Nearest lower visible version containing a file whose path or name contains the search text.
    ''' Returns "-1" when nothing matches, because ExecuteScalar then gives Nothing and ToString
    ''' throws into the catch.
    ''' </summary>
    Public Function getBackVersionWhereFile(ByVal sStartVersion As String, ByVal sSearchString As String) As String
        Dim Result As String

        Try
            Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
                dbConn.Open()
                Using dbCmd As New SQLiteCommand("Select a.versionID " & _
                                               "FROM versiontable a " & _
                                               "WHERE a.versionID < " & sStartVersion & " " & _
                                               "And a.versionStatus = 0 " & _
                                               "And EXISTS (Select 1 " & _
                                               "FROM fileversiontable, filelink, filetable " & _
                                               "WHERE fileversiontable.fileversionid = filelink.fileversionid " & _
                                               "And filelink.versionID = a.versionID And filetable.fileID = fileversiontable.fileID " & _
                                               "And (filetable.filePath Like @search Or filetable.fileName Like @search)) " & _
                                               "ORDER BY versionID DESC LIMIT 1", dbConn)
                    dbCmd.Parameters.AddWithValue("search", "%" & sSearchString & "%")
                    ' LIKE is case-insensitive for ASCII letters in SQLite.
                    Result = dbCmd.ExecuteScalar().ToString
                End Using
            End Using
        Catch ex As Exception
            ' "-1" also stands for a failed query.
            Result = "-1"
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same search toward higher version ids, the nearest first.
    ''' </summary>
    Public Function getNextVersionWhereFile(ByVal sStartVersion As String, ByVal sSearchString As String) As String

        Dim Result As String

        Try
            Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
                dbConn.Open()
                Using dbCmd As New SQLiteCommand("Select a.versionID " & _
                                               "FROM versiontable a " & _
                                               "WHERE a.versionID > " & sStartVersion & " " & _
                                               "And a.versionStatus = 0 " & _
                                               "And EXISTS (Select 1 " & _
                                               "FROM fileversiontable, filelink, filetable " & _
                                               "WHERE fileversiontable.fileversionid = filelink.fileversionid " & _
                                               "And filelink.versionID = a.versionID And filetable.fileID = fileversiontable.fileID " & _
                                               "And (filetable.filePath Like @search Or filetable.fileName Like @search)) " & _
                                               "ORDER BY versionID ASC LIMIT 1", dbConn)
                    dbCmd.Parameters.AddWithValue("search", "%" & sSearchString & "%")
                    Result = dbCmd.ExecuteScalar().ToString
                End Using
            End Using
        Catch ex As Exception
            Result = "-1"
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Nearest lower visible version containing files directly in this folder (an exact folder key,
    ''' not subfolders); "-1" when there is none.
    ''' </summary>
    Public Function getBackVersionWhereFilesInFolder(ByVal sStartVersion As String, ByVal sPath As String) As String
        Dim Result As String

        Try

            ' The key is normalised to the stored form "\...\".
            If Not sPath.StartsWith("\") Then sPath = "\" & sPath
            If Not sPath.EndsWith("\") Then sPath &= "\"

            Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
                dbConn.Open()
                Using dbCmd As New SQLiteCommand("Select a.versionID " & _
                                               "FROM versiontable a " & _
                                               "WHERE a.versionID < " & sStartVersion & " " & _
                                               "And a.versionStatus = 0 " & _
                                               "And EXISTS (Select 1 " & _
                                               "FROM fileversiontable, filelink, filetable " & _
                                               "WHERE fileversiontable.fileversionid = filelink.fileversionid " & _
                                               "And filelink.versionID = a.versionID And filetable.fileID = fileversiontable.fileID " & _
                                               "And filetable.filePath = @sPath) " & _
                                               "ORDER BY versionID DESC LIMIT 1", dbConn)
                    dbCmd.Parameters.AddWithValue("sPath", sPath)
                    Result = dbCmd.ExecuteScalar().ToString
                End Using
            End Using
        Catch ex As Exception
            Result = "-1"
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same exact-folder search toward higher version ids.
    ''' </summary>
    Public Function getNextVersionWhereFilesInFolder(ByVal sStartVersion As String, ByVal sPath As String) As String

        Dim Result As String

        Try

            If Not sPath.StartsWith("\") Then sPath = "\" & sPath
            If Not sPath.EndsWith("\") Then sPath &= "\"

            Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
                dbConn.Open()
                Using dbCmd As New SQLiteCommand("Select a.versionID " & _
                                               "FROM versiontable a " & _
                                               "WHERE a.versionID > " & sStartVersion & " " & _
                                               "And a.versionStatus = 0 " & _
                                               "And EXISTS (Select 1 " & _
                                               "FROM fileversiontable, filelink, filetable " & _
                                               "WHERE fileversiontable.fileversionid = filelink.fileversionid " & _
                                               "And filelink.versionID = a.versionID And filetable.fileID = fileversiontable.fileID " & _
                                               "And filetable.filePath = @sPath) " & _
                                               "ORDER BY versionID ASC LIMIT 1", dbConn)
                    dbCmd.Parameters.AddWithValue("sPath", sPath)
                    Result = dbCmd.ExecuteScalar().ToString
                End Using
            End Using
        Catch ex As Exception
            Result = "-1"
        End Try

        Return Result

    End Function

#End Region

#Region "Filen aus versionsliste asynchron abrufen"
    ''' <summary>
    ''' Runs the file query on another thread and waits while pumping Windows messages, so the
    ''' calling UI stays responsive; the result is handed over through the _agfl_ fields.
    ''' </summary>
    Public Function GetFileList(ByVal sVersion As String, ByVal sPath As String) As List(Of FileTableRow)
        Dim result As List(Of FileTableRow) = New List(Of FileTableRow)

        Try
            If Not sPath.StartsWith("\") Then sPath = "\" & sPath 'Pfad immer mit Slash beginnen
            If Not sPath.EndsWith("\") Then sPath = sPath & "\" 'Pfad immer mit Slash enden

            ' The fields are filled before Start, so the thread reads this call's path and
            ' version.
            Dim AsyncThread As New Thread(AddressOf asyncGetFileList)
            _agfl_sPath = sPath
            _agfl_sVersion = sVersion
            AsyncThread.Start()
            ' A busy wait with DoEvents; it ends only when the thread has finished.
            While AsyncThread.IsAlive
                Application.DoEvents()
            End While

            ' Any exception here returns the empty list created above.
            result = _agfl_return
        Catch ex As Exception

        End Try

        Return result
    End Function
    ''' <summary>
    ''' Reads the files linked into one version that lie directly in one folder key, with the
    ''' versionDate of the package that holds each body.
    ''' </summary>
    Private Sub asyncGetFileList()
        Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("de-DE")
        _agfl_return = New List(Of FileTableRow)

        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
            dbConn.Open()
            Using dbCmd As New SQLiteCommand("Select fileversiontable.fileStatus, fileversiontable.fileType, fileversiontable.fileDateModified, fileversiontable.fileDateCreated, fileversiontable.fileSize, fileversiontable.filePackage, fileversiontable.longfilename, filetable.fileName, filetable.filePath, versiontable.versionDate, filelink.versionID, filetable.fileID " & _
                                             "FROM  filelink " & _
                                             "INNER JOIN fileversiontable On (filelink.fileversionID = fileversiontable.fileversionID)  " & _
                                             "INNER JOIN filetable On (fileversiontable.fileID = filetable.fileID)  " & _
                                             "INNER JOIN versiontable On (versiontable.versionID = fileversiontable.filePackage)  " & _
                                             "WHERE(filelink.versionID = @versionID) And filePath = @filePath", dbConn)
                dbCmd.Parameters.Add("filePath", DbType.String)
                dbCmd.Parameters.Add("versionID", DbType.Int32)
                ' Exact match on the folder key, so subfolders are not included.
                dbCmd.Parameters("filePath").Value = _agfl_sPath
                dbCmd.Parameters("versionID").Value = _agfl_sVersion
                Using dbReader As SQLiteDataReader = dbCmd.ExecuteReader
                    While dbReader.Read
                        With dbReader
                            ' GetDateTime(3) is fileDateCreated and GetDateTime(2)
                            ' fileDateModified by the order of the SELECT list; versionDate is
                            ' turned into a Date and then into text in this thread's de-DE
                            ' culture.
                            Dim tempFile As New FileTableRow(.Item("versionID").ToString, .Item("fileID").ToString,
                                                      .Item("fileName").ToString, .Item("filePath").ToString,
                                                      CLng(.Item("fileSize")), .GetDateTime(3),
                                                      .GetDateTime(2), "", .Item("filePackage").ToString,
                                                      .Item("fileType").ToString, .Item("fileStatus").ToString, "",
                                                      ReformatVersionDate(.Item("versionDate").ToString).ToString(), .Item("longfilename").ToString)
                            _agfl_return.Add(tempFile)
                        End With

                    End While
                End Using
            End Using
        End Using
    End Sub
#End Region



#Region "Dateinamen einer Datei bekommen"
    ''' <summary>
    ''' Returns the medium path of a type 1 body, or "" for other types. It strips the leading "\"
    ''' from File.filePath on the caller's object.
    ''' </summary>
    Public Function getFileNameFromDrive(File As FileTableRow, Optional ByRef isTemp As Boolean = False) As String

        ' Ziel: Quelle der rückgabe-path hier und somit Dateisystem des DB-Objekts

        If File.fileType = "1" Then
            'normal
            Dim BackupFileName As String = Super.DatabaseConfiguration.BackupFolder
            ' Path.Combine would treat a leading "\" as rooted and drop BackupFolder, hence the
            ' strip.
            If (File.filePath.StartsWith("\")) Then File.filePath = Mid(File.filePath, 2)
            ' fileVersionDate is expected in dd.MM.yyyy HH:mm:ss, as produced by asyncGetFileList;
            ' replacing "." and ":" with "-" gives back the folder name layout.
            BackupFileName = System.IO.Path.Combine(BackupFileName, File.fileVersionDate.Replace(".", "-").Replace(":", "-"))
            If File.fileLongFileName <> "" Then
                ' Long names are found under _LONGFILES_ and the stored folder is ignored.
                BackupFileName = System.IO.Path.Combine(BackupFileName, "_LONGFILES_\" & File.fileLongFileName)
            Else
                BackupFileName = System.IO.Path.Combine(BackupFileName, File.filePath)
                BackupFileName = System.IO.Path.Combine(BackupFileName, File.fileName)
            End If
            Return BackupFileName
        End If
        ' Only type 1 bodies can be opened in place.
        Return ""

    End Function

    ''' <summary>
    ''' Looks up one file of a version. A type 1 body is returned as its medium path; any other type
    ''' is restored into the temp folder without a conflict check, isTemp is set to True, and that
    ''' temp path is returned. "" when no row matches.
    ''' </summary>
    Public Function getFileNameFromDrive(ByVal sVersion As Integer, ByVal sFileName As String, ByVal sFilePath As String, Optional ByRef isTemp As Boolean = False) As String

        Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
            dbConn.Open()
            Using dbCmd As New SQLiteCommand("SELECT fileversiontable.*, filetable.*, versiontable.versionDate FROM filetable, fileversiontable, versiontable, filelink WHERE " & _
                                         "filelink.fileversionID = fileversiontable.fileversionID AND " & _
                                         "filelink.versionID = " & sVersion.ToString & " AND " & _
                                         "fileversiontable.filePackage = versiontable.versionID AND " & _
                                         "filetable.fileName LIKE @fileName AND " & _
                                         "filetable.filePath LIKE @filePath AND " & _
                                         "fileversiontable.fileID = filetable.fileID LIMIT 1", dbConn)
                dbCmd.Parameters.AddWithValue("fileName", sFileName)
                dbCmd.Parameters.AddWithValue("filePath", sFilePath)

                Using reader As SQLiteDataReader = dbCmd.ExecuteReader
                    If reader.Read Then
                        ' versionDate is already the folder name here, so no conversion is needed,
                        ' unlike the overload above.
                        If reader.Item("fileType").ToString = "1" Then
                            Dim BackupFileName As String = Super.DatabaseConfiguration.BackupFolder
                            If (sFilePath.StartsWith("\")) Then sFilePath = Mid(sFilePath, 2)
                            BackupFileName = System.IO.Path.Combine(BackupFileName, reader.Item("versionDate").ToString)
                            If reader.Item("longfilename").ToString <> "" Then
                                BackupFileName = System.IO.Path.Combine(BackupFileName, "_LONGFILES_\" & reader.Item("longfilename").ToString)
                            Else
                                BackupFileName = System.IO.Path.Combine(BackupFileName, sFilePath)
                                BackupFileName = System.IO.Path.Combine(BackupFileName, sFileName)
                            End If
                            Return BackupFileName
                        ElseIf reader.Item("fileType").ToString = "2" Or reader.Item("fileType").ToString = "3" Or reader.Item("fileType").ToString = "4" Or reader.Item("fileType").ToString = "5" Or reader.Item("fileType").ToString = "6" Then
                            'Restoring File into Temp Dir
                            'new temp path
                            isTemp = True 'Temporäre Repräsentation
                            Dim BackupFileName As String = System.IO.Path.GetTempPath
                            ' Warning False overwrites any same-named file in the temp folder.
                            CopyFileFromDevice(reader, System.IO.Path.GetTempPath, False)
                            BackupFileName = System.IO.Path.Combine(BackupFileName, sFileName)
                            ' The connection opened for the restore is closed before returning.
                            If globalFTP IsNot Nothing Then
                                Try
                                    globalFTP.Dispose()
                                Catch ex As Exception
                                    'ftp bereits getrennt
                                End Try
                            End If
                            'Return temporary path
                            Return BackupFileName
                        End If
                    End If
                    ' Reached when no row matched or the type is not one of the six.
                    Return ""
                End Using
            End Using
        End Using
    End Function


#End Region

#Region "Aendert sich die Datei?"
    ''' <summary>
    ''' True when the given version's own package stores at least one body under the path prefix,
    ''' i.e. something was copied there rather than only linked; errors give False.
    ''' </summary>
    Public Function HasChangesOrNew(Path As String, Version As String) As Boolean
        Try
            Dim res As Integer
            Using dbConn As SQLiteConnection = Super.GetDatabaseConnection
                dbConn.Open()
                Using dbCmd As New SQLiteCommand("SELECT COUNT(1) " & _
                                                     "FROM fileversiontable, filetable " & _
                                                     "WHERE filetable.fileID = fileversiontable.fileID " & _
                                                     "AND fileversiontable.filePackage = " & Version & " " & _
                                                     "AND filetable.filePath LIKE @filePath", dbConn)
                    ' The prefix pattern includes subfolders, and "_" or "%" in Path act as
                    ' wildcards.
                    dbCmd.Parameters.AddWithValue("filePath", Path & "%")
                    res = CInt(dbCmd.ExecuteScalar)
                End Using
            End Using
            ' A count of 0 means the version only linked files under this path or had none there.
            Return res > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Failure record of one file in a backup run. It keeps the exception, both file descriptions
    ''' and the run's connection, transaction and insert command; those objects are disposed when
    ''' the run ends, so later readers get only the data.
    ''' </summary>
    Public Class filesnotcopied
        'speichert dateien, die nicht kopiert werden konnten.
        Public _Exception As Exception
        Public _fileOrigin As FileTableRow2
        Public _File As FileTableRow
        Public _newVersionID As Double
        Public _newVersionDate As String
        ''' <summary>
        ''' These references point at objects owned by AsyncCreateBackup's Using blocks.
        ''' </summary>
        Public _dbConn As SQLiteConnection
        Public _dbtrans As SQLiteTransaction
        Public _dbCmdInsert As SQLiteCommand

        Public Sub New(ByVal eException As Exception, fileOrigin As FileTableRow2, ByVal File As FileTableRow, _
                       ByVal newVersionID As Double, ByVal newVersionDate As String, dbconn As SQLiteConnection, _
                       dbtrans As SQLiteTransaction, dbCmdInsert As SQLiteCommand)
            _Exception = eException
            _fileOrigin = fileOrigin
            _File = File
            _newVersionID = newVersionID
            _newVersionDate = newVersionDate
            _dbConn = dbconn
            _dbtrans = dbtrans
            _dbCmdInsert = dbCmdInsert
        End Sub
    End Class

    ''' <summary>
    ''' Raised by CopyFileToDevice after a socket error; AsyncCreateBackup catches it and ends the
    ''' run with a rollback.
    ''' </summary>
    Public Class BackupCancelException
        Inherits Exception
    End Class
End Class
