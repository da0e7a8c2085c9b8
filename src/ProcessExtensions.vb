Imports System.Runtime.CompilerServices

''' <summary>
''' The two Process members that the recorder calls and that .NET Framework 4.8 does not have.
''' </summary>
Module ProcessExtensions
    <Extension>
    Public Function WaitForExitAsync(proc As Process) As Task
        Return Task.Run(Sub() proc.WaitForExit())
    End Function

    ''' <summary>
    ''' With entireProcessTree, taskkill /T ends the process and all of its descendants, so a shell
    ''' pipeline does not leave its tools running.
    ''' </summary>
    <Extension>
    Public Sub Kill(proc As Process, entireProcessTree As Boolean)
        If Not entireProcessTree Then
            proc.Kill()
            Return
        End If

        Using taskkill = Process.Start(New ProcessStartInfo("taskkill", $"/PID {proc.Id} /T /F") With {
            .CreateNoWindow = True,
            .UseShellExecute = False
        })
            taskkill.WaitForExit()
        End Using
    End Sub
End Module
