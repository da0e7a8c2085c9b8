Public Enum ProcessStopMode
    None = 0
    Stdin = 1
    KillTree = 2
End Enum

''' <summary>
''' FileName, Arguments and DisplayCommand start as empty strings rather than Nothing, so they can
''' be read before anything is assigned.
''' </summary>
Public Class ProcessLaunchSpec
    Public Property FileName As String = ""
    Public Property Arguments As String = ""
    Public Property StopMode As ProcessStopMode
    Public Property DisplayCommand As String = ""
End Class
