Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts a WinSleeperAppcontext as Sub Main does, from the default settings and what
''' the test sets, and reaches its private members and handlers by reflection.
''' </summary>
Public Class AppcontextTests
    Implements IDisposable

    ''' <summary>
    ''' Only non-public members are found, instance or shared; a public name makes GetField or
    ''' GetMethod return Nothing, and the call on it then throws.
    ''' </summary>
    Private Const Members As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
    ''' <summary>
    ''' All tests share the one Default instance, which is why parallel runs are disabled and the
    ''' constructor resets it.
    ''' </summary>
    Private ReadOnly settings As WinSleeper.My.MySettings = WinSleeper.My.MySettings.Default
    Private context As WinSleeperAppcontext

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts from the defaults: 15
        ' minutes, Suspend, no programs and the full-screen box unchecked.
        settings.Reset()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test and also from inside ListedProgramPostponesSleep; context must
        ' already be set, or this throws.
        Invoke(context, "CaptureInput", False)
        context.Dispose()
    End Sub

    Private Shared Function Field(ByVal target As Object, ByVal name As String) As Object
        ' Returns Object; callers assign it to typed variables by implicit conversion, which needs
        ' Option Strict Off.
        Return target.GetType().GetField(name, Members).GetValue(target)
    End Function

    Private Shared Function Invoke(ByVal target As Object, ByVal name As String, ParamArray args() As Object) As Object
        ' args goes straight to MethodInfo.Invoke, so its count and types must fit the method's
        ' parameters.
        Return target.GetType().GetMethod(name, Members).Invoke(target, args)
    End Function

    ' Calls one of the context's event handlers as Windows Forms would.
    Private Sub Raise(ByVal handler As String)
        ' A Nothing sender and EventArgs.Empty fit the handlers that take (sender, EventArgs).
        Invoke(context, handler, Nothing, EventArgs.Empty)
    End Sub

    Private Function Timer() As Timer
        Return Field(context, "_Timer1")
    End Function

    Private Function Hooks() As Integer()
        ' Element 0 is the keyboard hook and element 1 the mouse hook; the tests read 0 as not
        ' installed.
        Return {Field(context, "hHookKeybord"), Field(context, "hHookMouse")}
    End Function

    <Fact> Public Sub StartInstallsHooksAndStartsCountdown()
        settings.timeout = 7
        context = New WinSleeperAppcontext
        Assert.DoesNotContain(0, Hooks())
        Assert.True(Timer.Enabled)
        ' Interval is in milliseconds: 7 minutes gives 7 * 60000 = 420000.
        Assert.Equal(7 * 60000, Timer.Interval)
    End Sub

    <Fact> Public Sub IdleTickRemovesHooksAndRestartsWhenSleepFails()
        context = New WinSleeperAppcontext
        Dim callback As Callback = Field(context, "callbackKeyboard")
        Raise("Timer1_Tick")
        ' Mono's SetSuspendState fails, so the hooks are set anew and the countdown runs again.
        Assert.NotSame(callback, Field(context, "callbackKeyboard"))
        Assert.DoesNotContain(0, Hooks())
        Assert.True(Timer.Enabled)
    End Sub

    <Fact> Public Sub InputRestoresFullTimeout()
        ' Listing the running test process makes each tick postpone, which leaves the 10000 ms
        ' interval that the input is then checked against.
        settings.processes = Process.GetCurrentProcess.ProcessName
        context = New WinSleeperAppcontext
        For Each hook In {"callbackKeyboard", "callbackMouse"}
            ' Each pass ticks first so that the interval is 10000 before any input; input must
            ' raise it back to 15 minutes, or 900000 ms.
            Raise("Timer1_Tick")
            Dim callback As Callback = Field(context, hook)
            ' A negative code is passed on without restarting the countdown.
            callback(-1, IntPtr.Zero, IntPtr.Zero)
            Assert.Equal(10000, Timer.Interval)
            callback(0, IntPtr.Zero, IntPtr.Zero)
            Assert.Equal(15 * 60000, Timer.Interval)
            Assert.True(Timer.Enabled)
        Next
    End Sub

    <Fact> Public Sub ListedProgramPostponesSleep()
        ' The test process is the second name in the list, so the matching must look past the
        ' first entry.
        settings.processes = "keinprogramm|" & Process.GetCurrentProcess.ProcessName
        context = New WinSleeperAppcontext
        Raise("Timer1_Tick")
        Assert.Equal(10000, Timer.Interval)
        Assert.DoesNotContain(0, Hooks())

        ' Removes the first context's hooks before a second one is built from the new list; xUnit
        ' then calls Dispose again for the second.
        Dispose()
        settings.processes = "keinprogramm"
        context = New WinSleeperAppcontext
        Raise("Timer1_Tick")
        ' With no listed program running, the tick no longer falls back to the 10000 ms interval.
        Assert.NotEqual(10000, Timer.Interval)
    End Sub

    <Fact> Public Sub FullScreenWindowPostponesSleep()
        settings.notinfullscreen = True
        context = New WinSleeperAppcontext
        ' Bounds equal to the whole primary screen are what make this window count as full screen.
        Using window As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual, .Bounds = Screen.PrimaryScreen.Bounds}
            window.Show()
            ' Pumps messages so the window is shown before focus moves to it.
            Application.DoEvents()
            ' Without a window manager, Activate does not move the X input focus.
            Process.Start("xdotool", "windowfocus --sync " & window.Handle.ToString).WaitForExit()
            Raise("Timer1_Tick")
            Assert.Equal(10000, Timer.Interval)
            ' Shrinking the window below the screen size makes the next tick treat it as not full
            ' screen.
            window.Size = New Size(300, 200)
            Application.DoEvents()
            Raise("Timer1_Tick")
            Assert.NotEqual(10000, Timer.Interval)
        End Using
    End Sub

    <Fact> Public Sub MenuPausesAndResumes()
        context = New WinSleeperAppcontext
        Dim item As MenuItem = Field(context, "_MenuItem3")
        Dim icon As NotifyIcon = Field(context, "_NotifyIcon1")
        Raise("ContextMenu1_Show")
        Assert.Equal("Deaktivieren", item.Text)
        Raise("MenuItem3_Click")
        Assert.Equal({0, 0}, Hooks())
        Assert.False(Timer.Enabled)
        ' Icon has no value equality and each property read builds a new Icon, so a single pixel
        ' at (8, 8) is compared to tell the two icons apart.
        Assert.Equal(WinSleeper.My.Resources.clock2.ToBitmap.GetPixel(8, 8), icon.Icon.ToBitmap.GetPixel(8, 8))
        ' The pause outlasts OK in the settings and waking from sleep.
        Raise("MenuItem1_Click")
        Field(Field(context, "_FormSettings1"), "_Button1").PerformClick()
        Dim window As FormMsg = Field(context, "_FormMsg1")
        ' Message 0x218 with wParam 0x12 is the resume broadcast that FormMsg raises as
        ' SuspendEnd.
        Invoke(window, "WndProc", Message.Create(window.Handle, &H218, New IntPtr(&H12), IntPtr.Zero))
        Assert.Equal({0, 0}, Hooks())
        Assert.False(Timer.Enabled)
        Raise("ContextMenu1_Show")
        ' The menu text reads Aktivieren only while the program is paused.
        Assert.Equal("Aktivieren", item.Text)
        Raise("MenuItem3_Click")
        Assert.DoesNotContain(0, Hooks())
        Assert.True(Timer.Enabled)
        Assert.Equal(WinSleeper.My.Resources.clock.ToBitmap.GetPixel(8, 8), icon.Icon.ToBitmap.GetPixel(8, 8))
    End Sub

    <Fact> Public Sub SettingsWindowStoresOnlyOnOK()
        context = New WinSleeperAppcontext
        ' A right double click opens nothing, the menu opens one window, a double click no other.
        Invoke(context, "NotifyIcon1_MouseDoubleClick", Nothing, New MouseEventArgs(MouseButtons.Right, 2, 0, 0, 0))
        Assert.Null(Field(context, "_FormSettings1"))
        Raise("MenuItem1_Click")
        Dim form As FormSettings = Field(context, "_FormSettings1")
        Invoke(context, "NotifyIcon1_MouseDoubleClick", Nothing, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
        Assert.Same(form, Field(context, "_FormSettings1"))

        ' The values are set on the controls as a user would set them, and only OK copies them
        ' out.
        Field(form, "NumericUpDown1").Value = 3
        ' Index 1 maps to Hibernate.
        Field(form, "ComboBox1").SelectedIndex = 1
        Field(form, "TextBox1").Text = "a|b"
        Field(form, "CheckBox1").Checked = True
        Field(form, "_Button1").PerformClick()
        Assert.Null(Field(context, "_FormSettings1"))
        ' Putting all four values into Object arrays lets one Equal compare the Integer, the enum,
        ' the String and the Boolean together.
        Assert.Equal(New Object() {3, PowerState.Hibernate, "a|b", True}, {settings.timeout, settings.standbymode, settings.processes, settings.notinfullscreen})
        ' The new timeout takes effect at once: 3 * 60000 = 180000 ms.
        Assert.Equal(3 * 60000, Timer.Interval)

        Raise("MenuItem1_Click")
        form = Field(context, "_FormSettings1")
        ' The reopened form shows the stored 3; NumericUpDown.Value is Decimal, hence 3D.
        Assert.Equal(3D, Field(form, "NumericUpDown1").Value)
        Field(form, "NumericUpDown1").Value = 9
        ' Cancel discards the 9, which leaves both the setting and the interval at 3 minutes.
        Field(form, "_Button2").PerformClick()
        Assert.Null(Field(context, "_FormSettings1"))
        Assert.Equal(3, settings.timeout)
        Assert.Equal(3 * 60000, Timer.Interval)
    End Sub

    <Fact> Public Sub PowerBroadcastStopsAndRestarts()
        context = New WinSleeperAppcontext
        Dim window As FormMsg = Field(context, "_FormMsg1")
        ' Message 0x218 with wParam 0x4 is the suspend broadcast that FormMsg raises as
        ' SuspendStart.
        Invoke(window, "WndProc", Message.Create(window.Handle, &H218, New IntPtr(&H4), IntPtr.Zero))
        Assert.Equal({0, 0}, Hooks())
        Assert.False(Timer.Enabled)
        Invoke(window, "WndProc", Message.Create(window.Handle, &H218, New IntPtr(&H12), IntPtr.Zero))
        Assert.DoesNotContain(0, Hooks())
        Assert.True(Timer.Enabled)
        ' Waking brings back the full default timeout of 15 minutes.
        Assert.Equal(15 * 60000, Timer.Interval)
    End Sub

    <Fact> Public Sub ExitClosesSettingsAndRemovesHooks()
        context = New WinSleeperAppcontext
        Raise("MenuItem1_Click")
        Dim form As FormSettings = Field(context, "_FormSettings1")
        ' The exit handler must also dispose a settings window that is still open.
        Raise("MenuItem2_Click")
        Assert.True(form.IsDisposed)
        ' Windows no longer knows the handles, so removing them again fails.
        Assert.False(WinSleeper.Win32.UnhookWindowsHookEx(Hooks(0)))
        Assert.False(WinSleeper.Win32.UnhookWindowsHookEx(Hooks(1)))
    End Sub
End Class
