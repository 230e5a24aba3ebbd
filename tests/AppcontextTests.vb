Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts a WinSleeperAppcontext as Sub Main does, from the default settings and what
''' the test sets, and reaches its private members by reflection.
''' </summary>
Public Class AppcontextTests
    Implements IDisposable

    Private Const Members As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
    Private ReadOnly settings As WinSleeper.My.MySettings = WinSleeper.My.MySettings.Default
    Private context As WinSleeperAppcontext

    Public Sub New()
        settings.Reset()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Invoke("CaptureInput", False)
        context.Dispose()
    End Sub

    Private Function Field(ByVal name As String) As Object
        Return GetType(WinSleeperAppcontext).GetField(name, Members).GetValue(context)
    End Function

    Private Function Invoke(ByVal name As String, ParamArray args() As Object) As Object
        Return GetType(WinSleeperAppcontext).GetMethod(name, Members).Invoke(context, args)
    End Function

    <Fact> Public Sub StartInstallsHooksAndStartsCountdown()
        settings.timeout = 7
        context = New WinSleeperAppcontext
        Dim timer As Timer = Field("_Timer1")
        Assert.NotEqual(0, Field("hHookKeybord"))
        Assert.NotEqual(0, Field("hHookMouse"))
        Assert.True(timer.Enabled)
        Assert.Equal(7 * 60000, timer.Interval)
    End Sub
End Class
