Imports System.Runtime.InteropServices

Public NotInheritable Class NativeHotkey
    ''' <summary>
    ''' Message id Windows posts to the registering window when one of its hotkeys is pressed;
    ''' compare it against Message.Msg in the window procedure.
    ''' </summary>
    Public Const WM_HOTKEY As Integer = &H312

    Private Sub New()
    End Sub

    <Flags>
    Public Enum HotkeyModifiers As UInteger
        None = 0
        Alt = &H1
        Control = &H2
        Shift = &H4
        Win = &H8
        ''' <summary>
        ''' NoRepeat stops Windows from sending repeated WM_HOTKEY messages while the key
        ''' combination is held down.
        ''' </summary>
        NoRepeat = &H4000
    End Enum

    ''' <summary>
    ''' SetLastError lets a caller read the failure reason with Marshal.GetLastWin32Error after this
    ''' returns False.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As HotkeyModifiers, vk As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
    End Function
End Class

Public NotInheritable Class ProcessSuspendHelper
    <DllImport("ntdll.dll", SetLastError:=True)>
    Private Shared Function NtSuspendProcess(processHandle As IntPtr) As Integer
    End Function

    <DllImport("ntdll.dll", SetLastError:=True)>
    Private Shared Function NtResumeProcess(processHandle As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' A zero handle is ignored, and the status code NtSuspendProcess returns is not examined.
    ''' </summary>
    Public Shared Sub Suspend(processHandle As IntPtr)
        If processHandle = IntPtr.Zero Then
            Return
        End If

        NtSuspendProcess(processHandle)
    End Sub

    ''' <summary>
    ''' The brackets are needed because Resume is a Visual Basic keyword; it matches Suspend,
    ''' including the zero-handle check.
    ''' </summary>
    Public Shared Sub [Resume](processHandle As IntPtr)
        If processHandle = IntPtr.Zero Then
            Return
        End If

        NtResumeProcess(processHandle)
    End Sub

    Private Sub New()
    End Sub
End Class

Module Program
    <STAThread>
    Friend Sub Main(args As String())
        ' These settings take effect only when made before the first window is created, so they
        ' come before Application.Run. The DPI mode (SystemAware) is set in App.config.
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New Form1())
    End Sub
End Module
