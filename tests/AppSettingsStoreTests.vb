''' <summary>
''' Checks that AppSettingsStore.Load returns usable defaults instead of failing, rewrites old or
''' blank device labels to the current ones, and reads back what Save wrote. Each test instance gets
''' its own empty temporary folder from FormDriver.NewFolder, so settings files never collide. The
''' first test runs three Load checks in order against one path: absent, truncated JSON, then a JSON
''' null.
''' </summary>
Public Class AppSettingsStoreTests
    Private ReadOnly _folder As String = FormDriver.NewFolder()

    <Fact>
    Public Sub LoadGivesDefaultsForAMissingMalformedOrNullFile()
        Dim settingsPath = Path.Combine(_folder, "settings.json")
        Assert.Equal("DirectShow", AppSettingsStore.Load(settingsPath).Host)

        ' Truncated JSON must not throw; Load still returns settings whose Fps is the default 30.
        File.WriteAllText(settingsPath, "{ ""Fps"": ")
        Assert.Equal("30", AppSettingsStore.Load(settingsPath).Fps)

        File.WriteAllText(settingsPath, "null")
        Assert.Equal("(None)", AppSettingsStore.Load(settingsPath).RecordingDevice)
    End Sub

    <Fact>
    Public Sub LoadNormalisesLegacyAndBlankDeviceNames()
        Dim settingsPath = Path.Combine(_folder, "settings.json")
        ' Legacy labels are rewritten, while ordinary values such as Fps pass through unchanged.
        File.WriteAllText(settingsPath, "{ ""RecordingDevice"": ""(KHONG CO)"", ""PlaybackDevice"": ""(Khong ho tro)"", ""Fps"": ""60"" }")
        Dim loaded = AppSettingsStore.Load(settingsPath)
        Assert.Equal("(Not available)", loaded.RecordingDevice)
        Assert.Equal("(Not supported)", loaded.PlaybackDevice)
        Assert.Equal("60", loaded.Fps)

        ' A retired label and a JSON null both end up as (None).
        File.WriteAllText(settingsPath, "{ ""RecordingDevice"": ""(khong dung)"", ""PlaybackDevice"": null }")
        loaded = AppSettingsStore.Load(settingsPath)
        Assert.Equal("(None)", loaded.RecordingDevice)
        Assert.Equal("(None)", loaded.PlaybackDevice)
    End Sub

    <Fact>
    Public Sub SaveCreatesTheFolderAndLoadReadsItBack()
        ' The nested folder does not exist yet, so Save has to create it.
        Dim settingsPath = Path.Combine(_folder, "new", "settings.json")
        AppSettingsStore.Save(settingsPath, New AppSettings With {.Host = "Windows WASAPI", .UsePlayback = True, .LastOutputDir = "/videos"})

        Dim loaded = AppSettingsStore.Load(settingsPath)
        Assert.Equal("Windows WASAPI", loaded.Host)
        Assert.True(loaded.UsePlayback)
        Assert.Equal("/videos", loaded.LastOutputDir)
    End Sub
End Class
