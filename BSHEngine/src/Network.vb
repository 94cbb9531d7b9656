Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security

''' <summary>
''' Registers credentials for a network share (Windows only).
''' </summary>
Public Class Network
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Class NETRESOURCE
        Public dwScope As Integer
        Public dwType As Integer
        Public dwDisplayType As Integer
        Public dwUsage As Integer
        Public lpLocalName As String
        Public lpRemoteName As String
        Public lpComment As String
        Public lpProvider As String
    End Class

    Private Const RESOURCETYPE_DISK As Integer = 1

    <DllImport("mpr.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function WNetAddConnection2(netResource As NETRESOURCE, password As String, username As String, flags As Integer) As Integer
    End Function

    ''' <summary>
    ''' Connects the share of the UNC path ("\\server\share\folder" gives "\\server\share") with
    ''' the given user. Throws a Win32Exception when Windows refuses.
    ''' </summary>
    Public Shared Sub EnsureCredentials(path As String, user As String, password As SecureString)
        Dim parts As String() = path.TrimStart("\"c).Split("\"c)
        Dim share As New NETRESOURCE With {.dwType = RESOURCETYPE_DISK, .lpRemoteName = "\\" & parts(0) & "\" & parts(1)}
        Dim plainPassword As IntPtr = Marshal.SecureStringToGlobalAllocUnicode(password)
        Try
            Dim result As Integer = WNetAddConnection2(share, Marshal.PtrToStringUni(plainPassword), user, 0)
            If result <> 0 Then Throw New Win32Exception(result)
        Finally
            Marshal.ZeroFreeGlobalAllocUnicode(plainPassword)
        End Try
    End Sub
End Class
