Imports System.Threading
Imports BSH.Engine

''' <summary>
''' Runs one backup of a source folder into a backup folder and restores its latest version, or
''' (watch) prints the drives that USBWatcher sees arrive and go until Enter is pressed.
''' Usage: Example.exe database source backup restore | Example.exe watch
''' </summary>
Module Program
    ''' <summary>
    ''' Runs an example from the command line. With "watch" it prints drive arrivals and removals.
    ''' Otherwise it uses the given database to back up the source folder into the backup folder,
    ''' lists each version with its folders, and restores the latest version into the restore
    ''' folder. Backup and restore report through a ResultClass that WaitFor polls until its status
    ''' leaves running. The exit code is 2 for wrong arguments, 0 when both runs end stopped, and 1
    ''' otherwise.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length = 1 AndAlso args(0) = "watch" Then Return Watch()
        If args.Length <> 4 Then
            Console.WriteLine("Usage: Example.exe <database file> <source folder> <backup folder> <restore folder>")
            Console.WriteLine("       Example.exe watch")
            Return 2
        End If

        Dim engine As New BackupEngine(args(0))
        engine.DatabaseConfiguration.SourceFolder = args(1)
        engine.DatabaseConfiguration.BackupFolder = args(2)

        Dim backup As New ResultClass
        engine.DatabaseSystem.StartBackup("Beispiel", "Sicherung aus dem Beispiel", backup, ResumeOnError:=True)
        WaitFor(backup)
        Console.WriteLine("Backup: " & backup._status.ToString & ", " & backup._pbTotalMax & " files found")

        For Each version As VersionDetails In engine.DatabaseSystem.GetVersions()
            Console.WriteLine("Version " & version.vId & " of " & version.vDate.ToString("yyyy-MM-dd HH:mm:ss") & " (" & version.vSize & " bytes)")
            For Each folder As String In engine.DatabaseSystem.GetFolderList(version.vId)
                Console.WriteLine("  " & folder)
            Next
        Next

        Dim latest As VersionDetails = engine.DatabaseSystem.GetLatestBackup()
        ' An empty vId means no version exists, so there is nothing to restore.
        If latest.vId = "" Then Return 1
        Dim restore As New ResultClass
        ' With override, files already in the restore folder are replaced.
        engine.DatabaseSystem.StartRestore(latest.vId, "\", args(3), restore, BackupSystem.OverrideAction.override)
        WaitFor(restore)
        Console.WriteLine("Restore of version " & latest.vId & ": " & restore._status.ToString & ", " & restore._pbTotal & " files restored to " & args(3))
        Return If(backup._status = ResultClass.Status.stopped AndAlso restore._status = ResultClass.Status.stopped, 0, 1)
    End Function

    Private Function Watch() As Integer
        Dim watcher As New BSH.Main.USBWatcher
        AddHandler watcher.DeviceAdded, Sub(sender, e) Console.WriteLine("Added " & e.DriveLetter & " (volume name " & e.VolumeName & ", serial " & e.VolumeSerial & ")")
        AddHandler watcher.DeviceRemoved, Sub(sender, e) Console.WriteLine("Removed " & e.DriveLetter)
        watcher.StartWatching()
        Console.WriteLine("Watching drives; press Enter to stop.")
        Console.ReadLine()
        ' The handlers stay attached, so drive changes are printed until the watching stops here.
        watcher.StopWatching()
        Return 0
    End Function

    ''' <summary>
    ''' Unlike the tests' helper, this wait has no time limit: a run that never leaves running keeps
    ''' the program waiting.
    ''' </summary>
    Private Sub WaitFor(result As ResultClass)
        While result._status = ResultClass.Status.running
            Thread.Sleep(100)
        End While
    End Sub
End Module
