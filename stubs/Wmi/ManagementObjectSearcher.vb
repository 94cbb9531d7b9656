' Stand-in for WMI (System.Management), which Mono does not implement: answers
' "Select * from Win32_LogicalDisk" with one ManagementObject per DriveInfo.GetDrives() entry.
Imports System.IO

Namespace System.Management

    Public Class ManagementObjectSearcher

        Private ReadOnly queryString As String

        Public Sub New(queryString As String)
            Me.queryString = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim rows As New List(Of ManagementObject)
            For Each drive As DriveInfo In DriveInfo.GetDrives()
                rows.Add(New ManagementObject(New List(Of PropertyData) From {
                    New PropertyData("DeviceID", DeviceId(drive.Name)),
                    New PropertyData("VolumeName", VolumeLabel(drive)),
                    New PropertyData("VolumeSerialNumber", Nothing)
                }))
            Next
            Return New ManagementObjectCollection(rows)
        End Function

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
        ''' Nothing where the drive's label cannot be read (a drive that is not ready, for one).
        ''' </summary>
        Private Shared Function VolumeLabel(drive As DriveInfo) As Object
            Try
                Return drive.VolumeLabel
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable

        Private ReadOnly rows As List(Of ManagementObject)

        Friend Sub New(rows As List(Of ManagementObject))
            Me.rows = rows
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return rows.GetEnumerator()
        End Function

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
