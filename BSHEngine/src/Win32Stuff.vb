Imports System.Runtime.InteropServices

''' <summary>
''' Keeps Windows from going to sleep while a backup runs.
''' </summary>
Public Class Win32Stuff
    Private Const ES_CONTINUOUS As UInteger = &H80000000UI
    Private Const ES_SYSTEM_REQUIRED As UInteger = &H1UI

    <DllImport("kernel32.dll")>
    Private Shared Function SetThreadExecutionState(esFlags As UInteger) As UInteger
    End Function

    Public Shared Sub KeepSystemAwake()
        SetExecutionState(ES_CONTINUOUS Or ES_SYSTEM_REQUIRED)
    End Sub

    Public Shared Sub AllowSystemSleep()
        SetExecutionState(ES_CONTINUOUS)
    End Sub

    ''' <summary>
    ''' Does nothing where kernel32 is missing.
    ''' </summary>
    Private Shared Sub SetExecutionState(flags As UInteger)
        Try
            SetThreadExecutionState(flags)
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
        End Try
    End Sub
End Class
