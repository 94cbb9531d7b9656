Imports System.Data.SQLite

''' <summary>
''' One backup: its catalogue database, its settings and the BackupSystem that runs its jobs.
''' </summary>
Public Class BackupEngine
    Private ReadOnly _DatabaseFile As String
    Private ReadOnly _DatabaseConfiguration As DatabaseConfiguration
    Private ReadOnly _DatabaseSystem As BackupSystem

    ''' <summary>
    ''' When True, a backup medium whose volume serial differs from the stored one is refused.
    ''' </summary>
    Public MediaSerialNumberCheck As Boolean = False
    ''' <summary>
    ''' When True, the FTP sessions of the jobs are written to FTP.log.
    ''' </summary>
    Public FTPLogging As Boolean = False

    ''' <summary>
    ''' Opens the catalogue, creating the file and its tables where they are missing. The settings
    ''' are read from the XML file beside it.
    ''' </summary>
    Public Sub New(databaseFile As String)
        _DatabaseFile = databaseFile
        _DatabaseConfiguration = New DatabaseConfiguration(databaseFile & ".xml")
        ExecuteNonQuery("CREATE TABLE IF NOT EXISTS versiontable (versionID INTEGER PRIMARY KEY, versionDate TEXT, versionTitle TEXT, versionDescription TEXT, versionType INTEGER, versionStatus INTEGER, versionStable INTEGER, versionSources TEXT);" &
                        "CREATE TABLE IF NOT EXISTS filetable (fileID INTEGER PRIMARY KEY, fileName TEXT, filePath TEXT);" &
                        "CREATE TABLE IF NOT EXISTS fileversiontable (fileversionID INTEGER PRIMARY KEY, fileID INTEGER, filePackage INTEGER, fileSize INTEGER, fileDateCreated DATETIME, fileDateModified DATETIME, fileHash TEXT, fileType INTEGER, fileStatus INTEGER, longfilename TEXT);" &
                        "CREATE TABLE IF NOT EXISTS filelink (fileversionID INTEGER, versionID INTEGER);" &
                        "CREATE TABLE IF NOT EXISTS foldertable (id INTEGER PRIMARY KEY, folder TEXT UNIQUE);" &
                        "CREATE TABLE IF NOT EXISTS folderlink (folderid INTEGER, versionid INTEGER);" &
                        "CREATE TABLE IF NOT EXISTS folderjunctiontable (junction TEXT, folder TEXT, UNIQUE(junction, folder));")
        _DatabaseSystem = New BackupSystem(Me)
    End Sub

    Public ReadOnly Property DatabaseFile As String
        Get
            Return _DatabaseFile
        End Get
    End Property

    Public ReadOnly Property DatabaseConfiguration As DatabaseConfiguration
        Get
            Return _DatabaseConfiguration
        End Get
    End Property

    Public ReadOnly Property DatabaseSystem As BackupSystem
        Get
            Return _DatabaseSystem
        End Get
    End Property

    ''' <summary>
    ''' A new connection to the catalogue; the caller opens and disposes it.
    ''' </summary>
    Public Function GetDatabaseConnection() As SQLiteConnection
        Return New SQLiteConnection("Data Source=" & _DatabaseFile)
    End Function

    Public Function ExecuteScalar(sql As String) As Object
        Using dbConn As SQLiteConnection = GetDatabaseConnection()
            dbConn.Open()
            Using dbCmd As New SQLiteCommand(sql, dbConn)
                Return dbCmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub ExecuteNonQuery(sql As String)
        Using dbConn As SQLiteConnection = GetDatabaseConnection()
            dbConn.Open()
            Using dbCmd As New SQLiteCommand(sql, dbConn)
                dbCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
