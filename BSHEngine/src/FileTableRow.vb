''' <summary>
''' One stored file version as the catalogue queries and the backup run use it.
''' </summary>
Public Class FileTableRow
    Public versionID As String
    Public fileID As String
    Public fileName As String
    Public filePath As String
    Public fileSize As Long
    Public fileDateCreated As Date
    Public fileDateModified As Date
    Public fileHash As String
    Public filePackage As String
    Public fileType As String
    Public fileStatus As String
    Public fileRoot As String
    Public fileVersionDate As String
    Public fileLongFileName As String
    Public versionStatus As String

    Public Sub New(versionID As String, fileID As String, fileName As String, filePath As String, fileSize As Long,
                   fileDateCreated As Date, fileDateModified As Date, fileHash As String, filePackage As String,
                   fileType As String, fileStatus As String, fileRoot As String, fileVersionDate As String,
                   fileLongFileName As String)
        Me.versionID = versionID
        Me.fileID = fileID
        Me.fileName = fileName
        Me.filePath = filePath
        Me.fileSize = fileSize
        Me.fileDateCreated = fileDateCreated
        Me.fileDateModified = fileDateModified
        Me.fileHash = fileHash
        Me.filePackage = filePackage
        Me.fileType = fileType
        Me.fileStatus = fileStatus
        Me.fileRoot = fileRoot
        Me.fileVersionDate = fileVersionDate
        Me.fileLongFileName = fileLongFileName
    End Sub
End Class

''' <summary>
''' A source file found by the scan: its name, its folder and the source folder it lies below.
''' </summary>
Public Class FileTableRow2
    Public fileName As String
    Public filePath As String
    Public rootPath As String

    Public Sub New(fileName As String, filePath As String, rootPath As String)
        Me.fileName = fileName
        Me.filePath = filePath
        Me.rootPath = rootPath
    End Sub

    Public ReadOnly Property fileNamePath As String
        Get
            Return IO.Path.Combine(filePath, fileName)
        End Get
    End Property
End Class

''' <summary>
''' An empty source folder and the source folder it lies below.
''' </summary>
Public Class FolderTableRow
    Public folder As String
    Public rootPath As String

    Public Sub New(folder As String, rootPath As String)
        Me.folder = folder
        Me.rootPath = rootPath
    End Sub
End Class

''' <summary>
''' A file that a restore could not write, with the reason.
''' </summary>
Public Class FilesNotCopied2
    Public _Exception As Exception
    Public _File As String
    Public _Destination As String

    Public Sub New(exception As Exception, file As String, destination As String)
        _Exception = exception
        _File = file
        _Destination = destination
    End Sub
End Class

''' <summary>
''' The medium holds a newer backup than this catalogue (backup.bshv differs from OldBackupPrevent).
''' </summary>
Public Class PreventOldBackupException
    Inherits Exception
End Class
