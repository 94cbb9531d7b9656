Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography

''' <summary>
''' Encrypts and decrypts single files with Rijndael (AES). The key has BitLen bits and is derived
''' from the password with PBKDF2. An encrypted file holds the salt, the IV, a check value of the
''' password, and the cipher text.
''' </summary>
Public Class clsCryptography
    Public Enum ALGO
        RIJNDAEL
    End Enum

    Public BitLen As Integer = 256

    Private Const SaltLength As Integer = 16
    Private Const CheckLength As Integer = 16
    Private Const Iterations As Integer = 10000
    ''' <summary>
    ''' Set by CreateCipher from the password and salt of the file at hand.
    ''' </summary>
    Private PasswordCheck As Byte()

    ''' <summary>
    ''' A source that cannot be read leaves no target: the caller finds the file missing or empty
    ''' and treats it as not copied.
    ''' </summary>
    Public Sub Encode(source As String, target As String, password As SecureString, algorithm As ALGO, bufferSize As Integer)
        Dim input As FileStream
        Try
            input = New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.Read, bufferSize)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return
        End Try
        Using input
            Dim salt(SaltLength - 1) As Byte
            Using random As New RNGCryptoServiceProvider
                random.GetBytes(salt)
            End Using
            Using cipher As Rijndael = CreateCipher(password, salt, Nothing)
                cipher.GenerateIV()
                Using output As New FileStream(target, FileMode.Create, FileAccess.Write)
                    output.Write(salt, 0, salt.Length)
                    output.Write(cipher.IV, 0, cipher.IV.Length)
                    output.Write(PasswordCheck, 0, CheckLength)
                    Using encryptor As New CryptoStream(output, cipher.CreateEncryptor(), CryptoStreamMode.Write)
                        input.CopyTo(encryptor, bufferSize)
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Throws a CryptographicException for a wrong password; the target is then not written.
    ''' </summary>
    Public Sub Decode(source As String, target As String, password As SecureString, algorithm As ALGO, bufferSize As Integer)
        Using input As New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.Read, bufferSize)
            Dim salt(SaltLength - 1) As Byte
            Dim iv(15) As Byte
            Dim check(CheckLength - 1) As Byte
            input.Read(salt, 0, salt.Length)
            input.Read(iv, 0, iv.Length)
            input.Read(check, 0, check.Length)
            Using cipher As Rijndael = CreateCipher(password, salt, iv)
                If Not CType(check, IStructuralEquatable).Equals(PasswordCheck, StructuralComparisons.StructuralEqualityComparer) Then
                    Throw New CryptographicException("Das Passwort ist falsch.")
                End If
                Dim partFile As String = target & ".part"
                Try
                    Using output As New FileStream(partFile, FileMode.Create, FileAccess.Write)
                        Using decryptor As New CryptoStream(input, cipher.CreateDecryptor(), CryptoStreamMode.Read)
                            decryptor.CopyTo(output, bufferSize)
                        End Using
                    End Using
                    If File.Exists(target) Then File.Delete(target)
                    File.Move(partFile, target)
                Finally
                    If File.Exists(partFile) Then File.Delete(partFile)
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Derives the key and the password check value from password and salt.
    ''' </summary>
    Private Function CreateCipher(password As SecureString, salt As Byte(), iv As Byte()) As Rijndael
        Dim plainPassword As IntPtr = Marshal.SecureStringToGlobalAllocUnicode(password)
        Try
            Using derive As New Rfc2898DeriveBytes(Marshal.PtrToStringUni(plainPassword), salt, Iterations)
                Dim cipher As Rijndael = Rijndael.Create()
                cipher.BlockSize = 128
                cipher.KeySize = BitLen
                cipher.Key = derive.GetBytes(BitLen \ 8)
                PasswordCheck = derive.GetBytes(CheckLength)
                If iv IsNot Nothing Then cipher.IV = iv
                Return cipher
            End Using
        Finally
            Marshal.ZeroFreeGlobalAllocUnicode(plainPassword)
        End Try
    End Function
End Class
