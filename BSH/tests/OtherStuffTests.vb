Imports System.IO

''' <summary>
''' The path, size, localized-path and Vista helpers of modOtherStuff.
''' </summary>
Public Class OtherStuffTests
    <Fact>
    Public Sub PathAndSizeHelpers()
        ' The test expects backslashes turned into forward slashes, a leading slash added and a
        ' trailing one dropped, so a lone "\" comes back as an empty string.
        Assert.Equal("/backup", modOtherStuff.CorrectFTPPath("backup\"))
        Assert.Equal("/a/b", modOtherStuff.CorrectFTPPath("/a/b"))
        Assert.Equal("", modOtherStuff.CorrectFTPPath("\"))

        Assert.Equal("Docs", modOtherStuff.getRealDirectoryName("C:\Data\Docs\"))
        Assert.Equal("Docs", modOtherStuff.getRealDirectoryName("Docs"))

        ' 1536 bytes is 1.5 KB, yet the expected text is "2 KB" with no decimals; only the GB case
        ' is expected in the culture's two-decimal format.
        Assert.Equal("500 Bytes", modOtherStuff.getFileSize(500))
        Assert.Equal("2 KB", modOtherStuff.getFileSize(1536))
        Assert.Equal("3 MB", modOtherStuff.getFileSize(3 * 1048576L))
        Assert.Equal((5.0).ToString("n2") & " GB", modOtherStuff.getFileSize(5368709120L))
    End Sub

    <Fact>
    Public Sub LocalizedPathReplacesJunctionOnlyWhenSwitchedOn()
        ' A GUID folder gives each run a fresh catalogue, which the BackupEngine constructor
        ' creates with its tables, folderjunctiontable among them.
        Dim work As String = Path.Combine(Path.GetTempPath(), "bshtest", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(work)
        GlobalBackup = New BSH.Engine.BackupEngine(Path.Combine(work, "catalogue.db"))
        Using conn As SQLite.SQLiteConnection = GlobalBackup.GetDatabaseConnection()
            conn.Open()
            ' Maps the junction segment "Eigene Dateien" to the folder name "Dokumente".
            Using command As New SQLite.SQLiteCommand("INSERT INTO folderjunctiontable (junction, folder) VALUES (@junction, @folder)", conn)
                command.Parameters.AddWithValue("@junction", "Eigene Dateien")
                command.Parameters.AddWithValue("@folder", "Dokumente")
                command.ExecuteNonQuery()
            End Using
        End Using

        ' Switched off, the path is expected back untouched, with its backslashes.
        GlobalBackup.DatabaseConfiguration.showlocalizedpath = False
        Assert.Equal("\Users\ann\Eigene Dateien\x\", modOtherStuff.GetLocalizedPath("\Users\ann\Eigene Dateien\x\"))
        GlobalBackup.DatabaseConfiguration.showlocalizedpath = True
        ' Switched on, the junction segment is expected to be replaced and the leading and
        ' trailing backslashes dropped.
        Assert.Equal("Users\ann\Dokumente\x", modOtherStuff.GetLocalizedPath("\Users\ann\Eigene Dateien\x\"))
        ' A path with no stored junction still loses its leading backslash.
        Assert.Equal("Users\ann\Bilder", modOtherStuff.GetLocalizedPath("\Users\ann\Bilder"))
    End Sub

    <Fact>
    Public Sub VistaEffectsLeaveFormAndButtonAloneOffWindows()
        Application.DoEvents() ' opens the X display first, see RendererTests
        Using form As New Form, button As New Button
            form.Controls.Add(button)
            modOtherStuff.VistaEffects.MakeWindowGlass(form, New modOtherStuff.VistaEffects.MARGINS With {.Top = 10})
            modOtherStuff.VistaEffects.AddShieldToButton(button)
            ' The two calls are expected to leave the button style as it was and to create no
            ' window handles.
            Assert.Equal(FlatStyle.Standard, button.FlatStyle)
            Assert.False(form.IsHandleCreated)
            Assert.False(button.IsHandleCreated)
        End Using
    End Sub
End Class
