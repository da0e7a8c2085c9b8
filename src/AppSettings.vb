''' <summary>
''' Each initializer is the default that Load returns when the file is missing or unreadable, and
''' deserialization keeps it for any property absent from the JSON.
''' </summary>
Public Class AppSettings
    Public Property Host As String = "DirectShow"
    ''' <summary>
    ''' Blank or null device names read from disk become "(None)".
    ''' </summary>
    Public Property RecordingDevice As String = "(None)"
    Public Property PlaybackDevice As String = "(None)"
    Public Property Fps As String = "30"
    Public Property Crf As String = "23"

    Public Property UseCursor As Boolean = True
    Public Property UseMic As Boolean = True
    Public Property UsePlayback As Boolean = False

    Public Property CaptureMode As String = "Fullscreen"
    Public Property RegionX As Integer
    Public Property RegionY As Integer
    Public Property RegionWidth As Integer = 1280
    Public Property RegionHeight As Integer = 720
    Public Property LastOutputDir As String = ""
End Class
