Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Public Class FfmpegService
    ''' <summary>
    ''' Directory from which ResolveToolPath starts its upward search, and the working directory for
    ''' every probe process that RunAndCaptureOutputAsync starts.
    ''' </summary>
    Private ReadOnly _baseDirectory As String
    Private ReadOnly _ffmpegPath As String
    Private ReadOnly _wasapiCapturePath As String

    Public Sub New(baseDirectory As String)
        _baseDirectory = baseDirectory
        ' Both tool paths are resolved once, at construction. If a tool is found nowhere, the path
        ' still points under the base directory, so HasFfmpeg and HasWasapiCapture report False
        ' rather than throwing.
        _ffmpegPath = ResolveToolPath(IO.Path.Combine("core", "ffmpeg.exe"))
        _wasapiCapturePath = ResolveToolPath(IO.Path.Combine("core", "wasapi_capture.exe"))
    End Sub

    Public ReadOnly Property FfmpegPath As String
        Get
            Return _ffmpegPath
        End Get
    End Property

    Public ReadOnly Property WasapiCapturePath As String
        Get
            Return _wasapiCapturePath
        End Get
    End Property

    Public Function HasFfmpeg() As Boolean
        Return IO.File.Exists(_ffmpegPath)
    End Function

    Public Function HasWasapiCapture() As Boolean
        Return IO.File.Exists(_wasapiCapturePath)
    End Function

    ''' <summary>
    ''' Builds a gdigrab desktop capture with the video stream only; audio is recorded separately
    ''' and joined later by BuildMergeLaunchSpec. Blank Fps or Crf settings fall back to 30 and 23.
    ''' </summary>
    Public Function BuildVideoLaunchSpec(settings As AppSettings, outputPath As String, videoEncoder As String) As ProcessLaunchSpec
        Dim fps = If(String.IsNullOrWhiteSpace(settings.Fps), "30", settings.Fps)
        Dim crf = If(String.IsNullOrWhiteSpace(settings.Crf), "23", settings.Crf)
        Dim cursor = If(settings.UseCursor, "1", "0")

        Dim args = $"-hide_banner -y -f gdigrab -draw_mouse {cursor} -framerate {fps} -i desktop"
        ' The encoder name normally comes from DetectVideoEncoder. Crf affects only the libx264
        ' branch of GetVideoEncodeArgs. +faststart moves the MP4 index to the front of the file
        ' once recording finishes.
        args &= $" -map 0:v:0 {GetVideoEncodeArgs(videoEncoder, crf)} -movflags +faststart {QuotePath(outputPath)}"

        Return New ProcessLaunchSpec() With {
            .FileName = _ffmpegPath,
            .Arguments = args,
            .StopMode = ProcessStopMode.Stdin,
            .DisplayCommand = $"{QuotePath(_ffmpegPath)} {args}"
        }
    End Function

    ''' <summary>
    ''' Returns Nothing when the WASAPI helper is missing or when no usable audio device is
    ''' selected, so callers must check for Nothing before launching.
    ''' </summary>
    Public Function BuildAudioLaunchSpec(settings As AppSettings, outputPath As String) As ProcessLaunchSpec
        Dim hasMic = settings.UseMic AndAlso IsRealDevice(settings.RecordingDevice)
        Dim hasPlayback = settings.UsePlayback AndAlso IsRealDevice(settings.PlaybackDevice)

        ' On the WASAPI host with playback enabled, system sound is captured by the helper and
        ' piped as raw 16-bit stereo 48 kHz PCM into ffmpeg's stdin. The microphone is not
        ' included on this path.
        If String.Equals(settings.Host, "Windows WASAPI", StringComparison.Ordinal) AndAlso hasPlayback Then
            If Not HasWasapiCapture() Then
                Return Nothing
            End If

            Dim ffmpegEncodeArgs = $"{QuotePath(_ffmpegPath)} -hide_banner -y -f s16le -ar 48000 -ac 2 -i pipe:0 -map 0:a:0 -f mp3 -c:a libmp3lame -b:a 192k -write_xing 0 -flush_packets 1 {QuotePath(outputPath)}"
            ' The whole pipeline is wrapped in one extra pair of quotes because cmd /c strips the
            ' outer quotes. This keeps the quoted tool and output paths intact. 2>nul discards the
            ' helper's stderr so that only PCM flows through the pipe. Stop kills the pipeline, so
            ' -flush_packets 1 makes ffmpeg write each packet at once rather than lose its buffer.
            Dim shellCommand = $"""{QuotePath(_wasapiCapturePath)} --sample-rate 48000 --channels 2 --bit-depth 16 2>nul | {ffmpegEncodeArgs}"""

            ' The command runs through ComSpec so that cmd performs the pipe. Stopping it uses
            ' KillTree, since the two tools are child processes of the shell.
            Return New ProcessLaunchSpec() With {
                .FileName = Environment.GetEnvironmentVariable("ComSpec"),
                .Arguments = $"/d /c {shellCommand}",
                .StopMode = ProcessStopMode.KillTree,
                .DisplayCommand = $"{Environment.GetEnvironmentVariable("ComSpec")} /d /c {shellCommand}"
            }
        End If

        Dim inputs As New List(Of String)()
        Dim streamIndex = 0
        ' Used to avoid opening the same dshow device twice when the microphone and playback
        ' selections name the same device, compared case-insensitively.
        Dim samePhysicalDevice = String.Equals(settings.RecordingDevice, settings.PlaybackDevice, StringComparison.OrdinalIgnoreCase)

        If hasMic Then
            inputs.Add($"-thread_queue_size 1024 -f dshow -audio_buffer_size 50 -i audio={QuotePath(settings.RecordingDevice)}")
            streamIndex += 1
        End If

        If hasPlayback Then
            ' Playback is added when it names a different device, or when the microphone was not
            ' added. For example, with both set to the same device and UseMic off, streamIndex is
            ' 0, so playback is still opened once.
            If Not samePhysicalDevice OrElse streamIndex <= 0 Then
                inputs.Add($"-thread_queue_size 1024 -f dshow -audio_buffer_size 50 -i audio={QuotePath(settings.PlaybackDevice)}")
                streamIndex += 1
            End If
        End If

        If streamIndex = 0 Then
            Return Nothing
        End If

        Dim argumentsBuilder = New StringBuilder()
        argumentsBuilder.Append("-hide_banner -y ")
        argumentsBuilder.Append(String.Join(" ", inputs))

        ' One input is encoded directly. Two inputs are mixed with amix; duration=longest keeps
        ' going until the longer input ends, so a silent or stalled input does not cut the
        ' recording short.
        If streamIndex = 1 Then
            argumentsBuilder.Append(" -map 0:a:0 -c:a libmp3lame -b:a 192k ")
            argumentsBuilder.Append(QuotePath(outputPath))
        Else
            argumentsBuilder.Append(" -filter_complex ""[0:a][1:a]amix=inputs=2:duration=longest:dropout_transition=0[aout]"" -map ""[aout]"" -c:a libmp3lame -b:a 192k ")
            argumentsBuilder.Append(QuotePath(outputPath))
        End If

        Dim arguments = argumentsBuilder.ToString()
        Return New ProcessLaunchSpec() With {
            .FileName = _ffmpegPath,
            .Arguments = arguments,
            .StopMode = ProcessStopMode.Stdin,
            .DisplayCommand = $"{QuotePath(_ffmpegPath)} {arguments}"
        }
    End Function

    ''' <summary>
    ''' Copies the video stream unchanged and re-encodes the MP3 audio to AAC. -shortest ends the
    ''' output at the shorter track. It runs to completion, so no stop mode is needed.
    ''' </summary>
    Public Function BuildMergeLaunchSpec(rawVideoPath As String, rawAudioPath As String, mergeTempPath As String) As ProcessLaunchSpec
        Dim arguments = $"-hide_banner -y -i {QuotePath(rawVideoPath)} -i {QuotePath(rawAudioPath)}"
        arguments &= $" -map 0:v:0 -map 1:a:0 -c:v copy -c:a aac -b:a 192k -shortest -movflags +faststart {QuotePath(mergeTempPath)}"

        Return New ProcessLaunchSpec() With {
            .FileName = _ffmpegPath,
            .Arguments = arguments,
            .StopMode = ProcessStopMode.None,
            .DisplayCommand = $"{QuotePath(_ffmpegPath)} {arguments}"
        }
    End Function

    ''' <summary>
    ''' Rejects blank names and the three placeholder entries, compared case-insensitively, so those
    ''' entries never reach a dshow -i argument.
    ''' </summary>
    Public Function IsRealDevice(deviceName As String) As Boolean
        If String.IsNullOrWhiteSpace(deviceName) Then Return False
        Return Not String.Equals(deviceName, "(None)", StringComparison.OrdinalIgnoreCase) AndAlso
            Not String.Equals(deviceName, "(Not available)", StringComparison.OrdinalIgnoreCase) AndAlso
            Not String.Equals(deviceName, "(Not supported)", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Scans ffmpeg -encoders output for lines whose flag column starts with V. Preference runs
    ''' libx264, then libopenh264, then h264_mf; if none of them appears, mpeg4 is returned.
    ''' </summary>
    Private Function DetectVideoEncoder(output As String) As String
        If Regex.IsMatch(output, "^\s*V\S*\s+libx264\b", RegexOptions.IgnoreCase Or RegexOptions.Multiline) Then
            Return "libx264"
        End If
        If Regex.IsMatch(output, "^\s*V\S*\s+libopenh264\b", RegexOptions.IgnoreCase Or RegexOptions.Multiline) Then
            Return "libopenh264"
        End If
        If Regex.IsMatch(output, "^\s*V\S*\s+h264_mf\b", RegexOptions.IgnoreCase Or RegexOptions.Multiline) Then
            Return "h264_mf"
        End If
        Return "mpeg4"
    End Function

    ''' <summary>
    ''' Any unrecognised encoder name, including Nothing, falls to the mpeg4 branch. Every branch
    ''' forces yuv420p.
    ''' </summary>
    Private Function GetVideoEncodeArgs(videoEncoder As String, crf As String) As String
        Select Case videoEncoder
            Case "libx264"
                Return $"-c:v libx264 -preset veryfast -crf {crf} -pix_fmt yuv420p"
            Case "libopenh264"
                Return "-c:v libopenh264 -b:v 8M -pix_fmt yuv420p"
            Case "h264_mf"
                Return "-c:v h264_mf -b:v 8M -pix_fmt yuv420p"
            Case Else
                Return "-c:v mpeg4 -q:v 3 -pix_fmt yuv420p"
        End Select
    End Function

    ''' <summary>
    ''' Checks the base directory, then up to six parent directories in turn, and returns the first
    ''' place where the tool exists. The loop stops early at the filesystem root.
    ''' </summary>
    Private Function ResolveToolPath(relativePath As String) As String
        Dim current = _baseDirectory
        For i = 0 To 6
            Dim candidate = IO.Path.GetFullPath(IO.Path.Combine(current, relativePath))
            If IO.File.Exists(candidate) Then
                Return candidate
            End If

            Dim parent = IO.Directory.GetParent(current)
            If parent Is Nothing Then Exit For
            current = parent.FullName
        Next

        Return IO.Path.GetFullPath(IO.Path.Combine(_baseDirectory, relativePath))
    End Function

    ''' <summary>
    ''' Only wraps the value in double quotes; quotes already inside the value are not escaped.
    ''' </summary>
    Private Shared Function QuotePath(value As String) As String
        Return $"""{value}"""
    End Function

    ''' <summary>
    ''' HasWasapi is set even when ffmpeg is absent. In that case HasDshow and VideoEncoder keep
    ''' their default values.
    ''' </summary>
    Public Async Function DetectCapabilitiesAsync() As Task(Of FfmpegCapabilities)
        Dim capabilities = New FfmpegCapabilities() With {
            .HasWasapi = HasWasapiCapture()
        }

        If Not HasFfmpeg() Then
            Return capabilities
        End If

        Dim devicesOutput = Await RunAndCaptureOutputAsync(_ffmpegPath, "-hide_banner -devices").ConfigureAwait(False)
        ' A D in the flag column of -devices output marks dshow as available for input.
        capabilities.HasDshow = Regex.IsMatch(devicesOutput, "^\s*D\s+dshow\b", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

        Dim encodersOutput = Await RunAndCaptureOutputAsync(_ffmpegPath, "-hide_banner -encoders").ConfigureAwait(False)
        capabilities.VideoEncoder = DetectVideoEncoder(encodersOutput)

        Return capabilities
    End Function

    Public Async Function EnumerateDshowAudioDevicesAsync() As Task(Of List(Of String))
        Dim devices As New List(Of String)()
        If Not HasFfmpeg() Then Return devices

        ' Opening the dummy input is expected to fail, but before failing ffmpeg prints the device
        ' list, which RunAndCaptureOutputAsync returns as part of its text.
        Dim output = Await RunAndCaptureOutputAsync(_ffmpegPath, "-hide_banner -list_devices true -f dshow -i dummy").ConfigureAwait(False)
        ' Captures each quoted name followed by (audio). Names are trimmed, empty ones are
        ' dropped, and duplicates are removed case-insensitively while the first-seen order is
        ' kept.
        Dim audioMatches = Regex.Matches(output, """([^""]+)"" \(audio\)", RegexOptions.IgnoreCase)

        For Each audioMatch As Match In audioMatches
            Dim name = audioMatch.Groups(1).Value.Trim()
            If name.Length > 0 AndAlso Not devices.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                devices.Add(name)
            End If
        Next

        Return devices
    End Function

    ''' <summary>
    ''' Returns 0 when the file or ffmpeg is missing, or when no Duration line is found, so 0 cannot
    ''' be told apart from a failure.
    ''' </summary>
    Public Async Function GetMediaDurationSecondsAsync(path As String) As Task(Of Double)
        If Not IO.File.Exists(path) OrElse Not HasFfmpeg() Then
            Return 0
        End If

        Dim output = Await RunAndCaptureOutputAsync(_ffmpegPath, $"-hide_banner -i {QuotePath(path)}").ConfigureAwait(False)
        ' For example, Duration: 00:01:05.50 yields 0 + 60 + 5 + 0.50 = 65.5 seconds. The fraction
        ' is read as 0.50 with invariant culture, so a comma decimal separator in the local
        ' culture cannot break it.
        Dim durationMatch = Regex.Match(output, "Duration:\s*(\d{2}):(\d{2}):(\d{2})(?:\.(\d+))?", RegexOptions.IgnoreCase)
        If Not durationMatch.Success Then
            Return 0
        End If

        Dim seconds = TimeSpan.FromHours(Integer.Parse(durationMatch.Groups(1).Value)).TotalSeconds
        seconds += TimeSpan.FromMinutes(Integer.Parse(durationMatch.Groups(2).Value)).TotalSeconds
        seconds += Integer.Parse(durationMatch.Groups(3).Value)
        If durationMatch.Groups(4).Success Then
            seconds += Double.Parse($"0.{durationMatch.Groups(4).Value}", CultureInfo.InvariantCulture)
        End If

        Return seconds
    End Function

    ''' <summary>
    ''' Returns stdout and stderr joined by a line break; ffmpeg prints its listings and media info
    ''' on stderr.
    ''' </summary>
    Private Async Function RunAndCaptureOutputAsync(fileName As String, arguments As String) As Task(Of String)
        Dim output = New StringBuilder()

        Dim startInfo = New ProcessStartInfo(fileName, arguments) With {
            .CreateNoWindow = True,
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .WorkingDirectory = _baseDirectory
        }

        Using proc = New Process()
            proc.StartInfo = startInfo
            proc.Start()
            ' Both streams are read at the same time as waiting for exit, so that a full pipe
            ' buffer on either stream cannot stall the child process.
            Dim outTask = proc.StandardOutput.ReadToEndAsync()
            Dim errTask = proc.StandardError.ReadToEndAsync()
            Await Task.WhenAll(New Task() {outTask, errTask, proc.WaitForExitAsync()}).ConfigureAwait(False)
            output.Append(outTask.Result)
            output.AppendLine()
            output.Append(errTask.Result)
        End Using

        Return output.ToString()
    End Function
End Class
