' Stand-in for the FTP client library EnterpriseDT.Net.Ftp, which cannot be had here. It hands every
' call on to FluentFTP's synchronous FtpClient. Only the members the backup engine calls are here.
Imports System.IO
Imports System.Text
Imports FluentFTP

Namespace EnterpriseDT.Net.Ftp

    ''' <summary>
    ''' One connection to an FTP server. Relative remote names are relative to the working directory.
    ''' </summary>
    Public Class FTPConnection
        Implements IDisposable

        Private Shared ReadOnly LogLock As New Object

        ''' <summary>When set, the session (commands and replies) is appended to this file.</summary>
        Public Shared Property LogFile As String

        ''' <summary>0 logs the commands, replies and errors; 1 and above also FluentFTP's verbose status lines.</summary>
        Public Shared Property LogLevel As Integer

        Public Property ServerAddress As String
        Public Property ServerPort As Integer = 21
        Public Property UserName As String
        Public Property Password As String
        Public Property CommandEncoding As Encoding
        ''' <summary>When True, MKD must answer 257 and RMD 250; otherwise any positive reply counts.</summary>
        Public Property StrictReturnCodes As Boolean
        Public Property TransferType As FTPTransferType = FTPTransferType.BINARY
        Public ReadOnly Property FileInfoParser As New FTPFileInfoParser

        Private client As FtpClient
        Private wasConnected As Boolean

        ''' <summary>Connects and logs in; the server's system type (SYST) chooses the file parser.</summary>
        Public Sub Connect()
            client = New FtpClient(ServerAddress, UserName, Password, ServerPort)
            If CommandEncoding IsNot Nothing Then client.Encoding = CommandEncoding
            ' Names are sent as given: no URL decoding of "%xx" in file names.
            client.Config.SanitizeUrlEncoding = False
            client.LegacyLogger = AddressOf WriteLog
            Try
                client.Connect()
            Catch ex As Exception
                client.Dispose()
                client = Nothing
                Throw Translate(ex)
            End Try
            wasConnected = True
            If client.SystemType IsNot Nothing AndAlso client.SystemType.StartsWith("WINDOWS", StringComparison.OrdinalIgnoreCase) Then
                FileInfoParser.FileParser = New WindowsFileParser
            Else
                FileInfoParser.FileParser = New UnixFileParser
            End If
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return client IsNot Nothing AndAlso client.IsConnected
            End Get
        End Property

        Public Sub Close()
            If client IsNot Nothing Then client.Disconnect()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If client IsNot Nothing Then
                client.Dispose()
                client = Nothing
            End If
        End Sub

        ''' <summary>The current working directory on the server.</summary>
        Public ReadOnly Property ServerDirectory As String
            Get
                Return Run(Function(c) c.GetWorkingDirectory())
            End Get
        End Property

        Public Sub ChangeWorkingDirectory(dir As String)
            Run(Sub(c) c.SetWorkingDirectory(dir))
        End Sub

        Public Function Exists(remoteFile As String) As Boolean
            Return Run(Function(c) c.FileExists(remoteFile))
        End Function

        Public Sub DownloadFile(localPath As String, remoteFile As String)
            Run(Sub(c)
                    c.Config.DownloadDataType = DataType()
                    If c.DownloadFile(localPath, remoteFile, FtpLocalExists.Overwrite) <> FtpStatus.Success Then
                        Throw New FTPException("Failed to download " & remoteFile)
                    End If
                End Sub)
        End Sub

        ''' <summary>A local file that cannot be opened (missing or locked) gives a FileTransferException "Failed to open ...".</summary>
        Public Sub UploadFile(localPath As String, remoteFile As String)
            Run(Sub(c)
                    Dim local As FileStream
                    Try
                        local = New FileStream(localPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Catch ex As Exception
                        Throw New FileTransferException("Failed to open file '" & localPath & "': " & ex.Message, ex)
                    End Try
                    Using local
                        c.Config.UploadDataType = DataType()
                        If c.UploadStream(local, remoteFile, FtpRemoteExists.NoCheck, False) <> FtpStatus.Success Then
                            Throw New FTPException("Failed to upload " & remoteFile)
                        End If
                    End Using
                End Sub)
        End Sub

        ''' <summary>Renames a file or a folder.</summary>
        Public Sub RenameFile(from As String, [to] As String)
            Run(Sub(c) c.Rename(from, [to]))
        End Sub

        Public Sub CreateDirectory(dir As String)
            Run(Sub(c) Command(c, "MKD " & dir, 257))
        End Sub

        Public Sub DeleteFile(remoteFile As String)
            Run(Sub(c) c.DeleteFile(remoteFile))
        End Sub

        ''' <summary>A plain RMD: fails while the folder still holds anything.</summary>
        Public Sub DeleteDirectory(dir As String)
            Run(Sub(c) Command(c, "RMD " & dir, 250))
        End Sub

        Private Sub Command(c As FtpClient, text As String, strictCode As Integer)
            Dim reply As FtpReply = c.Execute(text)
            If Not reply.Success OrElse (StrictReturnCodes AndAlso reply.Code <> CStr(strictCode)) Then
                Throw New FTPException(reply.Code & " " & If(reply.ErrorMessage <> "", reply.ErrorMessage, reply.Message))
            End If
        End Sub

        Private Function DataType() As FtpDataType
            Return If(TransferType = FTPTransferType.ASCII, FtpDataType.ASCII, FtpDataType.Binary)
        End Function

        Private Sub Run(work As Action(Of FtpClient))
            Run(Function(c)
                    work(c)
                    Return True
                End Function)
        End Sub

        ''' <summary>Runs work on the live connection; FluentFTP's errors come out as FTPException.</summary>
        Private Function Run(Of T)(work As Func(Of FtpClient, T)) As T
            If client Is Nothing OrElse Not client.IsConnected Then
                If wasConnected Then Throw New FTPConnectionClosedException("The connection to the server is closed")
                Throw New FTPException("Not connected to a server")
            End If
            Try
                Return work(client)
            Catch ex As Exception When Not TypeOf ex Is FTPException
                Throw Translate(ex)
            End Try
        End Function

        ''' <summary>The server's message (innermost error) as an FTPException; a lost connection as FTPConnectionClosedException.</summary>
        Private Function Translate(ex As Exception) As FTPException
            Dim message As String = ex.GetBaseException().Message
            If wasConnected AndAlso (client Is Nothing OrElse Not client.IsConnected) Then
                Return New FTPConnectionClosedException(message, ex)
            End If
            Return New FTPException(message, ex)
        End Function

        Private Shared Sub WriteLog(level As FtpTraceLevel, message As String)
            Dim file As String = LogFile
            If String.IsNullOrEmpty(file) Then Return
            If LogLevel < 1 AndAlso level = FtpTraceLevel.Verbose Then Return
            file = file.Replace("\"c, Path.DirectorySeparatorChar)
            Try
                SyncLock LogLock
                    Directory.CreateDirectory(Path.GetDirectoryName(file))
                    IO.File.AppendAllText(file, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & level.ToString() & " " & message & Environment.NewLine)
                End SyncLock
            Catch ex As Exception
                ' A log that cannot be written does not stop the transfer.
            End Try
        End Sub

    End Class

End Namespace
