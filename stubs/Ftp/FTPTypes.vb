' Stand-in for the FTP client library EnterpriseDT.Net.Ftp, which cannot be had here (the connection
' hands on to FluentFTP). The exceptions, the transfer type and the listing parser kinds it names.
Namespace EnterpriseDT.Net.Ftp

    Public Enum FTPTransferType
        ASCII
        BINARY
    End Enum

    ''' <summary>An FTP error; the message is the server's or FluentFTP's.</summary>
    Public Class FTPException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>A transfer that failed on the local side, e.g. "Failed to open ..." for an upload.</summary>
    Public Class FileTransferException
        Inherits FTPException

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>An operation on a connection that was closed or lost.</summary>
    Public Class FTPConnectionClosedException
        Inherits FTPException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>Holds the listing parser chosen for the server after login (Nothing before).</summary>
    Public Class FTPFileInfoParser
        Public Property FileParser As FTPFileParser
    End Class

    ''' <summary>The kind of directory listing a server gives; the kind tells its path style.</summary>
    Public MustInherit Class FTPFileParser
    End Class

    ''' <summary>Unix-style servers ("/" paths).</summary>
    Public Class UnixFileParser
        Inherits FTPFileParser
    End Class

    ''' <summary>A second Unix-style listing kind ("/" paths).</summary>
    Public Class UnixFileParser2
        Inherits FTPFileParser
    End Class

    ''' <summary>Windows servers ("\" paths).</summary>
    Public Class WindowsFileParser
        Inherits FTPFileParser
    End Class

End Namespace
