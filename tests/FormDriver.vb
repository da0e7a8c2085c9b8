' Runs Form1 on a dedicated STA thread with its own message loop, and lets test code run work on
' that thread synchronously through Control.Invoke. Before that thread starts, ComSpec and PATH
' are pointed at the test output folder. Each instance then writes the given settings to
' SettingsPath, shows a new Form1 and waits until its status reports the encoder. Tests read
' private controls by field name, click them and poll conditions every 100 ms. Parallel runs are
' off because all tests share one UI thread, settings file and process tree.
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs Form1 with a message loop on one UI thread, as Program does, with the host stand-ins that
''' the build put beside the tests, and drives it through its own controls.
''' </summary>
Public NotInheritable Class FormDriver
    Implements IDisposable

    Public Shared ReadOnly SettingsPath As String = Path.Combine(AppContext.BaseDirectory, "screen-recorder.settings.json")
    ''' <summary>
    ''' One UI thread serves every form for the whole run.
    ''' </summary>
    Private Shared ReadOnly UiInvoker As Control = StartUiThread()
    Public ReadOnly Form As Form1

    Public Sub New(settings As AppSettings)
        AppSettingsStore.Save(SettingsPath, settings)
        Form = OnUi(Function() New Form1())
        OnUi(Sub() Form.Show())
        ' Tests act only once the form reports Ready.
        WaitFor(Function() Ctl(Of Label)("lblStatus").Text.StartsWith("Ready. Encoder"))
    End Sub

    Private Shared Function StartUiThread() As Control
        ' Set before the UI thread exists, so every process the form launches inherits them.
        Environment.SetEnvironmentVariable("ComSpec", Path.Combine(AppContext.BaseDirectory, "cmd.exe"))
        Environment.SetEnvironmentVariable("PATH", AppContext.BaseDirectory & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Dim invoker As Control = Nothing
        Dim ready As New ManualResetEventSlim()
        Dim ui As New Thread(Sub()
                                 invoker = New Control()
                                 ' Reading Handle creates the window that Invoke posts to.
                                 Dim handle = invoker.Handle
                                 ready.Set()
                                 Application.Run()
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' Blocks until the handle exists; Invoke on a control without a handle would throw.
        ready.Wait()
        Return invoker
    End Function

    Public Shared Function OnUi(Of T)(work As Func(Of T)) As T
        ' Invoke blocks until the UI thread has run the delegate, and returns its result as
        ' Object.
        Return CType(UiInvoker.Invoke(work), T)
    End Function

    Public Shared Sub OnUi(work As Action)
        UiInvoker.Invoke(work)
    End Sub

    Public Function Ctl(Of T As Control)(name As String) As T
        ' Reads the form's private field; a wrong name makes GetField return Nothing, and the call
        ' then throws.
        Return CType(GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), T)
    End Function

    Public ReadOnly Property Status As String
        Get
            Return OnUi(Function() Ctl(Of Label)("lblStatus").Text)
        End Get
    End Property

    Public Sub Click(buttonName As String)
        OnUi(Sub() Ctl(Of Button)(buttonName).PerformClick())
    End Sub

    Public Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim deadline = DateTime.UtcNow.AddSeconds(seconds)
        ' The condition runs on the UI thread, so it reads controls from the thread that owns
        ' them.
        While Not OnUi(condition)
            If DateTime.UtcNow > deadline Then
                ' The current status in the message shows where the form stopped.
                Throw New TimeoutException($"Status: {Status}")
            End If
            Thread.Sleep(100)
        End While
    End Sub

    Public Sub WaitForStatus(expected As String)
        WaitFor(Function() Ctl(Of Label)("lblStatus").Text = expected)
    End Sub

    ''' <summary>
    ''' The state letter of every process that descends from this one (the capture processes and
    ''' their children), from /proc.
    ''' </summary>
    Public Shared Function ChildProcessStates() As List(Of String)
        Dim parents As New Dictionary(Of Integer, (Parent As Integer, State As String))
        For Each procDir In Directory.GetDirectories("/proc")
            Dim pid As Integer
            If Integer.TryParse(Path.GetFileName(procDir), pid) Then
                Try
                    ' The command name in stat is in parentheses and may contain spaces, so the
                    ' line is split after the last ')': fields(1) is the state letter and
                    ' fields(2) the parent pid.
                    Dim fields = File.ReadAllText(Path.Combine(procDir, "stat")).Split(")"c).Last().Split(" "c)
                    parents(pid) = (Integer.Parse(fields(2)), fields(1))
                Catch
                End Try
            End If
        Next

        Dim ours As New List(Of Integer) From {Process.GetCurrentProcess().Id}
        Dim states As New List(Of String)
        Dim i = 0
        ' Breadth-first walk from this process: ours grows while it is being scanned, and the walk
        ' stops when no new descendants turn up.
        While i < ours.Count
            For Each entry In parents.Where(Function(p) p.Value.Parent = ours(i))
                ours.Add(entry.Key)
                states.Add(entry.Value.State)
            Next
            i += 1
        End While
        Return states
    End Function

    ''' <summary>
    ''' The codec types of the streams in a media file, as ffprobe lists them.
    ''' </summary>
    Public Shared Function StreamTypes(mediaPath As String) As String
        Using probe = Process.Start(New ProcessStartInfo("ffprobe", $"-v error -show_entries stream=codec_type -of csv=p=0 ""{mediaPath}""") With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True
        })
            ' ffprobe prints one codec type per line, for example "video\naudio\n", which becomes
            ' "video,audio".
            Return String.Join(",", probe.StandardOutput.ReadToEnd().Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
        End Using
    End Function

    Public Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Close runs the form's closing handlers, which the closing test expects to save settings
        ' and end capture processes.
        OnUi(Sub() Form.Close())
    End Sub
End Class
