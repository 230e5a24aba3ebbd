''' <summary>
''' The window that hears Windows' power broadcast. Show only creates its handle: the window is
''' never seen.
''' </summary>
Public Class FormMsg
    Inherits System.Windows.Forms.Form

    Public Event SuspendStart()
    Public Event SuspendEnd()

    Private Const WM_POWERBROADCAST As Integer = &H218
    Private Const PBT_APMSUSPEND As Integer = &H4
    Private Const PBT_APMRESUMEAUTOMATIC As Integer = &H12

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        If Not IsHandleCreated Then
            CreateHandle()
        End If
        MyBase.SetVisibleCore(False)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_POWERBROADCAST Then
            Select Case m.WParam.ToInt32
                Case PBT_APMSUSPEND
                    RaiseEvent SuspendStart()
                Case PBT_APMRESUMEAUTOMATIC
                    RaiseEvent SuspendEnd()
            End Select
        End If
        MyBase.WndProc(m)
    End Sub
End Class
