Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Decrypts values that were protected with the Windows data protection API.
''' </summary>
Public Class Crypto
    ''' <summary>
    ''' text is the Base64 of the protected bytes of a UTF-16 string. Returns an empty SecureString
    ''' where it cannot be decrypted.
    ''' </summary>
    Public Shared Function DecryptString(text As String, scope As DataProtectionScope) As SecureString
        Dim result As New SecureString
        Try
            For Each c As Char In Encoding.Unicode.GetString(ProtectedData.Unprotect(Convert.FromBase64String(text), Nothing, scope))
                result.AppendChar(c)
            Next
        Catch ex As Exception
            result.Clear()
        End Try
        Return result
    End Function
End Class
