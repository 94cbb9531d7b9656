' Reports drives appearing and disappearing by comparing snapshots of Win32_LogicalDisk instances
' keyed by DeviceID. StartWatching stores the first snapshot in pnpCol and then subscribes to
' Win32_DeviceChangeEvent. Each handled change event takes a fresh snapshot, and the change in
' count decides whether ProcessArrival or ProcessRemoval compares it with pnpCol key by key. Each
' drive found raises DeviceAdded or DeviceRemoved with its letter, volume name and serial, and the
' fresh snapshot replaces pnpCol.
Imports System.Management

Namespace BSH.Main

    Public Class USBWatcher

        ''' <summary>
        ''' Declared WithEvents so the Handles clause on arrive_EventArrived attaches to the watcher
        ''' that StartWatching assigns here.
        ''' </summary>
        Private WithEvents Watcher As ManagementEventWatcher

        Public Event DeviceAdded(sender As Object, e As USBWatcherEventArgs)
        Public Event DeviceRemoved(sender As Object, e As USBWatcherEventArgs)

        ''' <summary>
        ''' Last known snapshot, keyed by DeviceID, that each event is compared against; it stays
        ''' Nothing until StartWatching runs.
        ''' </summary>
        Private pnpCol As Dictionary(Of String, ManagementObject)
        ''' <summary>
        ''' 0 while idle, 1 while an event is being handled; it changes only through Interlocked.
        ''' </summary>
        Private inEvent As Integer = 0

        Public Sub StartWatching()

            ' The baseline must exist before the watcher starts, because the handler reads
            ' pnpCol.Count.
            pnpCol = GetUSBDevices()

            'Start watching
            '  Creating an Instance of the WqlEventQuery class
            Dim query As New WqlEventQuery("Select * from Win32_DeviceChangeEvent")

            '  Creating an Instance of the Management Event Watcher class 
            '  and attaching it to the arrive object 
            Watcher = New ManagementEventWatcher(query)

            '  Start the event watcher 
            Watcher.Start()
        End Sub

        Public Sub StopWatching()

            ' Watcher is assigned only in StartWatching, so that method must run first.
            Watcher.Stop()

        End Sub

        Private Function GetUSBDevices() As Dictionary(Of String, ManagementObject)

            Dim returnCol As New Dictionary(Of String, ManagementObject)

            ' Every logical disk is listed, not only removable ones, so fixed and mapped drives
            ' are in both snapshots; only changes in the set matter.
            Using searcher As New ManagementObjectSearcher("Select * from Win32_LogicalDisk")

                Using USBDevices As ManagementObjectCollection = searcher.Get()

                    For Each mo As ManagementObject In USBDevices
                        If Not returnCol.ContainsKey(mo.Item("DeviceID").ToString()) Then
                            returnCol.Add(mo.Item("DeviceID").ToString(), mo)
                        End If
                    Next
                End Using
            End Using

            Return returnCol
        End Function

        Private Sub arrive_EventArrived(ByVal sender As Object, ByVal e As EventArrivedEventArgs) _
           Handles Watcher.EventArrived

            ' Events arriving while one is being handled are dropped, not queued. The check and
            ' the set are one atomic step, so two handlers never run together.
            If Threading.Interlocked.CompareExchange(inEvent, 1, 0) = 0 Then

                Dim col As Dictionary(Of String, ManagementObject) = GetUSBDevices()
                Dim newColCount As Integer = col.Count
                ' Example: pnpCol holds C: and D: and the new query returns C:, D: and E:; 3 > 2,
                ' so ProcessArrival reports E:.
                Dim prevColCount As Integer = pnpCol.Count
                ' With equal counts nothing is raised and pnpCol is kept, so a removal and an
                ' arrival caught by the same event go unreported.
                If newColCount > prevColCount Then
                    ProcessArrival(col)
                ElseIf newColCount < prevColCount Then
                    ProcessRemoval(col)
                ElseIf newColCount = prevColCount Then
                    'Do nothing this is most likely the drive letter changing
                End If

                ' If anything above throws, this reset is skipped and inEvent stays 1, so every
                ' later event is dropped.
                Threading.Interlocked.Exchange(inEvent, 0)
            End If
        End Sub

        Private Sub ProcessArrival(col As Dictionary(Of String, ManagementObject))
            For Each kvp As KeyValuePair(Of String, ManagementObject) In col
                ' A larger count means at least one key is missing from pnpCol, so at least one
                ' DeviceAdded is raised.
                If Not pnpCol.ContainsKey(kvp.Key) Then
                    Dim e As New USBWatcherEventArgs(kvp.Value("DeviceID").ToString(), SafeString(kvp.Value("VolumeName")), SafeString(kvp.Value("VolumeSerialNumber")))
                    RaiseEvent DeviceAdded(Me, e)
                    ' Replaces the baseline with the new snapshot; the loop keeps enumerating col.
                    pnpCol = col
                End If
            Next
        End Sub

        Private Sub ProcessRemoval(col As Dictionary(Of String, ManagementObject))
            ' Enumerates the old snapshot; reassigning pnpCol below does not change the dictionary
            ' this loop already holds.
            For Each kvp As KeyValuePair(Of String, ManagementObject) In pnpCol
                If Not col.ContainsKey(kvp.Key) Then
                    ' Values come from the old snapshot's object, because the drive is no longer
                    ' in col.
                    Dim e As New USBWatcherEventArgs(kvp.Value("DeviceID").ToString(), SafeString(kvp.Value("VolumeName")), SafeString(kvp.Value("VolumeSerialNumber")))
                    RaiseEvent DeviceRemoved(Me, e)
                    pnpCol = col
                End If
            Next
        End Sub

#Region " Helper functions "

        ''' <summary>
        ''' Turns a WMI property value into text for the event args; Nothing becomes "???".
        ''' </summary>
        Private Function SafeString(obj As Object) As String

            If obj Is Nothing Then
                Return "???"
            ElseIf obj.GetType() Is GetType(String) Then
                Return DirectCast(obj, String)
            Else
                Return obj.ToString()
            End If
        End Function

        Private Sub DebugProperties(mo As ManagementObject)
            Dim pdc As PropertyDataCollection = mo.Properties
            Dim pd As PropertyData
            For Each pd In pdc
                If pd.Value IsNot Nothing Then
                    Console.WriteLine("{0} {1}", pd.Name, If(pd.Value IsNot Nothing, pd.Value.ToString(), "Nothing"))
                End If
            Next
        End Sub
#End Region


        ''' <summary>
        ''' Carries one drive's DeviceID as DriveLetter, plus VolumeName and VolumeSerial, which are
        ''' "???" when WMI returned no value.
        ''' </summary>
        Public Class USBWatcherEventArgs
            Inherits EventArgs

            Private _DriveLetter As String
            Public Property DriveLetter As String
                Get
                    Return _DriveLetter
                End Get
                Set(value As String)
                    _DriveLetter = value
                End Set
            End Property

            Private _VolumeName As String
            Public Property VolumeName As String
                Get
                    Return _VolumeName
                End Get
                Set(value As String)
                    _VolumeName = value
                End Set
            End Property

            Private _VolumeSerial As String
            Public Property VolumeSerial As String
                Get
                    Return _VolumeSerial
                End Get
                Set(value As String)
                    _VolumeSerial = value
                End Set
            End Property

            Friend Sub New(drv As String, vol As String, ser As String)
                Me.DriveLetter = drv
                Me.VolumeName = vol
                Me.VolumeSerial = ser
            End Sub

        End Class

    End Class
End Namespace
