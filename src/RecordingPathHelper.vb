Imports System.IO
Imports System.Text.RegularExpressions

Public NotInheritable Class RecordingPathHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' GetFolderPath returns an empty string when the Videos folder cannot be resolved, and
    ''' baseDirectory is used instead; this method never creates the folder.
    ''' </summary>
    Public Shared Function GetDefaultOutputDirectory(baseDirectory As String) As String
        Dim videosDir = Environment.GetFolderPath(Environment.SpecialFolder.MyVideos)
        If String.IsNullOrWhiteSpace(videosDir) Then
            Return baseDirectory
        End If

        Return Path.Combine(videosDir, "Easy Screen Recorder")
    End Function

    ''' <summary>
    ''' Creates the folder first, so the returned file name, "screen_" plus a yyyyMMdd_HHmmss stamp
    ''' and ".mp4", points into a directory that exists.
    ''' </summary>
    Public Shared Function GetDefaultOutputPath(baseDirectory As String) As String
        Dim outDir = GetDefaultOutputDirectory(baseDirectory)
        Directory.CreateDirectory(outDir)
        Return Path.Combine(outDir, BuildTimestampedFileName("screen"))
    End Function

    Public Shared Function Prepare(seedPath As String, baseDirectory As String) As RecordingPaths
        ' seedPath must not be Nothing, because Trim runs before the blank check.
        Dim resolvedPath = seedPath.Trim()
        If String.IsNullOrWhiteSpace(resolvedPath) Then
            resolvedPath = GetDefaultOutputPath(baseDirectory)
        End If

        Dim targetDirectory = Path.GetDirectoryName(resolvedPath)
        ' A bare name such as "clip.mp4" has no directory part, so it goes into the default output
        ' folder.
        If String.IsNullOrWhiteSpace(targetDirectory) Then
            targetDirectory = GetDefaultOutputDirectory(baseDirectory)
        End If

        Directory.CreateDirectory(targetDirectory)
        Dim baseName = Path.GetFileNameWithoutExtension(resolvedPath)
        If String.IsNullOrWhiteSpace(baseName) Then
            baseName = "screen"
        End If

        ' Removes a stamp left by an earlier recording, so "clip_12345678_123456" becomes "clip"
        ' and a reused name gets one new stamp rather than two.
        baseName = StripAutoTimestamp(baseName)
        ' All three files share this single stamp so they group together; the seed's own extension
        ' is dropped and the final file is always .mp4.
        Dim stamp = DateTime.Now.ToString("yyyyMMdd_HHmmss")

        Return New RecordingPaths With {
            .FinalVideoPath = Path.Combine(targetDirectory, $"{baseName}_{stamp}.mp4"),
            .RawVideoPath = Path.Combine(targetDirectory, $"{baseName}_{stamp}.video.mp4"),
            .RawAudioPath = Path.Combine(targetDirectory, $"{baseName}_{stamp}.audio.mp3")
        }
    End Function

    Private Shared Function BuildTimestampedFileName(baseName As String) As String
        Return $"{baseName}_{DateTime.Now:yyyyMMdd_HHmmss}.mp4"
    End Function

    Private Shared Function StripAutoTimestamp(name As String) As String
        ' Matches only eight digits, an underscore and six digits at the very end, so
        ' "a_1234_5678" is left unchanged.
        Dim timestampMatch = Regex.Match(name, "^(.*)_\d{8}_\d{6}$")
        Return If(timestampMatch.Success, timestampMatch.Groups(1).Value, name)
    End Function
End Class
