''' <summary>
''' One test a job, each through a real Form1 on the display, driven through its own controls.
''' </summary>
Public Class Form1Tests
    Private Const Mic As String = "Microphone (Stand-in Audio)"
    Private Const StereoMix As String = "Stereo Mix (Stand-in Audio)"
    ''' <summary>
    ''' A fresh folder per test instance, so counting files in it sees only this test's output.
    ''' </summary>
    Private ReadOnly _outputDir As String = FormDriver.NewFolder()

    ''' <summary>
    ''' Selects the microphone and points the saved output folder at this test's folder.
    ''' </summary>
    Private Function MicSettings() As AppSettings
        Return New AppSettings With {.RecordingDevice = Mic, .LastOutputDir = _outputDir}
    End Function

    <Fact>
    Public Sub StartUpDetectsTheEncoderFillsTheDevicesAndSetsTheIcons()
        Using driver As New FormDriver(MicSettings())
            ' The encoder name comes from the start-up probe; the FormDriver constructor has
            ' already waited for the Ready prefix.
            Assert.Equal("Ready. Encoder: libx264", driver.Status)
            FormDriver.OnUi(Sub()
                                ' The recording list starts with (None), followed by the devices
                                ' found, in that order.
                                Assert.Equal({"(None)", Mic, StereoMix}, driver.Ctl(Of ComboBox)("cmbRec").Items.Cast(Of String)())
                                Assert.Equal(Mic, driver.Ctl(Of ComboBox)("cmbRec").SelectedItem)
                                ' The output box gets a new timestamped name inside the saved
                                ' folder.
                                Assert.Matches("^screen_\d{8}_\d{6}\.mp4$", Path.GetFileName(driver.Ctl(Of TextBox)("txtOutput").Text))
                                Assert.Equal(_outputDir, Path.GetDirectoryName(driver.Ctl(Of TextBox)("txtOutput").Text))
                                Assert.NotNull(driver.Ctl(Of Button)("btnStart").Image)
                                Assert.NotNull(driver.Ctl(Of Button)("btnPauseResume").Image)
                            End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub CheckingPlaybackSwitchesToWasapiAndDisablesTheMicrophone()
        Using driver As New FormDriver(MicSettings())
            ' Checking the box sets off the host switch and the device reload, which finish later,
            ' so the state is polled rather than asserted at once.
            FormDriver.OnUi(Sub() driver.Ctl(Of CheckBox)("chkPlayback").Checked = True)
            driver.WaitFor(Function() driver.Ctl(Of ComboBox)("cmbHost").SelectedItem.Equals("Windows WASAPI") AndAlso
                               driver.Ctl(Of ComboBox)("cmbPlay").Items.Contains("Windows Default Playback (loopback)") AndAlso
                               Not driver.Ctl(Of CheckBox)("chkMic").Checked AndAlso
                               Not driver.Ctl(Of CheckBox)("chkMic").Enabled)

            ' Refresh has to keep the WASAPI host: the microphone list is reloaded next to the
            ' loopback entry, as the status reports.
            driver.Click("btnRefresh")
            driver.WaitFor(Function() driver.Ctl(Of ComboBox)("cmbRec").Items.Cast(Of String)().SequenceEqual({"(None)", Mic, StereoMix}))
            Assert.Equal("Loaded WASAPI loopback + microphone", driver.Status)
        End Using
    End Sub

    <Fact>
    Public Sub BrowsePutsTheFileChosenInTheSaveDialogIntoTheOutputBox()
        Using driver As New FormDriver(MicSettings())
            ' BeginInvoke, as the dialog is modal and the click returns only once it closes.
            driver.Form.BeginInvoke(New Action(Sub() driver.Ctl(Of Button)("btnBrowse").PerformClick()))
            ' xdotool waits for the dialog by its exact title, focuses it and types a bare name,
            ' which the dialog resolves into the folder it opened in.
            Process.Start("xdotool", "search --sync --name ""^Select output video file$"" windowfocus --sync type chosen.mp4").WaitForExit()
            Process.Start("xdotool", "key Return").WaitForExit()
            driver.WaitFor(Function() driver.Ctl(Of TextBox)("txtOutput").Text = Path.Combine(_outputDir, "chosen.mp4"))
        End Using
    End Sub

    <Fact>
    Public Sub StartThenStopMergesVideoAndSoundIntoTheFinalFile()
        Using driver As New FormDriver(MicSettings())
            driver.Click("btnStart")
            driver.WaitForStatus("Recording video/mp3...")
            ' Three seconds of capture gives the merge real content in both streams.
            Thread.Sleep(3000)
            driver.Click("btnStop")
            driver.WaitForStatus("Stopped and saved the final file")

            Dim finalPath = FormDriver.OnUi(Function() driver.Ctl(Of TextBox)("txtOutput").Text)
            ' The merged file has both streams, and the raw video and mp3 parts are gone, so the
            ' folder holds only the final file.
            Assert.Equal("video,audio", FormDriver.StreamTypes(finalPath))
            Assert.Equal({finalPath}, Directory.GetFiles(_outputDir))
            ' After the merge the progress bar reads full and device choices are enabled again.
            Assert.Equal(100, FormDriver.OnUi(Function() driver.Ctl(Of ProgressBar)("prgMerge").Value))
            Assert.True(FormDriver.OnUi(Function() driver.Ctl(Of ComboBox)("cmbRec").Enabled))

            ' A merge that cannot be launched ends the session with the raw files kept.
            Dim ffmpegPath = Path.Combine(AppContext.BaseDirectory, "core", "ffmpeg.exe")
            driver.Click("btnStart")
            driver.WaitForStatus("Recording video/mp3...")
            Thread.Sleep(2000)
            ' Moved away only once capture is running, so the capture processes start normally and
            ' only the merge launch fails.
            File.Move(ffmpegPath, ffmpegPath & ".away")
            Try
                driver.Click("btnStop")
                ' Start becoming enabled again marks the end of the session, whether or not it
                ' succeeded.
                driver.WaitFor(Function() driver.Ctl(Of Button)("btnStart").Enabled)
            Finally
                ' Restored in Finally so later tests still find ffmpeg.
                File.Move(ffmpegPath & ".away", ffmpegPath)
            End Try
            Assert.Equal("Failed to start merge process", driver.Status)
            ' Three files: the final file from the first run plus the raw video and mp3 kept from
            ' this one.
            Assert.Equal(3, Directory.GetFiles(_outputDir).Length)
        End Using
    End Sub

    <Fact>
    Public Sub PauseStopsTheCaptureProcessesAndResumeContinuesThem()
        Using driver As New FormDriver(MicSettings())
            driver.Click("btnStart")
            driver.WaitForStatus("Recording video/mp3...")

            ' Both capture processes, video and mp3, have to be running before pausing means
            ' anything.
            driver.WaitFor(Function() FormDriver.ChildProcessStates().Count = 2)

            driver.Click("btnPauseResume")
            ' T in /proc stat marks a stopped process, so every descendant has to be suspended,
            ' not just the first one.
            driver.WaitFor(Function() FormDriver.ChildProcessStates().All(Function(state) state = "T"))
            Assert.Equal("Recording paused...", driver.Status)
            Assert.Equal("Resume", FormDriver.OnUi(Function() driver.Ctl(Of Button)("btnPauseResume").Text))

            driver.Click("btnPauseResume")
            ' Resuming has to clear the stopped state from every descendant.
            driver.WaitFor(Function() Not FormDriver.ChildProcessStates().Contains("T"))
            Assert.Equal("Recording video/mp3...", driver.Status)
            Assert.Equal("Pause", FormDriver.OnUi(Function() driver.Ctl(Of Button)("btnPauseResume").Text))
        End Using
    End Sub

    <Fact>
    Public Sub CtrlShiftRStartsAndStopsARecording()
        ' No microphone and no playback, so only a video stream is expected at the end.
        Using driver As New FormDriver(New AppSettings With {.UseMic = False, .LastOutputDir = _outputDir})
            ' xdotool sends the keys through the display server, so this exercises the registered
            ' hotkey, not a control's key handling.
            Process.Start("xdotool", "key ctrl+shift+r").WaitForExit()
            driver.WaitForStatus("Recording video/mp3...")
            Thread.Sleep(1000)
            Process.Start("xdotool", "key ctrl+shift+r").WaitForExit()
            driver.WaitForStatus("Stopped and saved the final file")
            Assert.Equal("video", FormDriver.StreamTypes(FormDriver.OnUi(Function() driver.Ctl(Of TextBox)("txtOutput").Text)))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingDuringAWasapiRecordingSavesTheSettingsAndEndsEveryCaptureProcess()
        ' No Using block: the form is closed in the middle of recording and the state is inspected
        ' afterwards.
        Dim driver As New FormDriver(New AppSettings With {
            .Host = "Windows WASAPI", .UsePlayback = True, .PlaybackDevice = "Windows Default Playback (loopback)", .LastOutputDir = _outputDir
        })
        ' Changed only in the UI, so reading 15 back later shows that closing saved the current
        ' choices.
        FormDriver.OnUi(Sub() driver.Ctl(Of ComboBox)("cmbFps").SelectedItem = "15")
        driver.Click("btnStart")
        driver.WaitForStatus("Recording video/mp3...")
        ' At least four descendants: the video capture plus the cmd pipeline with the helper and
        ' the audio ffmpeg.
        driver.WaitFor(Function() FormDriver.ChildProcessStates().Count >= 4)

        ' Dispose closes the form through Invoke, which returns only after the close handling has
        ' run, so the check that follows can expect no capture process left.
        driver.Dispose()
        Assert.Empty(FormDriver.ChildProcessStates())
        Assert.Equal("15", AppSettingsStore.Load(FormDriver.SettingsPath).Fps)
    End Sub

    <Fact>
    Public Sub ASecondStartComesUpWithTheFirstOnesChoices()
        ' The first form saves its choices when it closes at End Using; the second one starts from
        ' that file.
        Using first As New FormDriver(MicSettings())
            FormDriver.OnUi(Sub()
                                first.Ctl(Of ComboBox)("cmbFps").SelectedItem = "60"
                                first.Ctl(Of ComboBox)("cmbCrf").SelectedItem = "18"
                                first.Ctl(Of ComboBox)("cmbPlay").SelectedItem = StereoMix
                                first.Ctl(Of CheckBox)("chkCursor").Checked = False
                            End Sub)
        End Using

        ' Loads what the first form saved and writes it back as the second form's starting
        ' settings.
        Using second As New FormDriver(AppSettingsStore.Load(FormDriver.SettingsPath))
            FormDriver.OnUi(Sub()
                                Assert.Equal("60", second.Ctl(Of ComboBox)("cmbFps").SelectedItem)
                                Assert.Equal("18", second.Ctl(Of ComboBox)("cmbCrf").SelectedItem)
                                ' The microphone was never changed, so it comes back from the
                                ' original settings.
                                Assert.Equal(Mic, second.Ctl(Of ComboBox)("cmbRec").SelectedItem)
                                Assert.Equal(StereoMix, second.Ctl(Of ComboBox)("cmbPlay").SelectedItem)
                                Assert.False(second.Ctl(Of CheckBox)("chkCursor").Checked)
                                Assert.Equal(_outputDir, Path.GetDirectoryName(second.Ctl(Of TextBox)("txtOutput").Text))
                            End Sub)
        End Using
    End Sub
End Class
