Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' File system helpers of the engine.
''' </summary>
Public Class BackupHelpClass

    <DllImport("kernel32.dll")>
    Private Shared Function GetVolumeInformation(PathName As String, VolumeNameBuffer As StringBuilder, VolumeNameSize As UInteger, ByRef VolumeSerialNumber As UInteger, ByRef MaximumComponentLength As UInteger, ByRef FileSystemFlags As UInteger, FileSystemNameBuffer As StringBuilder, FileSystemNameSize As UInteger) As Boolean
    End Function

    <DllImport("shlwapi.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SHLoadIndirectString(pszSource As String, pszOutBuf As StringBuilder, cchOutBuf As Integer, ppvReserved As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The folders without files and subfolders that the last GetLocalFileList found.
    ''' </summary>
    Public Shared EmptyFolder As New List(Of String)

    ''' <summary>
    ''' Returns the last path segment: "C:\Data\Docs\" gives "Docs".
    ''' </summary>
    Public Shared Function getRealDirectoryName(FileName As String) As String
        If FileName.EndsWith("\") Then
            FileName = Mid(FileName, 1, Len(FileName) - 1)
        End If
        Return Mid(FileName, InStrRev(FileName, "\", -1, CompareMethod.Text) + 1)
    End Function

    ''' <summary>
    ''' The unsigned decimal serial of the volume at strDrive ("C:\"), or "0" where it cannot be
    ''' read.
    ''' </summary>
    Public Shared Function GetVolumeSerial(strDrive As String) As String
        Dim serialNumber As UInteger
        Try
            GetVolumeInformation(strDrive, New StringBuilder(256), 256, serialNumber, 0, 0, New StringBuilder(256), 256)
        Catch ex As Exception
            Return "0"
        End Try
        Return serialNumber.ToString()
    End Function

    ''' <summary>
    ''' Every file below folder, each as folder &amp; "\" &amp; name, with "\" between the folders
    ''' below it. Reparse points are not entered. Fills EmptyFolder on the way. A folder that
    ''' cannot be read is logged and left out.
    ''' </summary>
    Public Shared Function GetLocalFileList(folder As String, recursive As Boolean) As List(Of String)
        Dim files As New List(Of String)
        EmptyFolder = New List(Of String)
        AddLocalFiles(folder, recursive, files)
        Return files
    End Function

    Private Shared Sub AddLocalFiles(folder As String, recursive As Boolean, files As List(Of String))
        Dim info As New DirectoryInfo(folder)
        Dim fileInfos As FileInfo(), folderInfos As DirectoryInfo()
        Try
            fileInfos = info.GetFiles()
            folderInfos = info.GetDirectories()
        Catch ex As UnauthorizedAccessException
            BackupProtocol.AddLog("""" & folder & """ wurde nicht gesichert, da der Ordner nicht gelesen werden kann.", EventLogEntryType.Warning, 55)
            Return
        End Try
        If fileInfos.Length = 0 AndAlso folderInfos.Length = 0 Then EmptyFolder.Add(folder)
        For Each fileInfo As FileInfo In fileInfos
            files.Add(folder & "\" & fileInfo.Name)
        Next
        If Not recursive Then Return
        For Each folderInfo As DirectoryInfo In folderInfos
            If (folderInfo.Attributes And FileAttributes.ReparsePoint) <> FileAttributes.ReparsePoint Then
                AddLocalFiles(folder & "\" & folderInfo.Name, recursive, files)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The display name that the folder's desktop.ini gives as LocalizedResourceName, or "" where
    ''' it has none. A resource reference ("@shell32.dll,-21770") is resolved through shlwapi.
    ''' </summary>
    Public Shared Function GetLocalizedFolderName(folder As String) As String
        Try
            Dim iniFile As String = folder & "\desktop.ini"
            If Not File.Exists(iniFile) Then Return ""
            For Each line As String In File.ReadAllLines(iniFile)
                Dim parts As String() = line.Split(New Char() {"="c}, 2)
                If parts.Length = 2 AndAlso parts(0).Trim.Equals("LocalizedResourceName", StringComparison.OrdinalIgnoreCase) Then
                    Dim name As String = parts(1).Trim
                    If name.StartsWith("@") Then
                        Dim resolved As New StringBuilder(1024)
                        If SHLoadIndirectString(name, resolved, resolved.Capacity, IntPtr.Zero) <> 0 Then Return ""
                        name = resolved.ToString
                    End If
                    Return name
                End If
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Clears read-only on an existing file so a restore can overwrite it.
    ''' </summary>
    Public Shared Sub RemoveWriteProtection(fileName As String)
        If File.Exists(fileName) Then
            Dim attributes As FileAttributes = File.GetAttributes(fileName)
            If (attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                File.SetAttributes(fileName, attributes And Not FileAttributes.ReadOnly)
            End If
        End If
    End Sub
End Class
