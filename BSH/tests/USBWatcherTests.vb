Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drive arrival and removal through a loop-mounted ext4 image (needs root, e2fsprogs and mount).
''' </summary>
Public Class USBWatcherTests
    ''' <summary>
    ''' Runs the command to its end and returns what it printed.
    ''' </summary>
    Private Shared Function Run(command As String, arguments As String) As String
        ' Output is read to its end before WaitForExit, so a child that fills the pipe cannot
        ' leave both sides waiting.
        Using p As Process = Process.Start(New ProcessStartInfo(command, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' Any non-zero exit fails the test and names the full command line.
            Assert.True(p.ExitCode = 0, command & " " & arguments & " failed")
            ' Trimmed so the UUID from blkid compares without its newline.
            Return output.Trim()
        End Using
    End Function

    ''' <summary>
    ''' Waits at most 5 seconds (the watcher polls every 500 ms) for the list to hold the item.
    ''' </summary>
    Private Shared Function Arrives(list As List(Of String), item As String) As Boolean
        Dim limit As Date = Now.AddSeconds(5)
        While Now < limit
            ' Locked because the watcher's handlers add to the lists from another thread.
            SyncLock list
                If list.Contains(item) Then Return True
            End SyncLock
            Thread.Sleep(50)
        End While
        Return False
    End Function

    <Fact>
    Public Sub MountAndUnmountRaiseEventsUntilStopped()
        Dim work As String = Path.Combine(Path.GetTempPath(), "bshtest", Guid.NewGuid().ToString("N"))
        Dim image As String = Path.Combine(work, "volume.img")
        Dim mountPoint As String = Path.Combine(work, "mnt")
        Directory.CreateDirectory(mountPoint)
        ' An 8 MB image file, formatted below with the label BSHVOL, which the event is expected
        ' to carry as VolumeName.
        Run("truncate", "-s 8M " & image)
        Run("mkfs.ext4", "-q -F -L BSHVOL " & image)
        ' The filesystem UUID is what the test expects as VolumeSerial.
        Dim uuid As String = Run("blkid", "-o value -s UUID " & image)

        Dim added As New List(Of String), removed As New List(Of String)
        Dim watcher As New USBWatcher
        AddHandler watcher.DeviceAdded, Sub(sender, e)
                                            SyncLock added
                                                ' Two entries: the bare DriveLetter that Arrives
                                                ' waits for, and one joining all three fields that
                                                ' the Assert.Contains after the mount checks.
                                                added.Add(e.DriveLetter)
                                                added.Add(e.DriveLetter & " " & e.VolumeName & " " & e.VolumeSerial)
                                            End SyncLock
                                        End Sub
        AddHandler watcher.DeviceRemoved, Sub(sender, e)
                                              SyncLock removed
                                                  removed.Add(e.DriveLetter)
                                              End SyncLock
                                          End Sub
        ' Tracks whether the image is mounted, so the Finally unmounts only then and the work
        ' folder can be deleted.
        Dim mounted As Boolean = False
        ' Started before the mount, so the baseline snapshot lacks the new disk and the mount
        ' shows up as a higher disk count.
        watcher.StartWatching()
        Try
            Run("mount", "-o loop " & image & " " & mountPoint)
            mounted = True
            ' DriveLetter carries the WMI DeviceID, which here is expected to equal the mount
            ' point path.
            Assert.True(Arrives(added, mountPoint), "no DeviceAdded for " & mountPoint)
            Assert.Contains(mountPoint & " BSHVOL " & uuid, added)
            Run("umount", mountPoint)
            mounted = False
            Assert.True(Arrives(removed, mountPoint), "no DeviceRemoved for " & mountPoint)

            ' After stopping, the list is cleared and the image mounted again; Arrives then waits
            ' its full 5 seconds and must find nothing.
            watcher.StopWatching()
            SyncLock added
                added.Clear()
            End SyncLock
            Run("mount", "-o loop " & image & " " & mountPoint)
            mounted = True
            Assert.False(Arrives(added, mountPoint), "DeviceAdded after StopWatching")
        Finally
            watcher.StopWatching()
            If mounted Then Run("umount", mountPoint)
            Directory.Delete(work, True)
        End Try
    End Sub
End Class
