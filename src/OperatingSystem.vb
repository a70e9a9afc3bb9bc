''' <summary>
''' Switches the display on and off and turns the desktop screen saver off and back on for the
''' current user. The monitor methods broadcast a system command and record the state that was
''' requested. The screen-saver methods edit the ScreenSaveActive registry value, and
''' EnableScreenSaver only undoes a change that DisableScreenSaver made.
''' </summary>
Public Class OperatingSystem

    'References and source http://social.msdn.microsoft.com/Forums/en-US/12109f55-cd16-417a-8227-4a03879b7289/monitor-power-vb-vs-2005-code-examples?forum=vbgeneral 
    'Used for turning the monitor on and off

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    ''' <summary>
    ''' Broadcast to all top-level windows as a WM_SYSCOMMAND, with MONITOR_ON or MONITOR_OFF as the
    ''' lParam choosing the requested power state.
    ''' </summary>
    Const SC_MONITORPOWER As Long = &HF170
    Const MONITOR_ON As Long = -1
    Const MONITOR_OFF As Long = 2
    Const WM_SYSCOMMAND As Long = &H112
    Const HWND_BROADCAST As Integer = &HFFFF

    ''' <summary>
    ''' Set only when DisableScreenSaver itself changed the value from "1" to "0".
    ''' </summary>
    Private _IsScreenSaverDisabledByUs As Boolean = False
    ''' <summary>
    ''' Reflects the last command sent, not the monitor's actual state.
    ''' </summary>
    Private _IsMonitorOn As Boolean = True

    Property IsMonitorOn() As Boolean
        Get
            Return _IsMonitorOn
        End Get ' Get
        Set(ByVal Value As Boolean)
            _IsMonitorOn = Value
        End Set ' Set
    End Property

    Sub TurnMonitorOn()
        ' Errors are ignored, so IsMonitorOn is updated even if the SendMessage call fails.
        On Error Resume Next

        SendMessage(HWND_BROADCAST, WM_SYSCOMMAND, SC_MONITORPOWER, MONITOR_ON)
        IsMonitorOn = True
    End Sub

    Sub TurnMonitorOff()
        On Error Resume Next

        SendMessage(HWND_BROADCAST, WM_SYSCOMMAND, SC_MONITORPOWER, MONITOR_OFF)
        IsMonitorOn = False
    End Sub

    Sub DisableScreenSaver()
        On Error Resume Next

        ' A missing value reads as "0", so nothing is written and the flag stays False.
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ScreenSaveActive", "0") = "1" Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ScreenSaveActive", "0", Microsoft.Win32.RegistryValueKind.String)
            _IsScreenSaverDisabledByUs = True
        End If

    End Sub

    Sub EnableScreenSaver()
        On Error Resume Next

        ' A screen saver that was already off before DisableScreenSaver ran is left off.
        If _IsScreenSaverDisabledByUs = True Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ScreenSaveActive", "1", Microsoft.Win32.RegistryValueKind.String)
        End If

    End Sub

End Class
