Imports System.IO

''' <summary>
''' Stand-in for the Windows Volume Shadow Copy service, which this machine does not have: instead
''' of copying from a snapshot, it copies the file while other programs hold it open for writing.
''' </summary>
Public Class VSS
    ''' <summary>
    ''' Copies source to target. On failure sets ex and returns False.
    ''' </summary>
    Public Shared Function PerformVSSCopy(source As String, target As String, ByRef ex As Exception) As Boolean
        Try
            Using input As New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using output As New FileStream(target, FileMode.Create, FileAccess.Write)
                    input.CopyTo(output)
                End Using
            End Using
            Return True
        Catch copyException As Exception
            ex = copyException
            Return False
        End Try
    End Function
End Class
