''' <summary>
''' Every path starts as an empty string; Prepare fills all of them except MergeTempPath.
''' </summary>
Public Class RecordingPaths
    Public Property FinalVideoPath As String = ""
    Public Property RawVideoPath As String = ""
    Public Property RawAudioPath As String = ""
    Public Property MergeTempPath As String = ""
End Class
