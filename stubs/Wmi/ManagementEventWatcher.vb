' Stand-in for WMI (System.Management), which Mono does not implement: an event watcher for
' Win32_DeviceChangeEvent that polls DriveInfo.GetDrives() while started.
Imports System.IO
Imports System.Threading

Namespace System.Management

    Public Class WqlEventQuery

        Public ReadOnly Property QueryString As String

        Public Sub New(queryString As String)
            Me.QueryString = queryString
        End Sub

    End Class

    Public Class EventArrivedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' Raises EventArrived from a background thread whenever the list of drives differs from the
    ''' one seen at the previous poll (every 500 ms). Once Stop has returned, no event follows.
    ''' </summary>
    Public Class ManagementEventWatcher

        Private Const PollMilliseconds As Integer = 500

        Private ReadOnly query As WqlEventQuery
        Private poller As Thread
        Private stopSignal As ManualResetEvent

        Public Event EventArrived(sender As Object, e As EventArrivedEventArgs)

        Public Sub New(query As WqlEventQuery)
            Me.query = query
        End Sub

        Public Sub Start()
            If poller IsNot Nothing Then
                Return
            End If
            Dim signal As New ManualResetEvent(False)
            Dim known As String = DriveList()
            stopSignal = signal
            poller = New Thread(Sub() Poll(signal, known))
            poller.IsBackground = True
            poller.Start()
        End Sub

        ''' <summary>
        ''' Waits for an event being raised to finish, unless called from its handler.
        ''' </summary>
        Public Sub [Stop]()
            If poller Is Nothing Then
                Return
            End If
            stopSignal.Set()
            If poller IsNot Thread.CurrentThread Then
                poller.Join()
            End If
            poller = Nothing
        End Sub

        Private Sub Poll(signal As ManualResetEvent, known As String)
            While Not signal.WaitOne(PollMilliseconds)
                Dim current As String = DriveList()
                If current <> known Then
                    known = current
                    RaiseEvent EventArrived(Me, New EventArrivedEventArgs())
                End If
            End While
        End Sub

        Private Shared Function DriveList() As String
            Return String.Join(vbLf, DriveInfo.GetDrives().Select(Function(d) d.Name))
        End Function

    End Class

End Namespace
