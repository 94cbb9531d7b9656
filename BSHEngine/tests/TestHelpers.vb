Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Folders, engines and waiting for the engine's worker threads.
''' </summary>
Module TestHelpers
    ''' <summary>
    ''' Opens Mono's X display before the engine's first Form does: a Form made first opens it just
    ''' after System.Drawing closed one of its own, which now and then fails under Xvfb.
    ''' </summary>
    Sub New()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' A new empty folder below the temp folder, in the engine's "\" form (MONO_IOMAP=all).
    ''' </summary>
    Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "bshtest", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder.Replace("/", "\")
    End Function

    Sub WriteFile(fileName As String, content As String)
        Directory.CreateDirectory(Path.GetDirectoryName(fileName.Replace("\", "/")))
        File.WriteAllText(fileName, content)
    End Sub

    ''' <summary>
    ''' An engine on a new catalogue that backs up a "src" folder holding a.txt and sub\b.txt into
    ''' a "backup" folder.
    ''' </summary>
    Function NewEngine(Optional ByRef work As String = Nothing) As BackupEngine
        work = NewFolder()
        WriteFile(work & "\src\a.txt", "alpha")
        WriteFile(work & "\src\sub\b.txt", "bravo")
        Dim engine As New BackupEngine(work & "\catalogue.db")
        engine.DatabaseConfiguration.SourceFolder = work & "\src"
        engine.DatabaseConfiguration.BackupFolder = work & "\backup"
        Return engine
    End Function

    ''' <summary>
    ''' Waits at most a minute for the worker to leave the running state.
    ''' </summary>
    Sub WaitFor(result As ResultClass)
        Dim limit As Date = Now.AddMinutes(1)
        While result._status = ResultClass.Status.running AndAlso Now < limit
            Thread.Sleep(50)
        End While
        Assert.NotEqual(ResultClass.Status.running, result._status)
    End Sub

    ''' <summary>
    ''' Runs a backup to its end. Version folders are named by the second, so it first waits for the
    ''' next second.
    ''' </summary>
    Function Backup(engine As BackupEngine, Optional fullBackup As Boolean = False) As ResultClass
        Dim second As Integer = Now.Second
        While Now.Second = second
            Thread.Sleep(20)
        End While
        Dim result As New ResultClass
        engine.DatabaseSystem.StartBackup("Test", "", result, fullBackup, ResumeOnError:=True)
        WaitFor(result)
        Return result
    End Function

    Function Restore(engine As BackupEngine, version As String, file As String, destination As String, Optional action As BackupSystem.OverrideAction = BackupSystem.OverrideAction.override) As ResultClass
        Dim result As New ResultClass
        engine.DatabaseSystem.StartRestore(version, file, destination, result, action)
        WaitFor(result)
        Return result
    End Function

    ''' <summary>
    ''' "zip" zips every file, "enc" encrypts every file with the password "geheim".
    ''' </summary>
    Sub StoreAs(engine As BackupEngine, mode As String)
        If mode = "zip" Then
            engine.DatabaseConfiguration.Compression = 1
        Else
            engine.DatabaseConfiguration.Encrypt = 1
            engine.DatabaseSystem.SetPassword(SecurePassword("geheim"))
        End If
    End Sub

    ''' <summary>
    ''' Waits at most a minute for the list of files not copied that a run shows, closes it and returns
    ''' the files it lists.
    ''' </summary>
    Function CloseNotCopiedList() As String()
        Dim limit As Date = Now.AddMinutes(1)
        While Now < limit
            Dim list As frmFileNotCopied = Application.OpenForms.OfType(Of frmFileNotCopied)().FirstOrDefault()
            If list IsNot Nothing AndAlso list.Visible Then
                Return CType(list.Invoke(Function()
                                             list.Close()
                                             Return list.lvFiles.Items.Cast(Of ListViewItem)().Select(Function(item) item.Text).ToArray()
                                         End Function), String())
            End If
            Thread.Sleep(50)
        End While
        Throw New TimeoutException("No list of files not copied was shown.")
    End Function

    Function SecurePassword(text As String) As Security.SecureString
        Dim password As New Security.SecureString
        For Each c As Char In text
            password.AppendChar(c)
        Next
        Return password
    End Function
End Module
