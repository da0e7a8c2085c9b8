Public Class FfmpegCapabilities
    Public Property HasDshow As Boolean
    Public Property HasWasapi As Boolean
    ''' <summary>
    ''' Starts as mpeg4 until some other code assigns a different encoder.
    ''' </summary>
    Public Property VideoEncoder As String = "mpeg4"
End Class
