' Runs as a tray-only application that puts the machine into standby or hibernation after a set
' number of minutes without keyboard or mouse input. Global low-level keyboard and mouse hooks
' call the shared ResetTimer through the static instance reference, so every input event restarts
' the countdown. When the timer fires, the tick handler retries ten seconds later while a listed
' process runs or, if enabled, a full-screen window has focus. Otherwise it removes the hooks,
' stops the timer and requests suspension. FormMsg's suspend events and the tray toggle switch
' hooks and timer off and on, and settings are saved when the settings window closes with OK.
Imports System.Runtime.InteropServices

''' <summary>
''' Signature of a hook procedure: the hook code, the two message parameters and the result passed
''' back to Windows.
''' </summary>
Public Delegate Function Callback(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
Public Class WinSleeperAppcontext
    Inherits ApplicationContext
    Private components As System.ComponentModel.IContainer
    


    Private WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Private WithEvents ContextMenu1 As System.Windows.Forms.ContextMenu
    Private WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Private WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Private WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Private WithEvents Timer1 As System.Windows.Forms.Timer
    Private WithEvents FormSettings1 As FormSettings
    Private WithEvents FormMsg1 As FormMsg


    ''' <summary>
    ''' The delegates are held in fields so the garbage collector cannot reclaim them while native
    ''' code still holds the function pointers.
    ''' </summary>
    <MarshalAs(UnmanagedType.FunctionPtr)> Private callbackKeyboard As Callback
    <MarshalAs(UnmanagedType.FunctionPtr)> Private callbackMouse As Callback
    ''' <summary>
    ''' Shared so the shared hook procedures can pass them to CallNextHookEx. Zero means "not
    ''' installed", and the tray menu reads the keyboard handle as the active/inactive state.
    ''' </summary>
    Private Shared hHookKeybord As Integer = 0
    Private Shared hHookMouse As Integer = 0
    Private wsoptions As WinSleeperOptions
    ''' <summary>
    ''' Set in the constructor before the hooks are installed, because the first input event already
    ''' calls ResetTimer through it.
    ''' </summary>
    Private Shared myinstance As WinSleeperAppcontext
    ' Set by "Deaktivieren" in the tray menu, so the settings window and waking keep the pause.
    Private paused As Boolean
    ''' <summary>
    ''' Desktop and shell windows span the whole screen, so CheckFullscreen excludes them by these
    ''' handles.
    ''' </summary>
    Private hDesktop As IntPtr
    Private hShell As IntPtr
    ''' <summary>
    ''' Settings copied from and back to My.Settings. Timeout is in minutes, and processes is a
    ''' "|"-separated list of process names.
    ''' </summary>
    Public Structure WinSleeperOptions
        Dim timeout As Integer
        Dim standbymode As PowerState
        Dim processes As String
        Dim notinfullscreen As Boolean
        Dim debugenabled As Boolean
        Dim debugfile As String
    End Structure

    Public Sub New()

        MyBase.New()
        hDesktop = GetDesktopWindow()
        hShell = GetShellWindow()

        wsoptions.standbymode = My.Settings.standbymode
        wsoptions.timeout = My.Settings.timeout
        wsoptions.processes = My.Settings.processes
        wsoptions.notinfullscreen = My.Settings.notinfullscreen

        InitializeContext()
        myinstance = Me
        ' Installed only after myinstance is assigned; see the field comment.
        CaptureInput(True)

        ' Minutes to milliseconds: a timeout of 15 gives 15 * 1000 * 60 = 900000 ms.
        Timer1.Interval = wsoptions.timeout * 1000 * 60
        Timer1.Enabled = True
    End Sub



    ''' <summary>
    ''' Activation installs each hook only while its handle is zero, so repeated calls never stack
    ''' hooks. If installation fails, the handle stays zero and the next activation tries again.
    ''' Deactivation unhooks both hooks and zeroes both handles.
    ''' </summary>
    Private Sub CaptureInput(ByVal activate As Boolean)
        If activate Then
            If hHookKeybord.Equals(0) Then
                callbackKeyboard = AddressOf KeybordHookProc
                ' Thread id 0 makes the hook global. The module handle of the executing assembly's
                ' first module is passed as the hook's module.
                hHookKeybord = SetWindowsHookEx(WH_KEYBOARD_LL, callbackKeyboard, Marshal.GetHINSTANCE(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0)), 0)
                If hHookKeybord.Equals(0) Then
                    MessageBox.Show("Keybord Hook Failed:" & vbCrLf & hHookKeybord.ToString & vbCrLf & Marshal.GetLastWin32Error(), "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If

            If hHookMouse.Equals(0) Then
                callbackMouse = AddressOf MouseHookProc
                hHookMouse = SetWindowsHookEx(WH_MOUSE_LL, callbackMouse, Marshal.GetHINSTANCE(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0)), 0)
                If hHookMouse.Equals(0) Then
                    MessageBox.Show("Mouse Hook Failed" & vbCrLf & hHookMouse.ToString & vbCrLf & Marshal.GetLastWin32Error(), "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        Else
            UnhookWindowsHookEx(hHookKeybord)
            hHookKeybord = 0
            UnhookWindowsHookEx(hHookMouse)
            hHookMouse = 0
        End If
    End Sub

    ''' <summary>
    ''' The Index values put the toggle item first, above "Einstellungen" and "Beenden". Its text is
    ''' filled in when the menu pops up.
    ''' </summary>
    Private Sub InitializeContext()
        Me.components = New System.ComponentModel.Container
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenu1 = New System.Windows.Forms.ContextMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.Timer1 = New System.Windows.Forms.Timer

        'NotifyIcon1
        Me.NotifyIcon1.ContextMenu = Me.ContextMenu1
        Me.NotifyIcon1.Icon = My.Resources.clock
        Me.NotifyIcon1.Text = "WinSleeper"
        Me.NotifyIcon1.Visible = True
        'ContextMenu1 
        Me.ContextMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem2, Me.MenuItem3})

        'MenuItem1
        Me.MenuItem1.Index = 1
        Me.MenuItem1.Text = "Einstellungen"
        Me.MenuItem1.DefaultItem = True
        'MenuItem2 
        Me.MenuItem2.Index = 2
        Me.MenuItem2.Text = "Beenden"

        'MenuItem3
        Me.MenuItem3.Index = 0
        Me.MenuItem3.Text = ""

        ' FormMsg raises the SuspendStart and SuspendEnd events handled below.
        FormMsg1 = New FormMsg
        FormMsg1.Show()
    End Sub

    Private Sub ContextMenu1_Show(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenu1.Popup
        ' A zero keyboard handle means input capture is off, so the item offers "Aktivieren".
        MenuItem3.Text = IIf(hHookKeybord.Equals(0), "Aktivieren", "Deaktivieren")

    End Sub
    ''' <summary>
    ''' Switches hooks, timer, icon and the paused flag together. The flag lets SuspendEnd and the
    ''' settings dialog keep the pause.
    ''' </summary>
    Private Sub MenuItem3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        If hHookKeybord.Equals(0) Then
            CaptureInput(True)
            Timer1.Enabled = True
            NotifyIcon1.Icon = My.Resources.clock
            paused = False
        Else
            CaptureInput(False)
            Timer1.Enabled = False
            NotifyIcon1.Icon = My.Resources.clock2
            paused = True
        End If
    End Sub
    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ShowForm()
        End If
    End Sub

    Private Sub MenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        ShowForm()
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        ExitThread()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        If CheckProcesses() Then
            ' Checks again in ten seconds instead of waiting a full timeout. The next input event
            ' restores the full interval through ResetTimer.
            Timer1.Interval = 10000
            Exit Sub
        End If

        If wsoptions.notinfullscreen Then
            If CheckFullscreen() Then
                Timer1.Interval = 10000
                Exit Sub
            End If
        End If

        ' Hooks and timer are stopped before suspending. The SuspendEnd handler re-installs the
        ' hooks and restarts the countdown, or this handler does when the request fails.
        CaptureInput(False)
        Timer1.Enabled = False
        ' Requests suspension without forcing it and without disabling wake events. A False result
        ' means the request failed, so the resume path restores hooks and countdown at once.
        If Not Application.SetSuspendState(wsoptions.standbymode, False, False) Then
            FormMsg1_SuspendEnd()
        End If
    End Sub
    ''' <summary>
    ''' On OK the options are adopted, persisted and the countdown restarted. Clearing the reference
    ''' makes ShowForm create a fresh window next time.
    ''' </summary>
    Private Sub FormSettings1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles FormSettings1.FormClosed

        If FormSettings1.DialogResult = DialogResult.OK Then

            wsoptions = FormSettings1.wsoptions
            My.Settings.standbymode = wsoptions.standbymode
            My.Settings.timeout = wsoptions.timeout
            My.Settings.processes = wsoptions.processes
            My.Settings.notinfullscreen = wsoptions.notinfullscreen
            My.Settings.Save()
            ResetTimer()
            ' While paused the new timeout waits for "Aktivieren".
            Timer1.Enabled = Not paused
        End If
        FormSettings1 = Nothing
    End Sub
    Private Sub FormMsg1_SuspendStart() Handles FormMsg1.SuspendStart
        CaptureInput(False)
        Timer1.Enabled = False

    End Sub
    ''' <summary>
    ''' Also called directly after a failed suspend request. While paused, capture stays off.
    ''' </summary>
    Private Sub FormMsg1_SuspendEnd() Handles FormMsg1.SuspendEnd
        If paused Then Exit Sub
        CaptureInput(True)
        ResetTimer()
    End Sub
    ''' <summary>
    ''' Each running ProcessName, which has no ".exe", is compared case-sensitively with every list
    ''' entry; for example "vlc|notepad" matches a process named "vlc". The first match returns
    ''' True.
    ''' </summary>
    Private Function CheckProcesses() As Boolean
        Dim processlist() As Process = Process.GetProcesses
        Dim listsplit() As String
        listsplit = wsoptions.processes.Split("|")
        For i = 0 To processlist.Length - 1
            For j = 0 To listsplit.Length - 1
                If processlist(i).ProcessName = listsplit(j) Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Only the width and height of the foreground window are compared with its monitor's bounds,
    ''' not its position. For example, a 1920x1080 window on a 1920x1080 monitor counts as full
    ''' screen.
    ''' </summary>
    Private Function CheckFullscreen() As Boolean
        Dim rct As RECT
        Dim hWnd As IntPtr = GetForegroundWindow()

        If hWnd.Equals(0) OrElse
                hWnd.Equals(hDesktop) Or
                hWnd.Equals(hShell) Then
            Return False
        End If

        GetWindowRect(hWnd, rct)

        Dim Screen As Rectangle
        Screen = Windows.Forms.Screen.FromHandle(hWnd).Bounds

        If (rct.Bottom - rct.Top) = Screen.Height And (rct.Right - rct.Left) = Screen.Width Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Keeps at most one settings window. A second request only brings the existing window to the
    ''' front.
    ''' </summary>
    Private Sub ShowForm()
        If FormSettings1 Is Nothing Then
            FormSettings1 = New FormSettings
            FormSettings1.wsoptions = wsoptions
            FormSettings1.Show()
        End If
        FormSettings1.Activate()
    End Sub

    ''' <summary>
    ''' The settings window is closed, the hooks and the tray icon removed before the base ends the
    ''' message loop.
    ''' </summary>
    Protected Overrides Sub ExitThreadCore()
        If Not FormSettings1 Is Nothing Then
            FormSettings1.Close()
        End If

        UnhookWindowsHookEx(hHookKeybord)
        UnhookWindowsHookEx(hHookMouse)
        NotifyIcon1.Visible = False

        MyBase.ExitThreadCore()
    End Sub

    ''' <summary>
    ''' Disposing the container also disposes NotifyIcon1, which was created with it.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not IsNothing(components) Then
                components.Dispose()
            End If
        End If
    End Sub
    ''' <summary>
    ''' For a negative nCode the event must be passed on untouched. Every other event restarts the
    ''' countdown and is still passed on, so input is never blocked.
    ''' </summary>
    Private Shared Function KeybordHookProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
        If (nCode < 0) Then
            Return (CallNextHookEx(hHookKeybord, nCode, wParam, lParam))
        End If

        ResetTimer()
        Return (CallNextHookEx(hHookKeybord, nCode, wParam, lParam))
    End Function
    Private Shared Function MouseHookProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer

        If (nCode < 0) Then
            Return (CallNextHookEx(hHookMouse, nCode, wParam, lParam))
        End If

        ResetTimer()
        Return (CallNextHookEx(hHookMouse, nCode, wParam, lParam))
    End Function
    ''' <summary>
    ''' Disabling and re-enabling restarts the countdown from the full interval. This also undoes
    ''' the ten-second recheck interval set in Timer1_Tick.
    ''' </summary>
    Shared Sub ResetTimer()
        myinstance.Timer1.Enabled = False
        myinstance.Timer1.Interval = myinstance.wsoptions.timeout * 1000 * 60
        myinstance.Timer1.Enabled = True
    End Sub

End Class
