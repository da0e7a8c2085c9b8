Imports System.Diagnostics

Public Class RecordingSession
    ''' <summary>
    ''' The three process references stay Nothing until assigned, and MergeProcess is held apart
    ''' from the two capture processes.
    ''' </summary>
    Public Property VideoProcess As Process
    Public Property AudioProcess As Process
    Public Property MergeProcess As Process
    Public Property VideoStopMode As ProcessStopMode
    Public Property AudioStopMode As ProcessStopMode
    Public Property StopRequested As Boolean
    Public Property RecordingActive As Boolean
    Public Property IsPaused As Boolean
    Public Property MergeDurationSec As Double
    ''' <summary>
    ''' Paths is created with the session, so it is never Nothing on a new instance.
    ''' </summary>
    Public Property Paths As New RecordingPaths()
End Class
