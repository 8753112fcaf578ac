''' <summary>
''' Tests that do not play: formats, the WMP version and the log. Player is shared state, so every test
''' runs alone (-parallel none).
''' </summary>
Public Class PlayerTests

    <Fact>
    Public Sub FormatsAreTheirExtensions()
        Assert.Equal(12, Player.SupportFormats.Length)
        Assert.True(Player.IsSupportedFormat("/music/Song.MP3"))
        Assert.True(Player.IsSupportedFormat("a.oga"))
        Assert.False(Player.IsSupportedFormat("notes.txt"))
        Assert.False(Player.IsSupportedFormat("README"))
    End Sub

    <Fact>
    Public Sub VersionIsLogged()
        Dim version As String = Player.GetWMPVersion()

        Assert.NotEqual(String.Empty, version)
        Assert.StartsWith(Config.UserAppLogDir, Config.LogFile)
        Assert.Contains("Windows Media Player version: " & version, File.ReadAllText(Config.LogFile))
    End Sub

End Class
