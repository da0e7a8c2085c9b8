Imports System.IO

Public Class RecordingPathHelperTests
    <Fact>
    Public Sub PrepareReplacesAnOldStampWithOneNewStamp()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim paths = RecordingPathHelper.Prepare(Path.Combine(dir, "clip_20200101_101010.mp4"), dir)

        Dim finalName = Path.GetFileName(paths.FinalVideoPath)
        Assert.Matches("^clip_\d{8}_\d{6}\.mp4$", finalName)
        Assert.NotEqual("clip_20200101_101010.mp4", finalName)
        Assert.Equal(Path.Combine(dir, Path.GetFileNameWithoutExtension(finalName) & ".video.mp4"), paths.RawVideoPath)
        Assert.Equal(Path.Combine(dir, Path.GetFileNameWithoutExtension(finalName) & ".audio.mp3"), paths.RawAudioPath)
    End Sub
End Class
