''' <summary>
''' The user id created at the program's start (My.Settings, saved per user).
''' </summary>
Public Class TelemetryTests
    <Fact>
    Public Sub UserIdIsCreatedOnceAndKept()
        Dim settings As Global.My.MySettings = Global.My.MySettings.Default
        settings.UniqueUserId = ""
        settings.Save()

        modTelemetry.InitAppStart()
        Dim id As String = settings.UniqueUserId
        Assert.True(Guid.TryParse(id, Nothing), "no id: " & id)
        Assert.Equal(id, New Global.My.MySettings().UniqueUserId)

        ' A later start reads the saved id and keeps it.
        settings.Reload()
        modTelemetry.InitAppStart()
        Assert.Equal(id, settings.UniqueUserId)
        Assert.Equal(id, New Global.My.MySettings().UniqueUserId)
    End Sub
End Class
