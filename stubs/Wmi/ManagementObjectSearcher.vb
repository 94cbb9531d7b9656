' Stand-in for WMI (System.Management), which Mono does not implement: answers
' "Select * from Win32_LogicalDisk" with one ManagementObject per DriveInfo.GetDrives() entry,
' whose VolumeName and VolumeSerialNumber are the LABEL and UUID that blkid reads from the device
' mounted there (per /proc/mounts).
Imports System.IO

Namespace System.Management

    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private ReadOnly queryString As String

        Public Sub New(queryString As String)
            Me.queryString = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim rows As New List(Of ManagementObject)
            Dim devices As Dictionary(Of String, String) = MountedDevices()
            For Each drive As DriveInfo In DriveInfo.GetDrives()
                Dim mountPoint As String = DeviceId(drive.Name)
                Dim device As String = Nothing
                devices.TryGetValue(mountPoint, device)
                rows.Add(New ManagementObject(New List(Of PropertyData) From {
                    New PropertyData("DeviceID", mountPoint),
                    New PropertyData("VolumeName", BlockDeviceTag(device, "LABEL")),
                    New PropertyData("VolumeSerialNumber", BlockDeviceTag(device, "UUID"))
                }))
            Next
            Return New ManagementObjectCollection(rows)
        End Function

        ''' <summary>Holds no WMI handle here, so there is nothing to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>
        ''' Drops one trailing separator: "C:\" gives "C:", "/mnt/x/" gives "/mnt/x"; "/" stays.
        ''' </summary>
        Private Shared Function DeviceId(name As String) As String
            If name.Length > 1 AndAlso (name.EndsWith("\") OrElse name.EndsWith("/")) Then
                Return name.Substring(0, name.Length - 1)
            End If
            Return name
        End Function

        ''' <summary>
        ''' The device that /proc/mounts gives for each mount point (the last mount there wins).
        ''' The table writes a space in a path as \040.
        ''' </summary>
        Private Shared Function MountedDevices() As Dictionary(Of String, String)
            Dim devices As New Dictionary(Of String, String)
            Try
                For Each line As String In File.ReadAllLines("/proc/mounts")
                    Dim fields As String() = line.Split(" "c)
                    If fields.Length > 1 Then devices(fields(1).Replace("\040", " ")) = fields(0).Replace("\040", " ")
                Next
            Catch ex As IOException
            End Try
            Return devices
        End Function

        ''' <summary>
        ''' The tag ("LABEL", "UUID") that "blkid -o value -s tag device" prints, or Nothing where
        ''' the drive has no block device (proc, sysfs, tmpfs) or the device has no such tag.
        ''' </summary>
        Private Shared Function BlockDeviceTag(device As String, tag As String) As Object
            If device Is Nothing OrElse Not device.StartsWith("/dev/") Then Return Nothing
            Try
                Using blkid As Process = Process.Start(New ProcessStartInfo("blkid", "-o value -s " & tag & " """ & device & """") With {
                    .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
                    Dim value As String = blkid.StandardOutput.ReadToEnd().Trim()
                    blkid.WaitForExit()
                    If value = "" Then Return Nothing
                    Return value
                End Using
            Catch ex As ComponentModel.Win32Exception
                Return Nothing
            End Try
        End Function

    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly rows As List(Of ManagementObject)

        Friend Sub New(rows As List(Of ManagementObject))
            Me.rows = rows
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return rows.GetEnumerator()
        End Function

        ''' <summary>Holds no WMI enumerator here, so there is nothing to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class ManagementObject

        Public ReadOnly Property Properties As PropertyDataCollection

        Friend Sub New(values As List(Of PropertyData))
            Properties = New PropertyDataCollection(values)
        End Sub

        ''' <summary>
        ''' The value of the named property (names ignore case, as in WMI).
        ''' </summary>
        Default Public ReadOnly Property Item(name As String) As Object
            Get
                For Each pd As PropertyData In Properties
                    If String.Equals(pd.Name, name, StringComparison.OrdinalIgnoreCase) Then
                        Return pd.Value
                    End If
                Next
                Throw New ArgumentException("Not found", NameOf(name))
            End Get
        End Property

    End Class

    Public Class PropertyDataCollection
        Implements IEnumerable

        Private ReadOnly values As List(Of PropertyData)

        Friend Sub New(values As List(Of PropertyData))
            Me.values = values
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return values.GetEnumerator()
        End Function

    End Class

    Public Class PropertyData

        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Friend Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub

    End Class

End Namespace
