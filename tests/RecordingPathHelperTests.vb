''' <summary>
''' Checks how RecordingPathHelper.Prepare turns a seed path into a fresh timestamped final .mp4
''' name, with the raw video and mp3 names beside it. An existing date_time stamp is replaced
''' instead of a second one being added. A name without a folder, or a blank seed, lands in the
''' default output directory derived from the application folder, which Prepare creates.
''' </summary>
Public Class RecordingPathHelperTests
    Private ReadOnly _folder As String = FormDriver.NewFolder()
    Private ReadOnly _defaultFolder As String = RecordingPathHelper.GetDefaultOutputDirectory(AppContext.BaseDirectory)

    <Fact>
    Public Sub PrepareReplacesAnOldStampWithOneNewStamp()
        Dim paths = RecordingPathHelper.Prepare(Path.Combine(_folder, "clip_20200101_101010.mp4"), _folder)

        Dim finalName = Path.GetFileName(paths.FinalVideoPath)
        Assert.Matches("^clip_\d{8}_\d{6}\.mp4$", finalName)
        Assert.NotEqual("clip_20200101_101010.mp4", finalName)
        Assert.Equal(Path.Combine(_folder, Path.GetFileNameWithoutExtension(finalName) & ".video.mp4"), paths.RawVideoPath)
        Assert.Equal(Path.Combine(_folder, Path.GetFileNameWithoutExtension(finalName) & ".audio.mp3"), paths.RawAudioPath)
    End Sub

    <Fact>
    Public Sub PrepareSendsABareNameAndABlankSeedToTheDefaultFolder()
        Dim bare = RecordingPathHelper.Prepare("take_1_2.mkv", _folder)
        Assert.Equal(_defaultFolder, Path.GetDirectoryName(bare.FinalVideoPath))
        ' The digits in take_1_2 are kept because they are not an eight-and-six digit stamp, and
        ' .mkv becomes .mp4.
        Assert.Matches("^take_1_2_\d{8}_\d{6}\.mp4$", Path.GetFileName(bare.FinalVideoPath))

        Dim blank = RecordingPathHelper.Prepare("   ", _folder)
        Assert.Equal(_defaultFolder, Path.GetDirectoryName(blank.FinalVideoPath))
        Assert.Matches("^screen_\d{8}_\d{6}\.mp4$", Path.GetFileName(blank.FinalVideoPath))
        Assert.True(Directory.Exists(_defaultFolder))
    End Sub
End Class
