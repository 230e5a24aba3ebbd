Imports System.Runtime.InteropServices

''' <summary>
''' The user32 functions and constants that WinSleeperAppcontext calls. Hook handles are Integer,
''' as the fields hold them.
''' </summary>
Module Win32
    ''' <summary>
    ''' The callback of a low-level hook runs on the thread that installed it, and that thread must
    ''' keep pumping messages for the callback to be called.
    ''' </summary>
    Public Const WH_KEYBOARD_LL As Integer = 13
    Public Const WH_MOUSE_LL As Integer = 14

    <StructLayout(LayoutKind.Sequential)> Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Returns 0 on failure; the delegate passed as lpfn must stay referenced while the hook is
    ''' set, or the garbage collector may free it while Windows still calls it.
    ''' </summary>
    Public Declare Function SetWindowsHookEx Lib "user32" Alias "SetWindowsHookExA" (ByVal idHook As Integer, ByVal lpfn As Callback, ByVal hMod As IntPtr, ByVal dwThreadId As Integer) As Integer
    Public Declare Function UnhookWindowsHookEx Lib "user32" (ByVal hHook As Integer) As Boolean
    Public Declare Function CallNextHookEx Lib "user32" (ByVal hHook As Integer, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
    Public Declare Function GetDesktopWindow Lib "user32" () As IntPtr
    Public Declare Function GetShellWindow Lib "user32" () As IntPtr
    Public Declare Function GetForegroundWindow Lib "user32" () As IntPtr
    ''' <summary>
    ''' Fills lpRect in screen coordinates and returns False if it fails, for example for an invalid
    ''' window handle.
    ''' </summary>
    Public Declare Function GetWindowRect Lib "user32" (ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
End Module
