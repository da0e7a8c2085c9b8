''' <summary>
''' The launch rules and probes that recording rests on, with the ffmpeg stand-in the build put
''' beside the tests.
''' </summary>
Public Class FfmpegServiceTests
    Private Const Mic As String = "Microphone (Stand-in Audio)"
    Private Const StereoMix As String = "Stereo Mix (Stand-in Audio)"
    ''' <summary>
    ''' Built on the test output folder, where the service looks for core/ffmpeg.exe and the WASAPI
    ''' capture helper.
    ''' </summary>
    Private ReadOnly _service As New FfmpegService(AppContext.BaseDirectory)

    ''' <summary>
    ''' Leaves Host at its default, which the mixed case below shows opens devices through dshow,
    ''' and returns only the argument string so assertions can match ffmpeg's command line.
    ''' </summary>
    Private Function AudioArguments(useMic As Boolean, recordingDevice As String, usePlayback As Boolean, playbackDevice As String) As String
        Dim settings As New AppSettings With {.UseMic = useMic, .RecordingDevice = recordingDevice, .UsePlayback = usePlayback, .PlaybackDevice = playbackDevice}
        Return _service.BuildAudioLaunchSpec(settings, "/out/a.mp3").Arguments
    End Function

    <Fact>
    Public Sub AudioSpecOpensEachChosenDeviceOnceAndMixesTwo()
        Dim micOnly = AudioArguments(True, Mic, False, StereoMix)
        Assert.Contains($"-i audio=""{Mic}"" -map 0:a:0 -c:a libmp3lame", micOnly)
        Assert.DoesNotContain(StereoMix, micOnly)

        Dim playbackOnly = AudioArguments(False, Mic, True, StereoMix)
        Assert.Contains($"-i audio=""{StereoMix}"" -map 0:a:0", playbackOnly)
        Assert.DoesNotContain(Mic, playbackOnly)

        Dim mixed = AudioArguments(True, Mic, True, StereoMix)
        Assert.Contains($"-i audio=""{Mic}"" -thread_queue_size 1024 -f dshow -audio_buffer_size 50 -i audio=""{StereoMix}""", mixed)
        Assert.Contains("amix=inputs=2", mixed)

        ' Device names are compared without regard to letter case, so choosing the same device for
        ' both roles opens one input and adds no amix filter.
        Dim sameDevice = AudioArguments(True, Mic, True, Mic.ToUpperInvariant())
        Assert.Single(Regex.Matches(sameDevice, " -i "))
        Assert.DoesNotContain("amix", sameDevice)
    End Sub

    <Fact>
    Public Sub AudioSpecOnWasapiPipesTheHelperIntoFfmpegThroughComSpec()
        Dim settings As New AppSettings With {
            .Host = "Windows WASAPI", .UseMic = True, .RecordingDevice = Mic, .UsePlayback = True, .PlaybackDevice = "Windows Default Playback (loopback)"
        }
        ' The output folder contains a space, which checks the quoting that has to survive the
        ' trip through the shell.
        Dim spec = _service.BuildAudioLaunchSpec(settings, "/out dir/a.mp3")

        Assert.Equal(Environment.GetEnvironmentVariable("ComSpec"), spec.FileName)
        ' KillTree, because ending cmd alone would leave both tools of the pipeline running.
        Assert.Equal(ProcessStopMode.KillTree, spec.StopMode)
        ' /d /c makes cmd skip AutoRun and run one command, and the whole pipeline sits inside an
        ' extra pair of quotes that cmd strips; the helper's stderr is discarded so only its
        ' output reaches ffmpeg.
        Assert.StartsWith($"/d /c """"{_service.WasapiCapturePath}"" --sample-rate 48000 --channels 2 --bit-depth 16 2>nul | ""{_service.FfmpegPath}"" ", spec.Arguments)
        Assert.EndsWith(" ""/out dir/a.mp3""""", spec.Arguments)
        ' The WASAPI path uses the loopback helper and ignores the DirectShow microphone name.
        Assert.DoesNotContain(Mic, spec.Arguments)
    End Sub

    <Fact>
    Public Sub AudioSpecIsNothingWithoutAUsableDeviceOrWithoutTheWasapiHelper()
        ' Placeholder labels count as no device even in another letter case, and unchecked boxes
        ' count as no device too.
        Dim noDevice As New AppSettings With {.UseMic = True, .RecordingDevice = "(Not available)", .UsePlayback = True, .PlaybackDevice = "(none)"}
        Assert.Null(_service.BuildAudioLaunchSpec(noDevice, "/out/a.mp3"))
        Dim unchecked As New AppSettings With {.UseMic = False, .RecordingDevice = Mic, .UsePlayback = False, .PlaybackDevice = StereoMix}
        Assert.Null(_service.BuildAudioLaunchSpec(unchecked, "/out/a.mp3"))

        Dim folder = FormDriver.NewFolder()
        ' A folder holding only core/ffmpeg.exe: ffmpeg is found, but without the capture helper
        ' no WASAPI spec can be built.
        Directory.CreateDirectory(Path.Combine(folder, "core"))
        File.Copy(_service.FfmpegPath, Path.Combine(folder, "core", "ffmpeg.exe"))
        Dim withoutHelper As New FfmpegService(folder)
        Dim wasapi As New AppSettings With {.Host = "Windows WASAPI", .UsePlayback = True, .PlaybackDevice = "Windows Default Playback (loopback)"}
        Assert.True(withoutHelper.HasFfmpeg())
        Assert.Null(withoutHelper.BuildAudioLaunchSpec(wasapi, "/out/a.mp3"))
    End Sub

    <Fact>
    Public Async Function MediaDurationIsReadFromTheFileAndZeroWhenItIsMissing() As Task
        Dim mediaPath = Path.Combine(FormDriver.NewFolder(), "tone.mp3")
        ' Generates a 2.5-second sine tone through lavfi so there is a file of known length.
        Process.Start("ffmpeg", $"-v error -f lavfi -i sine=duration=2.5 ""{mediaPath}""").WaitForExit()

        ' The range allows for the small amount of length that MP3 framing adds or trims.
        Assert.InRange(Await _service.GetMediaDurationSecondsAsync(mediaPath), 2.4, 2.7)
        ' A missing file gives 0 rather than an exception.
        Assert.Equal(0, Await _service.GetMediaDurationSecondsAsync(mediaPath & ".missing"))
    End Function
End Class
