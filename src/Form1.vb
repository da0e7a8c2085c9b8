Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Form1
    ''' <summary>
    ''' Built from the application folder. Its ffmpeg check, capability detection, device
    ''' enumeration and launch-spec builders feed every recording step below.
    ''' </summary>
    Private ReadOnly _ffmpegService As FfmpegService
    ''' <summary>
    ''' The single shared session. It holds the video, audio and merge Process objects, their stop
    ''' modes, the paths and the RecordingActive, IsPaused and StopRequested flags that start, stop,
    ''' pause and the poll timer all read and write.
    ''' </summary>
    Private ReadOnly _session As RecordingSession
    ''' <summary>
    ''' Ticks every 250 ms while a recording or merge is in progress. StartRecording starts it, and
    ''' FinalizeRecordingDone stops it once no process is left running.
    ''' </summary>
    Private ReadOnly _pollTimer As Timer
    Private ReadOnly _settingsPath As String
    ''' <summary>
    ''' Replaced by DetectCapabilitiesAsync in InitializeAsync. Until then the default instance is
    ''' in use, so host choice and WASAPI checks must come after detection.
    ''' </summary>
    Private _capabilities As New FfmpegCapabilities()
    ''' <summary>
    ''' Replaced by the UI values each time recording starts and saved to disk, so device and folder
    ''' choices carry over to the next run.
    ''' </summary>
    Private _settings As New AppSettings()

    ''' <summary>
    ''' Set only by ApplyBranding when the icons folder exists. While it is empty, buttons show text
    ''' only.
    ''' </summary>
    Private _iconDir As String = ""
    ''' <summary>
    ''' Collects child-process output and status lines. Output callbacks arrive on worker threads,
    ''' so every access locks this object. The merge progress bar is computed by scanning this text.
    ''' </summary>
    Private ReadOnly _logBuffer As New StringBuilder()
    ''' <summary>
    ''' AppendLog drops the oldest characters beyond this cap. Example: at 200,000 characters,
    ''' appending a 60-character line removes the first 60.
    ''' </summary>
    Private Const MaxLogChars As Integer = 200000
    ''' <summary>
    ''' Device refresh and audio-mode changes trigger each other through control events. These two
    ''' flags make a nested call return at once instead of running twice.
    ''' </summary>
    Private _isLoadingAudioDevices As Boolean
    Private _isApplyingAudioMode As Boolean
    ''' <summary>
    ''' The tick handler awaits while starting a merge and the timer keeps firing, so ticks that
    ''' arrive while this is set return immediately.
    ''' </summary>
    Private _isPolling As Boolean

    ''' <summary>
    ''' Ids given to RegisterHotKey and compared against the WParam of incoming hotkey messages.
    ''' They must be unique for this window.
    ''' </summary>
    Private Const HotkeyIdStartStop As Integer = 1001
    Private Const HotkeyIdPauseResume As Integer = 1002

    Public Sub New()
        _session = New RecordingSession()
        _pollTimer = New Timer() With {.Interval = 250}

        InitializeComponent()
        ' InitializeComponent only sizes and titles the form; BuildUi creates every control. It
        ' must run before the AddHandler calls below, which need those controls to exist.
        BuildUi()

        ' The settings file sits next to the executable. It is read at startup and written on each
        ' start and when the form closes.
        _settingsPath = IO.Path.Combine(AppContext.BaseDirectory, "screen-recorder.settings.json")
        _ffmpegService = New FfmpegService(AppContext.BaseDirectory)

        ' Only event wiring happens here. Settings, FFmpeg capabilities and the device lists are
        ' loaded later in InitializeAsync, once the form is shown.
        AddHandler _pollTimer.Tick, AddressOf PollTimerTick

        AddHandler btnRefresh.Click, AddressOf BtnRefresh_Click
        AddHandler cmbHost.SelectedIndexChanged, AddressOf CmbHost_SelectedIndexChanged
        AddHandler chkPlayback.CheckedChanged, AddressOf AudioModeControlChanged
        AddHandler chkMic.CheckedChanged, AddressOf AudioModeControlChanged
        AddHandler btnBrowse.Click, AddressOf BtnBrowse_Click
        AddHandler btnStart.Click, AddressOf BtnStart_Click
        AddHandler btnStop.Click, AddressOf BtnStop_Click
        AddHandler btnPauseResume.Click, AddressOf BtnPauseResume_Click
        AddHandler btnOpenDir.Click, AddressOf BtnOpenDir_Click
        AddHandler FormClosing, AddressOf RecorderForm_FormClosing
    End Sub

    ''' <summary>
    ''' Hotkeys are tied to the window handle, so they are registered whenever a handle is created
    ''' and released before it is destroyed. A recreated handle gets them again.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Me.RegisterGlobalHotkeys()
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        Me.UnregisterGlobalHotkeys()
        MyBase.OnHandleDestroyed(e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' A WM_HOTKEY message carries the registered id in WParam. Every message, hotkey or not,
        ' still reaches the base WndProc.
        If m.Msg = NativeHotkey.WM_HOTKEY Then
            Dim hotkeyId As Integer = m.WParam.ToInt32()
            If hotkeyId = HotkeyIdStartStop Then
                Me.ToggleStartStop()
            ElseIf hotkeyId = HotkeyIdPauseResume Then
                Me.TogglePauseResume()
            End If
        End If

        MyBase.WndProc(m)
    End Sub

    Private Sub BuildUi()
        SuspendLayout()
        Font = New Font("Segoe UI", 9.0!, FontStyle.Regular, GraphicsUnit.Point)
        BackColor = Color.White
        MinimumSize = New Size(960, 560)
        StartPosition = FormStartPosition.CenterScreen

        ' Controls use fixed coordinates. Each group's top is the previous group's Bottom plus a
        ' gap, so changing a group's height shifts everything below it.
        Dim nextTop As Integer = 12

        Dim grpAudio As New GroupBox() With {
            .Text = "Audio",
            .Location = New Point(12, nextTop),
            .Size = New Size(920, 150),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }

        lblHost = New Label() With {.Text = "Audio Host", .Location = New Point(16, 30), .Size = New Size(90, 22)}
        cmbHost = New ComboBox() With {.Location = New Point(110, 26), .Size = New Size(180, 26), .DropDownStyle = ComboBoxStyle.DropDownList}
        btnRefresh = New Button() With {.Text = "Refresh devices", .Location = New Point(302, 24), .Size = New Size(125, 30)}

        lblRec = New Label() With {.Text = "Recording Device", .Location = New Point(16, 68), .Size = New Size(110, 22)}
        cmbRec = New ComboBox() With {.Location = New Point(132, 64), .Size = New Size(330, 26), .DropDownStyle = ComboBoxStyle.DropDownList}

        lblPlay = New Label() With {.Text = "Playback Device", .Location = New Point(478, 68), .Size = New Size(110, 22)}
        cmbPlay = New ComboBox() With {.Location = New Point(594, 64), .Size = New Size(306, 26), .DropDownStyle = ComboBoxStyle.DropDownList}

        chkMic = New CheckBox() With {.Text = "Enable recording device", .Location = New Point(132, 104), .Size = New Size(190, 24)}
        chkPlayback = New CheckBox() With {.Text = "Enable playback device", .Location = New Point(328, 104), .Size = New Size(180, 24)}

        grpAudio.Controls.AddRange({lblHost, cmbHost, btnRefresh, lblRec, cmbRec, lblPlay, cmbPlay, chkMic, chkPlayback})

        nextTop = grpAudio.Bottom + 6

        Dim grpVideo As New GroupBox() With {
            .Text = "Video",
            .Location = New Point(12, nextTop),
            .Size = New Size(920, 90),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }

        lblFps = New Label() With {.Text = "FPS", .Location = New Point(16, 31), .Size = New Size(38, 22)}
        cmbFps = New ComboBox() With {.Location = New Point(60, 27), .Size = New Size(90, 26), .DropDownStyle = ComboBoxStyle.DropDownList}

        lblCrf = New Label() With {.Text = "CRF", .Location = New Point(176, 31), .Size = New Size(38, 22)}
        cmbCrf = New ComboBox() With {.Location = New Point(220, 27), .Size = New Size(90, 26), .DropDownStyle = ComboBoxStyle.DropDownList}

        chkCursor = New CheckBox() With {.Text = "Capture mouse cursor", .Location = New Point(340, 29), .Size = New Size(170, 24)}
        lblHotkeys = New Label() With {
            .Text = "Hotkey: Ctrl+Shift+R (Start/Stop), Ctrl+Shift+P (Pause/Resume)",
            .Location = New Point(16, 60),
            .Size = New Size(880, 22),
            .AutoEllipsis = True
        }

        grpVideo.Controls.AddRange({lblFps, cmbFps, lblCrf, cmbCrf, chkCursor, lblHotkeys})

        nextTop = grpVideo.Bottom + 6

        Dim grpOut As New GroupBox() With {
            .Text = "Output",
            .Location = New Point(12, nextTop),
            .Size = New Size(920, 86),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        lblOut = New Label() With {.Text = "Output file", .Location = New Point(16, 36), .Size = New Size(76, 22)}
        txtOutput = New TextBox() With {.Location = New Point(92, 33), .Size = New Size(690, 27), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        btnBrowse = New Button() With {.Text = "Browse...", .Location = New Point(794, 31), .Size = New Size(110, 30), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        grpOut.Controls.AddRange({lblOut, txtOutput, btnBrowse})

        nextTop = grpOut.Bottom + 12

        btnStart = New Button() With {.Text = "Start", .Location = New Point(12, nextTop), .Size = New Size(120, 36)}
        btnStop = New Button() With {.Text = "Stop", .Location = New Point(138, nextTop), .Size = New Size(120, 36)}
        btnPauseResume = New Button() With {.Text = "Pause", .Location = New Point(264, nextTop), .Size = New Size(120, 36)}
        btnOpenDir = New Button() With {.Text = "Open folder", .Location = New Point(390, nextTop), .Size = New Size(120, 36)}

        lblStatusTitle = New Label() With {.Text = "Status:", .Location = New Point(528, nextTop + 8), .Size = New Size(56, 22)}
        lblStatus = New Label() With {.Text = "Ready", .Location = New Point(608, nextTop + 8), .Size = New Size(324, 22), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}

        ' Uses the default 0 to 100 range, matching the percentages written by UpdateMergeProgress
        ' and CompleteMerge.
        prgMerge = New ProgressBar() With {.Location = New Point(12, btnStart.Bottom + 10), .Size = New Size(920, 14), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}

        lnkPromo = New LinkLabel() With {
            .Dock = DockStyle.Top,
            .Text = "Visit example-software.example to download more free software.",
            .TextAlign = ContentAlignment.MiddleRight,
            .AutoSize = False,
            .Height = 24,
            .LinkBehavior = LinkBehavior.HoverUnderline
        }
        ' The default link is replaced by one spanning the whole text, with its target stored as
        ' LinkData for PromoLinkClicked.
        lnkPromo.Links.Clear()
        lnkPromo.Links.Add(0, lnkPromo.Text.Length, "https://example-software.example")
        AddHandler lnkPromo.LinkClicked, AddressOf PromoLinkClicked

        statusStripMain = New StatusStrip() With {.Dock = DockStyle.Bottom}
        stlNote = New ToolStripStatusLabel() With {.Spring = True, .TextAlign = ContentAlignment.MiddleRight}
        statusStripMain.Items.Add(stlNote)

        ' Layout was suspended while the controls were built. ResumeLayout(False) resumes it
        ' without forcing an immediate layout pass.
        Controls.AddRange({grpAudio, grpVideo, grpOut, btnStart, btnStop, btnPauseResume, btnOpenDir, lblStatusTitle, lblStatus, prgMerge, lnkPromo, statusStripMain})
        ResumeLayout(False)
    End Sub

    Private Sub PromoLinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            ' Falls back to the fixed address when LinkData is missing or not a string. The shell
            ' opens it, and any launch failure is ignored.
            Dim url As String = If(TryCast(e.Link.LinkData, String), "https://example-software.example")

            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Prefers the remembered folder if it still exists, with a name stamped to the second
    ''' (yyyyMMdd_HHmmss) so successive runs do not collide. Otherwise RecordingPathHelper derives a
    ''' default from the application folder.
    ''' </summary>
    Private Function BuildInitialOutputPath() As String
        If Not String.IsNullOrWhiteSpace(_settings.LastOutputDir) AndAlso IO.Directory.Exists(_settings.LastOutputDir) Then
            Return IO.Path.Combine(_settings.LastOutputDir, $"screen_{DateTime.Now:yyyyMMdd_HHmmss}.mp4")
        End If

        Return RecordingPathHelper.GetDefaultOutputPath(AppContext.BaseDirectory)
    End Function

    ''' <summary>
    ''' Both hosts are always listed; only the selection depends on capabilities. Examples: a saved
    ''' DirectShow host with HasDshow False but HasWasapi True selects WASAPI, and with nothing
    ''' available DirectShow stays selected. Setting SelectedItem raises SelectedIndexChanged, which
    ''' starts a device refresh.
    ''' </summary>
    Private Sub PopulateHostChoices(preferredHost As String)
        cmbHost.Items.Clear()
        cmbHost.Items.Add("DirectShow")
        cmbHost.Items.Add("Windows WASAPI")

        Dim hostChoice As String = "DirectShow"

        If preferredHost = "Windows WASAPI" AndAlso _capabilities.HasWasapi Then
            hostChoice = "Windows WASAPI"
        ElseIf preferredHost = "DirectShow" AndAlso _capabilities.HasDshow Then
            hostChoice = "DirectShow"
        ElseIf _capabilities.HasWasapi Then
            hostChoice = "Windows WASAPI"
        End If

        cmbHost.SelectedItem = hostChoice
    End Sub

    Private Sub RegisterGlobalHotkeys()
        ' NoRepeat keeps a held combination from firing repeatedly, so one press toggles once.
        ' Each key is registered separately. A failure of either, for example when the combination
        ' is already registered elsewhere, is only logged.
        Dim modifiers As NativeHotkey.HotkeyModifiers = (NativeHotkey.HotkeyModifiers.Control Or NativeHotkey.HotkeyModifiers.Shift Or NativeHotkey.HotkeyModifiers.NoRepeat)
        Dim okStartStop As Boolean = NativeHotkey.RegisterHotKey(Me.Handle, HotkeyIdStartStop, modifiers, CUInt(Keys.R))
        Dim okPauseResume As Boolean = NativeHotkey.RegisterHotKey(Me.Handle, HotkeyIdPauseResume, modifiers, CUInt(Keys.P))

        If Not okStartStop OrElse Not okPauseResume Then
            Me.AppendLogLine("Failed to register global hotkey. Try running as admin or change the hotkey.")
        End If
    End Sub

    ''' <summary>
    ''' Each unregister has its own Try, so a failure on the first does not skip the second.
    ''' </summary>
    Private Sub UnregisterGlobalHotkeys()
        Try
            NativeHotkey.UnregisterHotKey(Me.Handle, HotkeyIdStartStop)
        Catch
        End Try

        Try
            NativeHotkey.UnregisterHotKey(Me.Handle, HotkeyIdPauseResume)
        Catch
        End Try
    End Sub

    Private Sub ToggleStartStop()
        ' Lets the toggle be called from any thread by re-posting it to the UI thread.
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() Me.ToggleStartStop())
            Return
        End If

        ' Any set flag or live capture process counts as busy, so a stray running process gets
        ' stopped rather than a second one started. During a merge, StopRecording only shows a
        ' wait message.
        If _session.RecordingActive OrElse IsProcessRunning(_session.VideoProcess) OrElse IsProcessRunning(_session.AudioProcess) Then
            StopRecording()
        Else
            StartRecording()
        End If
    End Sub

    Private Sub TogglePauseResume()
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() Me.TogglePauseResume())
            Return
        End If

        ' Pausing is refused during a merge and when nothing is recording. Otherwise IsPaused
        ' picks the direction.
        If IsProcessRunning(_session.MergeProcess) Then
            Return
        End If

        If Not _session.RecordingActive AndAlso Not IsProcessRunning(_session.VideoProcess) AndAlso Not IsProcessRunning(_session.AudioProcess) Then
            Return
        End If

        If _session.IsPaused Then
            ResumeRecording()
        Else
            PauseRecording()
        End If
    End Sub

    ''' <summary>
    ''' Returns early when already paused, so repeated presses cannot suspend twice. IsPaused, set
    ''' after suspending, is what StopRecording and the closing handler check before resuming.
    ''' </summary>
    Private Sub PauseRecording()
        If _session.IsPaused Then
            Return
        End If

        If IsProcessRunning(_session.VideoProcess) Then
            ProcessSuspendHelper.Suspend(_session.VideoProcess.Handle)
        End If

        If IsProcessRunning(_session.AudioProcess) Then
            ProcessSuspendHelper.Suspend(_session.AudioProcess.Handle)
        End If

        _session.IsPaused = True
        SetStatus("Recording paused...")
        UpdatePauseResumeButtonIcon()
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' The status depends on StopRequested because StopRecording calls this first on a paused
    ''' session, so the user sees Stopping rather than Recording.
    ''' </summary>
    Private Sub ResumeRecording()
        If Not _session.IsPaused Then
            Return
        End If

        If IsProcessRunning(_session.VideoProcess) Then
            ProcessSuspendHelper.Resume(_session.VideoProcess.Handle)
        End If

        If IsProcessRunning(_session.AudioProcess) Then
            ProcessSuspendHelper.Resume(_session.AudioProcess.Handle)
        End If

        _session.IsPaused = False
        If _session.StopRequested Then
            SetStatus("Stopping...")
        Else
            SetStatus("Recording video/mp3...")
        End If

        UpdatePauseResumeButtonIcon()
        UpdateUiState()
    End Sub

    Private Sub BtnBrowse_Click(sender As Object, e As EventArgs)
        Using dlg As New SaveFileDialog()
            dlg.Title = "Select output video file"
            dlg.Filter = "MP4 Video (*.mp4)|*.mp4"
            dlg.DefaultExt = "mp4"
            dlg.AddExtension = True
            dlg.FileName = IO.Path.GetFileName(If(String.IsNullOrWhiteSpace(txtOutput.Text), BuildInitialOutputPath(), txtOutput.Text))

            Dim initialDir As String = IO.Path.GetDirectoryName(txtOutput.Text)
            ' Folder fallback order is the text box's folder, then the remembered folder if it
            ' exists, then RecordingPathHelper's default directory.
            If String.IsNullOrWhiteSpace(initialDir) OrElse Not IO.Directory.Exists(initialDir) Then
                initialDir = If(IO.Directory.Exists(_settings.LastOutputDir), _settings.LastOutputDir, RecordingPathHelper.GetDefaultOutputDirectory(AppContext.BaseDirectory))
            End If
            dlg.InitialDirectory = initialDir

            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' Only the text changes here. RecordingPathHelper.Prepare processes the path when
                ' recording starts.
                txtOutput.Text = dlg.FileName
            End If
        End Using
    End Sub

    Private Sub BtnStart_Click(sender As Object, e As EventArgs)
        StartRecording()
    End Sub

    Private Sub BtnStop_Click(sender As Object, e As EventArgs)
        StopRecording()
    End Sub

    Private Sub BtnPauseResume_Click(sender As Object, e As EventArgs)
        TogglePauseResume()
    End Sub

    Private Sub BtnOpenDir_Click(sender As Object, e As EventArgs)
        Dim folderPath As String = IO.Path.GetDirectoryName(txtOutput.Text)
        ' Nothing happens unless the text box names an existing folder. The shell then opens it
        ' with its default handler.
        If Not String.IsNullOrWhiteSpace(folderPath) AndAlso IO.Directory.Exists(folderPath) Then
            Process.Start(New ProcessStartInfo(folderPath) With {.UseShellExecute = True})
        End If
    End Sub

    ''' <summary>
    ''' Everything here depends on Resources\Icons existing. The window icon prefers the .ico file
    ''' and otherwise renders an SVG at 32 px, ignoring failures in either. Button images load at 18
    ''' px and sit left of their text.
    ''' </summary>
    Private Sub ApplyBranding()
        Dim iconDir = System.IO.Path.Combine(AppContext.BaseDirectory, "Resources", "Icons")
        If System.IO.Directory.Exists(iconDir) Then
            _iconDir = iconDir
            Try
                Dim appIconPath = System.IO.Path.Combine(AppContext.BaseDirectory, "Resources", "img", "Alecive-Flatwoken-Apps-Volume-Recorder.ico")
                If System.IO.File.Exists(appIconPath) Then
                    Me.Icon = New Icon(appIconPath)
                Else
                    Dim appIconBmp = SvgIconLoader.LoadBitmap(System.IO.Path.Combine(iconDir, "camera-video-fill.svg"), 32)
                    Me.Icon = SvgIconLoader.CreateIcon(appIconBmp)
                End If
            Catch
            End Try

            ApplyButtonIcon(Me.btnStart, iconDir, "camera-video-fill.svg")
            ApplyButtonIcon(Me.btnStop, iconDir, "stop-circle-fill.svg")
            ApplyButtonIcon(Me.btnOpenDir, iconDir, "folder2-open.svg")
            ApplyButtonIcon(Me.btnBrowse, iconDir, "folder.svg")
            ApplyButtonIcon(Me.btnRefresh, iconDir, "arrow-repeat.svg")
            UpdatePauseResumeButtonIcon()
            StyleActionButton(Me.btnStart)
            StyleActionButton(Me.btnStop)
            StyleActionButton(Me.btnPauseResume)
            StyleActionButton(Me.btnOpenDir)
            StyleActionButton(Me.btnBrowse)
            StyleActionButton(Me.btnRefresh)
        End If
    End Sub

    Private Sub StyleActionButton(targetButton As Button)
        If targetButton Is Nothing Then
            Return
        End If

        targetButton.TextImageRelation = TextImageRelation.ImageBeforeText
        targetButton.ImageAlign = ContentAlignment.MiddleLeft
    End Sub

    Private Sub ApplyButtonIcon(targetButton As Button, iconDir As String, iconFileName As String)
        If targetButton Is Nothing Then
            Return
        End If

        Dim iconPath = System.IO.Path.Combine(iconDir, iconFileName)
        If System.IO.File.Exists(iconPath) Then
            Try
                targetButton.Image = SvgIconLoader.LoadBitmap(iconPath, 18)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Called from pause, resume, branding and every UI refresh, so the label follows IsPaused.
    ''' Paused shows Resume with a play icon; otherwise it shows Pause with a pause icon. Without
    ''' icons only the text changes.
    ''' </summary>
    Private Sub UpdatePauseResumeButtonIcon()
        If Me.btnPauseResume Is Nothing Then
            Return
        End If

        If String.IsNullOrWhiteSpace(_iconDir) OrElse Not IO.Directory.Exists(_iconDir) Then
            Me.btnPauseResume.Text = If(_session.IsPaused, "Resume", "Pause")
            Return
        End If

        Dim iconName As String = If(_session.IsPaused, "play-circle-fill.svg", "pause-circle-fill.svg")
        ApplyButtonIcon(Me.btnPauseResume, _iconDir, iconName)
        Me.btnPauseResume.Text = If(_session.IsPaused, "Resume", "Pause")
    End Sub

    ''' <summary>
    ''' Refuses while any process, including a merge, is alive, and when ffmpeg is missing. It then
    ''' snapshots the UI into settings and saves them before launching, so the choices persist even
    ''' if the launch fails.
    ''' </summary>
    Private Sub StartRecording()
        If IsProcessRunning(_session.VideoProcess) OrElse IsProcessRunning(_session.AudioProcess) OrElse IsProcessRunning(_session.MergeProcess) Then
            SetStatus("Already recording. Please stop first.")
            Return
        End If

        If Not _ffmpegService.HasFfmpeg() Then
            SetStatus("ffmpeg.exe not found")
            Return
        End If

        Dim settings As AppSettings = ReadSettingsFromUi()
        Dim paths As RecordingPaths = RecordingPathHelper.Prepare(txtOutput.Text, AppContext.BaseDirectory)
        settings.LastOutputDir = IO.Path.GetDirectoryName(paths.FinalVideoPath)
        AppSettingsStore.Save(_settingsPath, settings)
        _settings = settings

        ' The video spec uses the encoder found during detection. A Nothing audio spec means video
        ' only, with the audio stop mode set to None.
        Dim videoSpec As ProcessLaunchSpec = _ffmpegService.BuildVideoLaunchSpec(settings, paths.RawVideoPath, _capabilities.VideoEncoder)
        Dim audioSpec As ProcessLaunchSpec = _ffmpegService.BuildAudioLaunchSpec(settings, paths.RawAudioPath)

        ' All session state is reset before any process starts, so the poll timer never sees
        ' flags, a merge process or a merge duration left from a previous run.
        _session.Paths = paths
        _session.StopRequested = False
        _session.RecordingActive = True
        _session.IsPaused = False
        _session.MergeDurationSec = 0
        _session.VideoStopMode = videoSpec.StopMode
        _session.AudioStopMode = If(audioSpec Is Nothing, ProcessStopMode.None, audioSpec.StopMode)
        _session.MergeProcess = Nothing
        txtOutput.Text = paths.FinalVideoPath
        prgMerge.Value = 0

        ' Clearing the log here means merge progress parsing only sees this session's output.
        ClearLogBuffer()

        ' A video start failure aborts with RecordingActive cleared, and the timer is never
        ' started. An audio failure is tolerated: video keeps recording, and finalization later
        ' moves the raw video into place without merging.
        _session.VideoProcess = StartManagedProcess(videoSpec)
        If _session.VideoProcess Is Nothing Then
            SetStatus("Failed to start FFmpeg video process")
            AppendLogLine("Failed to start FFmpeg video process")
            _session.RecordingActive = False
            UpdateUiState()
            Return
        End If

        If audioSpec IsNot Nothing Then
            _session.AudioProcess = StartManagedProcess(audioSpec)
            If _session.AudioProcess Is Nothing Then
                SetStatus("Video is recording, but audio could not be started.")
                AppendLogLine("Failed to start audio recording process.")
            End If
        Else
            _session.AudioProcess = Nothing
        End If

        SetStatus("Recording video/mp3...")
        _pollTimer.Start()
        UpdateUiState()
    End Sub

    ''' <summary>
    ''' Does nothing when idle and refuses during a merge. A paused session is resumed first so its
    ''' processes can act on the stop request. Finalization happens later in PollTimerTick, once
    ''' both processes have exited.
    ''' </summary>
    Private Sub StopRecording()
        If Not IsProcessRunning(_session.VideoProcess) AndAlso Not IsProcessRunning(_session.AudioProcess) AndAlso Not IsProcessRunning(_session.MergeProcess) Then
            Return
        End If

        If IsProcessRunning(_session.MergeProcess) Then
            SetStatus("Merging... please wait.")
            Return
        End If

        If _session.IsPaused Then
            ResumeRecording()
        End If

        _session.StopRequested = True
        SetStatus("Stopping...")

        StopManagedProcess(_session.VideoProcess, _session.VideoStopMode)
        StopManagedProcess(_session.AudioProcess, _session.AudioStopMode)
    End Sub

    ''' <summary>
    ''' On each tick, it watches a running merge or finishes one that ended. Otherwise it disposes
    ''' exited capture processes, and once none is left it either merges (both raw files non-empty)
    ''' or finalizes with what exists.
    ''' </summary>
    Private Async Sub PollTimerTick(sender As Object, e As EventArgs)
        If _isPolling Then
            Return
        End If

        _isPolling = True

        Try
            ' Once the merge ends, its Process is disposed and cleared before CompleteMerge runs.
            ' That lets FinalizeRecordingDone see no merge and stop the timer.
            If _session.MergeProcess IsNot Nothing Then
                If IsProcessRunning(_session.MergeProcess) Then
                    UpdateMergeProgress()
                    UpdateUiState()
                    Return
                End If

                DisposeProcess(_session.MergeProcess)
                _session.MergeProcess = Nothing
                CompleteMerge()
                UpdateUiState()
                Return
            End If

            ' Exited processes are disposed and set to Nothing, so later running checks return
            ' False without touching a disposed object.
            If _session.VideoProcess IsNot Nothing AndAlso Not IsProcessRunning(_session.VideoProcess) Then
                DisposeProcess(_session.VideoProcess)
                _session.VideoProcess = Nothing
            End If

            If _session.AudioProcess IsNot Nothing AndAlso Not IsProcessRunning(_session.AudioProcess) Then
                DisposeProcess(_session.AudioProcess)
                _session.AudioProcess = Nothing
            End If

            If Not _session.RecordingActive Then
                UpdateUiState()
                Return
            End If

            ' Waits until both capture processes have exited, so neither raw file is still being
            ' written when the merge reads it.
            If IsProcessRunning(_session.VideoProcess) OrElse IsProcessRunning(_session.AudioProcess) Then
                UpdateUiState()
                Return
            End If

            ' Awaiting here keeps _isPolling set until the merge process is launched, so no other
            ' tick can start a second merge meanwhile.
            If CanFinalizeWithMerge() Then
                Await StartMergeAsync()
                UpdateUiState()
            Else
                FinalizeRecordingDone()
                UpdateUiState()
            End If
        Finally
            _isPolling = False
        End Try
    End Sub

    Private Async Function StartMergeAsync() As Task
        ' Merges into a temporary file beside the final one, so out.mp4 becomes
        ' out.mp4.merging.mp4. A leftover from an earlier run is deleted first.
        _session.Paths.MergeTempPath = _session.Paths.FinalVideoPath & ".merging.mp4"
        If IO.File.Exists(_session.Paths.MergeTempPath) Then
            IO.File.Delete(_session.Paths.MergeTempPath)
        End If

        ' The duration only scales the progress bar. The video's duration is tried first, then the
        ' audio's. If both are zero or less, the bar stays at 0 until completion.
        _session.MergeDurationSec = Await _ffmpegService.GetMediaDurationSecondsAsync(_session.Paths.RawVideoPath)
        If _session.MergeDurationSec <= 0 Then
            _session.MergeDurationSec = Await _ffmpegService.GetMediaDurationSecondsAsync(_session.Paths.RawAudioPath)
        End If

        Dim spec As ProcessLaunchSpec = _ffmpegService.BuildMergeLaunchSpec(_session.Paths.RawVideoPath, _session.Paths.RawAudioPath, _session.Paths.MergeTempPath)
        ' The capture output also holds time= lines, so the progress parsing must not see it.
        ClearLogBuffer()
        AppendLogLine("")
        AppendLogLine("Merging MP4 + MP3...")
        AppendLogLine(spec.DisplayCommand)
        SetStatus("Merging final file...")
        prgMerge.Value = 0
        _session.MergeProcess = StartManagedProcess(spec)

        If _session.MergeProcess Is Nothing Then
            FinalizeRecordingDone()
            SetStatus("Failed to start merge process")
            AppendLogLine("Failed to start merge process.")
        End If
    End Function

    ''' <summary>
    ''' Success is judged only by a non-empty temp file. It then replaces any existing final file,
    ''' and both raw files are deleted; otherwise the raw files stay. Either way the temp path is
    ''' cleared and the session is finalized.
    ''' </summary>
    Private Sub CompleteMerge()
        Dim tempPath As String = _session.Paths.MergeTempPath
        If IO.File.Exists(tempPath) AndAlso (New IO.FileInfo(tempPath)).Length > 0 Then
            If IO.File.Exists(_session.Paths.FinalVideoPath) Then
                IO.File.Delete(_session.Paths.FinalVideoPath)
            End If

            IO.File.Move(tempPath, _session.Paths.FinalVideoPath)
            If IO.File.Exists(_session.Paths.RawVideoPath) Then
                IO.File.Delete(_session.Paths.RawVideoPath)
            End If
            If IO.File.Exists(_session.Paths.RawAudioPath) Then
                IO.File.Delete(_session.Paths.RawAudioPath)
            End If

            prgMerge.Value = 100
            SetStatus("Merge completed")
            AppendLogLine("")
            AppendLogLine($"Merge completed -> {_session.Paths.FinalVideoPath}")
        Else
            SetStatus("Merge failed, keeping raw files")
            AppendLogLine("")
            AppendLogLine("Merge failed. Raw files were kept.")
        End If

        _session.Paths.MergeTempPath = ""
        FinalizeRecordingDone()
    End Sub

    Private Function CanFinalizeWithMerge() As Boolean
        Return IO.File.Exists(_session.Paths.RawVideoPath) AndAlso
               (New IO.FileInfo(_session.Paths.RawVideoPath)).Length > 0 AndAlso
               IO.File.Exists(_session.Paths.RawAudioPath) AndAlso
               (New IO.FileInfo(_session.Paths.RawAudioPath)).Length > 0
    End Function

    ''' <summary>
    ''' Runs only without usable audio: the raw video becomes the final file unless one already
    ''' exists. After a successful merge the raw files are gone, so nothing moves. After a failed
    ''' merge the audio remains, so the raw video is left as is.
    ''' </summary>
    Private Sub FinalizeRecordingDone()
        If Not IO.File.Exists(_session.Paths.RawAudioPath) OrElse (New IO.FileInfo(_session.Paths.RawAudioPath)).Length <= 0 Then
            If IO.File.Exists(_session.Paths.RawVideoPath) AndAlso Not IO.File.Exists(_session.Paths.FinalVideoPath) Then
                IO.File.Move(_session.Paths.RawVideoPath, _session.Paths.FinalVideoPath)
            End If
        End If

        _session.RecordingActive = False
        _session.IsPaused = False

        ' StopRequested separates a user stop from processes exiting on their own. When reached
        ' through CompleteMerge after a stop, this status replaces the merge result text.
        If _session.StopRequested Then
            If _session.MergeProcess Is Nothing AndAlso IO.File.Exists(_session.Paths.FinalVideoPath) Then
                SetStatus("Stopped and saved the final file")
            ElseIf _session.MergeProcess Is Nothing Then
                SetStatus("Stopped")
            End If
            AppendLogLine("")
            AppendLogLine("Stopped.")
        Else
            SetStatus("Recording finished")
            AppendLogLine("")
            AppendLogLine("Recording process exited.")
        End If

        ' The timer stops only when no process is left; otherwise later ticks keep cleaning up.
        If Not IsProcessRunning(_session.VideoProcess) AndAlso Not IsProcessRunning(_session.AudioProcess) AndAlso Not IsProcessRunning(_session.MergeProcess) Then
            _pollTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Children run hidden, with output redirected into the log. Stdin is redirected only for specs
    ''' that stop through it, which StopManagedProcess relies on. An empty FileName falls back to
    ''' cmd.exe, and a launch exception is logged and returned as Nothing, the value callers test.
    ''' </summary>
    Private Function StartManagedProcess(spec As ProcessLaunchSpec) As Process
        Try
            Dim fileName As String = spec.FileName
            If String.IsNullOrWhiteSpace(fileName) Then
                fileName = "cmd.exe"
            End If

            Dim psi As New ProcessStartInfo(fileName, spec.Arguments) With {
                .CreateNoWindow = True,
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .RedirectStandardInput = (spec.StopMode = ProcessStopMode.Stdin),
                .WorkingDirectory = AppContext.BaseDirectory
            }

            Dim p As New Process()
            p.StartInfo = psi
            p.EnableRaisingEvents = True
            ' These handlers run on thread-pool threads, hence the locked log buffer. A Nothing
            ' Data marks end of stream and is skipped.
            AddHandler p.OutputDataReceived, Sub(sender, args)
                                                 If args.Data IsNot Nothing Then
                                                     AppendLogLine(args.Data)
                                                 End If
                                             End Sub
            AddHandler p.ErrorDataReceived, Sub(sender, args)
                                                If args.Data IsNot Nothing Then
                                                    AppendLogLine(args.Data)
                                                End If
                                            End Sub

            If Not p.Start() Then
                p.Dispose()
                Return Nothing
            End If

            ' Reading must start right after Start. Otherwise the pipes are never drained, and a
            ' chatty child can block on a full pipe.
            p.BeginOutputReadLine()
            p.BeginErrorReadLine()

            Return p
        Catch ex As Exception
            AppendLogLine($"Loi khi chay process: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stdin mode sends FFmpeg's quit key q and closes the stream so the encoder can finish its
    ''' file. KillTree and any other mode kill the process with its children. This only requests the
    ''' stop, so callers must poll for exit. Exceptions, such as the process exiting in between, are
    ''' swallowed.
    ''' </summary>
    Private Sub StopManagedProcess(proc As Process, stopMode As ProcessStopMode)
        If proc Is Nothing Then
            Return
        End If

        Try
            If proc.HasExited Then
                Return
            End If

            Select Case stopMode
                Case ProcessStopMode.Stdin
                    proc.StandardInput.WriteLine("q")
                    proc.StandardInput.Flush()
                    proc.StandardInput.Close()
                Case ProcessStopMode.KillTree
                    proc.Kill(True)
                Case Else
                    proc.Kill(True)
            End Select
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' HasExited throws when no process is associated with the object; that case counts as not
    ''' running.
    ''' </summary>
    Private Function IsProcessRunning(proc As Process) As Boolean
        If proc Is Nothing Then
            Return False
        End If

        Try
            Return Not proc.HasExited
        Catch
            Return False
        End Try
    End Function

    Private Sub DisposeProcess(proc As Process)
        If proc Is Nothing Then
            Return
        End If

        Try
            proc.Dispose()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Capture mode is always Fullscreen. An output folder missing from the text box falls back to
    ''' RecordingPathHelper's default directory.
    ''' </summary>
    Private Function ReadSettingsFromUi() As AppSettings
        Dim outputDir As String = IO.Path.GetDirectoryName(txtOutput.Text)
        If String.IsNullOrWhiteSpace(outputDir) Then
            outputDir = RecordingPathHelper.GetDefaultOutputDirectory(AppContext.BaseDirectory)
        End If

        Return New AppSettings() With {
            .Host = SelectedHost(),
            .RecordingDevice = SelectedComboText(cmbRec),
            .PlaybackDevice = SelectedComboText(cmbPlay),
            .Fps = SelectedComboText(cmbFps),
            .Crf = SelectedComboText(cmbCrf),
            .UseCursor = chkCursor.Checked,
            .UseMic = chkMic.Checked,
            .UsePlayback = chkPlayback.Checked,
            .CaptureMode = "Fullscreen",
            .LastOutputDir = outputDir
        }
    End Function

    Private Function SelectedHost() As String
        Return SelectedComboText(cmbHost)
    End Function

    ''' <summary>
    ''' DropDownList combos normally have a selected item. Text is the fallback.
    ''' </summary>
    Private Function SelectedComboText(combo As ComboBox) As String
        If combo.SelectedItem IsNot Nothing Then
            Return combo.SelectedItem.ToString()
        End If

        Return combo.Text
    End Function

    ''' <summary>
    ''' Matching ignores case, but the item's own spelling is selected, so a preferred "usb mic"
    ''' selects "USB Mic". With no match the first item is selected, which is "(None)" for lists
    ''' from PrependDisabledOption. An empty list leaves no selection.
    ''' </summary>
    Private Sub FillCombo(combo As ComboBox, items As IEnumerable(Of String), preferredValue As String)
        combo.BeginUpdate()
        combo.Items.Clear()

        Dim selectedValue As String = ""
        For Each item As String In items
            combo.Items.Add(item)
            If String.Equals(item, preferredValue, StringComparison.OrdinalIgnoreCase) Then
                selectedValue = item
            End If
        Next

        If combo.Items.Count > 0 Then
            combo.SelectedItem = If(selectedValue <> "", selectedValue, combo.Items(0))
        End If

        combo.EndUpdate()
    End Sub

    Private Function PrependDisabledOption(items As IEnumerable(Of String)) As IEnumerable(Of String)
        Dim list As New List(Of String) From {"(None)"}
        list.AddRange(items)
        Return list
    End Function

    ''' <summary>
    ''' Contains compares exactly. A saved Fps of "25" is not listed, so "30" is used, and a Nothing
    ''' preference also falls back.
    ''' </summary>
    Private Function PickListValue(combo As ComboBox, preferredValue As String, fallbackValue As String) As String
        If combo.Items.Contains(preferredValue) Then
            Return preferredValue
        End If

        Return fallbackValue
    End Function

    ''' <summary>
    ''' Parses FFmpeg's time=HH:MM:SS.ff progress against the merge duration. Example:
    ''' time=00:01:30.50 with a 180 s duration gives 90.5 s, or 50.27%, truncated to 50. The value
    ''' is capped at 99 so only CompleteMerge shows 100.
    ''' </summary>
    Private Sub UpdateMergeProgress()
        If _session.MergeDurationSec <= 0 Then
            Return
        End If

        Dim matches = Regex.Matches(GetLogSnapshot(), "time=(\d{2}):(\d{2}):(\d{2})(?:\.(\d+))?", RegexOptions.IgnoreCase)
        If matches.Count = 0 Then
            Return
        End If

        ' Output is appended in order, so the last match is the newest progress line.
        Dim m = matches(matches.Count - 1)
        Dim seconds As Double = TimeSpan.FromHours(Integer.Parse(m.Groups(1).Value)).TotalSeconds
        seconds += TimeSpan.FromMinutes(Integer.Parse(m.Groups(2).Value)).TotalSeconds
        seconds += Integer.Parse(m.Groups(3).Value)
        If m.Groups(4).Success Then
            ' Fraction digits are read as written after a decimal point, so .5 and .50 both give
            ' 0.5. The invariant culture keeps the point valid on comma locales.
            seconds += Double.Parse($"0.{m.Groups(4).Value}", CultureInfo.InvariantCulture)
        End If

        Dim percent As Integer = CInt(Fix((seconds / _session.MergeDurationSec) * 100.0))
        percent = Math.Max(0, Math.Min(99, percent))
        prgMerge.Value = percent
    End Sub

    ''' <summary>
    ''' Callable from process threads; BeginInvoke re-posts the call to the UI thread without
    ''' waiting.
    ''' </summary>
    Private Sub SetStatus(message As String)
        If lblStatus.InvokeRequired Then
            lblStatus.BeginInvoke(Sub() Me.SetStatus(message))
            Return
        End If
        lblStatus.Text = message
    End Sub

    Private Sub SetNote(message As String)
        If statusStripMain Is Nothing OrElse stlNote Is Nothing Then
            Return
        End If
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() Me.SetNote(message))
            Return
        End If
        stlNote.Text = message
    End Sub

    Private Sub AppendLog(message As String)
        SyncLock _logBuffer
            _logBuffer.Append(message)
            If _logBuffer.Length > MaxLogChars Then
                _logBuffer.Remove(0, _logBuffer.Length - MaxLogChars)
            End If
        End SyncLock
    End Sub

    Private Sub AppendLogLine(message As String)
        AppendLog(message & Environment.NewLine)
    End Sub

    Private Sub ClearLogBuffer()
        SyncLock _logBuffer
            _logBuffer.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a copy taken under the lock, so regex scanning can run while process threads keep
    ''' appending.
    ''' </summary>
    Private Function GetLogSnapshot() As String
        SyncLock _logBuffer
            Return _logBuffer.ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' Busy means the flag is set or any process is alive. Stop and Pause are disabled during a
    ''' merge, and Pause also needs a live capture process.
    ''' </summary>
    Private Sub UpdateUiState()
        Dim busy As Boolean = _session.RecordingActive OrElse IsProcessRunning(_session.VideoProcess) OrElse IsProcessRunning(_session.AudioProcess) OrElse IsProcessRunning(_session.MergeProcess)
        Dim merging As Boolean = IsProcessRunning(_session.MergeProcess)

        btnStart.Enabled = Not busy
        btnBrowse.Enabled = Not busy
        btnStop.Enabled = busy AndAlso Not merging
        btnPauseResume.Enabled = busy AndAlso Not merging AndAlso (IsProcessRunning(_session.VideoProcess) OrElse IsProcessRunning(_session.AudioProcess))
        UpdatePauseResumeButtonIcon()
        cmbHost.Enabled = Not busy
        btnRefresh.Enabled = Not busy
        cmbPlay.Enabled = Not busy
        chkMic.Enabled = Not busy AndAlso (SelectedHost() <> "Windows WASAPI" OrElse Not chkPlayback.Checked)
        ' Reads chkMic.Enabled as just updated above. The microphone is unavailable when the
        ' WASAPI host and playback are both selected, matching ApplyAudioModeAsync.
        cmbRec.Enabled = Not busy AndAlso chkMic.Enabled
        chkPlayback.Enabled = Not busy
        cmbFps.Enabled = Not busy
        cmbCrf.Enabled = Not busy
        chkCursor.Enabled = Not busy
    End Sub

    ''' <summary>
    ''' Saves the UI values even mid-recording, then stops gracefully: resume if paused, request the
    ''' stop, and wait up to 3 s, pumping messages between 50 ms sleeps. Anything still alive after
    ''' that, including a merge, is killed with its process tree.
    ''' </summary>
    Private Sub RecorderForm_FormClosing(sender As Object, e As FormClosingEventArgs)
        Try
            AppSettingsStore.Save(_settingsPath, ReadSettingsFromUi())
        Catch
        End Try

        If _session.IsPaused Then
            ResumeRecording()
        End If

        StopManagedProcess(_session.VideoProcess, _session.VideoStopMode)
        StopManagedProcess(_session.AudioProcess, _session.AudioStopMode)

        Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(3)
        While DateTime.UtcNow < deadline AndAlso (IsProcessRunning(_session.VideoProcess) OrElse IsProcessRunning(_session.AudioProcess))
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While

        If IsProcessRunning(_session.VideoProcess) Then
            StopManagedProcess(_session.VideoProcess, ProcessStopMode.KillTree)
        End If
        If IsProcessRunning(_session.AudioProcess) Then
            StopManagedProcess(_session.AudioProcess, ProcessStopMode.KillTree)
        End If
        If IsProcessRunning(_session.MergeProcess) Then
            StopManagedProcess(_session.MergeProcess, ProcessStopMode.KillTree)
        End If
    End Sub

    ''' <summary>
    ''' Initialization waits until the window is visible, so FFmpeg detection and device enumeration
    ''' run while it is on screen.
    ''' </summary>
    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Await InitializeAsync()
    End Sub

    ''' <summary>
    ''' Order matters: capabilities before host choice, host before the device refresh, devices
    ''' before the audio mode, and branding last. Setting the checkboxes and host raises change
    ''' events; the guard flags are held while they are restored, so those events return at once
    ''' and the refresh and audio mode below run once, in order, before the status is set.
    ''' </summary>
    Private Async Function InitializeAsync() As Task
        _settings = AppSettingsStore.Load(_settingsPath)
        _capabilities = Await _ffmpegService.DetectCapabilitiesAsync()

        cmbFps.Items.AddRange({"15", "24", "30", "60"})
        cmbCrf.Items.AddRange({"18", "20", "23", "26", "28"})

        cmbFps.SelectedItem = PickListValue(cmbFps, _settings.Fps, "30")
        cmbCrf.SelectedItem = PickListValue(cmbCrf, _settings.Crf, "23")
        chkCursor.Checked = _settings.UseCursor
        _isLoadingAudioDevices = True
        _isApplyingAudioMode = True
        chkMic.Checked = _settings.UseMic
        chkPlayback.Checked = _settings.UsePlayback

        PopulateHostChoices(_settings.Host)
        _isLoadingAudioDevices = False
        _isApplyingAudioMode = False
        txtOutput.Text = BuildInitialOutputPath()
        Await RefreshAudioDevicesAsync()
        Await ApplyAudioModeAsync()

        If _ffmpegService.HasFfmpeg() Then
            SetStatus($"Ready. Encoder: {_capabilities.VideoEncoder}")
        Else
            SetStatus("ffmpeg.exe was not found in the core folder")
            AppendLogLine($"Missing: {_ffmpegService.FfmpegPath}")
        End If

        UpdateUiState()
        ApplyBranding()
    End Function

    ''' <summary>
    ''' Refresh is disabled while this runs, and the Finally re-enables it even after an early
    ''' return. WASAPI lists DirectShow inputs with (None) first, while playback offers only (None)
    ''' or default-device loopback. DirectShow gives both combos the same input list.
    ''' </summary>
    Private Async Function RefreshAudioDevicesAsync() As Task
        If _isLoadingAudioDevices Then
            Return
        End If

        _isLoadingAudioDevices = True
        btnRefresh.Enabled = False

        Try
            Dim hostName As String = SelectedHost()
            cmbRec.Items.Clear()
            cmbPlay.Items.Clear()

            If hostName = "Windows WASAPI" Then
                If Not _capabilities.HasWasapi Then
                    FillCombo(cmbRec, {"(Not available)"}, "(Not available)")
                    FillCombo(cmbPlay, {"(Not supported)"}, "(Not supported)")
                    SetStatus("wasapi_capture.exe was not found")
                    SetNote("wasapi_capture.exe is required to capture system audio via WASAPI loopback.")
                    Return
                End If

                ' Recording: DirectShow recording devices plus a "(None)" option
                Dim recDeviceList = Await _ffmpegService.EnumerateDshowAudioDevicesAsync()
                If recDeviceList.Count = 0 Then
                    FillCombo(cmbRec, {"(None)"}, "(None)")
                Else
                    FillCombo(cmbRec, PrependDisabledOption(recDeviceList), _settings.RecordingDevice)
                End If

                ' Playback: "(None)" or the Windows default playback loopback
                FillCombo(cmbPlay, {"(None)", "Windows Default Playback (loopback)"}, _settings.PlaybackDevice)

                SetStatus("Loaded WASAPI loopback + microphone")
                SetNote("Playback audio is captured from the Windows default playback device via wasapi_capture.exe.")
            Else
                Dim deviceList = Await _ffmpegService.EnumerateDshowAudioDevicesAsync()
                If deviceList.Count = 0 Then
                    FillCombo(cmbRec, {"(Not available)"}, "(Not available)")
                    FillCombo(cmbPlay, {"(Not available)"}, "(Not available)")
                    SetStatus("Could not enumerate audio devices")
                    SetNote("No audio devices were found via FFmpeg DirectShow.")
                    Return
                End If

                Dim items = PrependDisabledOption(deviceList)
                FillCombo(cmbRec, items, _settings.RecordingDevice)
                FillCombo(cmbPlay, items, _settings.PlaybackDevice)
                SetStatus("Audio devices loaded")
                SetNote("Playback capture works only if your driver exposes Stereo Mix or Loopback.")
            End If
        Finally
            btnRefresh.Enabled = True
            _isLoadingAudioDevices = False
        End Try
    End Function

    ''' <summary>
    ''' Device lists depend on the host and the mode rules depend on the lists, so refreshing always
    ''' precedes ApplyAudioModeAsync.
    ''' </summary>
    Private Async Sub BtnRefresh_Click(sender As Object, e As EventArgs)
        Await RefreshAudioDevicesAsync()
        Await ApplyAudioModeAsync()
    End Sub

    Private Async Sub CmbHost_SelectedIndexChanged(sender As Object, e As EventArgs)
        Await RefreshAudioDevicesAsync()
        Await ApplyAudioModeAsync()
    End Sub

    ''' <summary>
    ''' Checking playback while WASAPI is available switches the host to WASAPI, which also raises
    ''' the host handler; the guards stop overlapping runs. In WASAPI playback mode the microphone
    ''' is unchecked and disabled, and the resulting AudioModeControlChanged call returns at once.
    ''' </summary>
    Private Async Function ApplyAudioModeAsync() As Task
        If _isApplyingAudioMode Then
            Return
        End If

        _isApplyingAudioMode = True

        Try
            If chkPlayback.Checked AndAlso _capabilities.HasWasapi AndAlso SelectedHost() <> "Windows WASAPI" Then
                cmbHost.SelectedItem = "Windows WASAPI"
                Await RefreshAudioDevicesAsync()
            End If

            Dim wasapiAudioMode As Boolean = (SelectedHost() = "Windows WASAPI" AndAlso chkPlayback.Checked)
            chkMic.Enabled = Not wasapiAudioMode
            cmbRec.Enabled = Not wasapiAudioMode

            If wasapiAudioMode Then
                chkMic.Checked = False
                SetNote("Capturing system audio via WASAPI loopback. Microphone is disabled in this mode.")
            ElseIf SelectedHost() = "Windows WASAPI" Then
                SetNote("Playback audio is captured from the Windows default playback device via wasapi_capture.exe.")
            ElseIf cmbPlay.Items.Count > 0 Then
                SetNote("Playback capture works only if your driver exposes Stereo Mix or Loopback.")
            End If
        Finally
            _isApplyingAudioMode = False
        End Try
    End Function

    Private Async Sub AudioModeControlChanged(sender As Object, e As EventArgs)
        Await ApplyAudioModeAsync()
    End Sub
End Class
