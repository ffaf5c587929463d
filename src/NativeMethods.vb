Option Strict On
Option Explicit On

Imports System.Text

''' <summary>
''' user32 declarations. The W entry points are named explicitly, so the same declarations hold
''' on Windows and under Mono.
''' </summary>
Friend NotInheritable Class NativeMethods

    Friend Const SW_RESTORE As Integer = 9

    Friend Shared ReadOnly HWND_TOP As IntPtr = IntPtr.Zero
    Friend Shared ReadOnly HWND_TOPMOST As New IntPtr(-1)
    Friend Shared ReadOnly HWND_NOTOPMOST As New IntPtr(-2)

    Friend Const SWP_NOSIZE As UInteger = &H1UI
    Friend Const SWP_NOMOVE As UInteger = &H2UI
    Friend Const SWP_SHOWWINDOW As UInteger = &H40UI

    Private Const GWL_EXSTYLE As Integer = -20
    Private Const WS_EX_TOPMOST As Integer = &H8

    Private Sub New()
    End Sub

    Friend Declare Unicode Function GetForegroundWindow Lib "user32.dll" () As IntPtr
    Friend Declare Unicode Function IsWindow Lib "user32.dll" (hWnd As IntPtr) As Boolean
    Friend Declare Unicode Function IsIconic Lib "user32.dll" (hWnd As IntPtr) As Boolean
    Friend Declare Unicode Function ShowWindow Lib "user32.dll" (hWnd As IntPtr, nCmdShow As Integer) As Boolean
    Friend Declare Unicode Function BringWindowToTop Lib "user32.dll" (hWnd As IntPtr) As Boolean
    Friend Declare Unicode Function SetForegroundWindow Lib "user32.dll" (hWnd As IntPtr) As Boolean
    Friend Declare Unicode Function SetWindowPos Lib "user32.dll" (hWnd As IntPtr, hWndInsertAfter As IntPtr, x As Integer, y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean

    Private Declare Unicode Function GetWindowTextLength Lib "user32.dll" Alias "GetWindowTextLengthW" (hWnd As IntPtr) As Integer
    Private Declare Unicode Function GetWindowText Lib "user32.dll" Alias "GetWindowTextW" (hWnd As IntPtr, lpString As StringBuilder, nMaxCount As Integer) As Integer
    Private Declare Unicode Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongW" (hWnd As IntPtr, nIndex As Integer) As Integer

    Friend Declare Unicode Function RegisterHotKey Lib "user32.dll" (hWnd As IntPtr, id As Integer, fsModifiers As UInteger, vk As UInteger) As Boolean
    Friend Declare Unicode Function UnregisterHotKey Lib "user32.dll" (hWnd As IntPtr, id As Integer) As Boolean

    Friend Shared Function GetWindowTitle(hWnd As IntPtr) As String
        Dim len As Integer = GetWindowTextLength(hWnd)
        If len <= 0 Then Return ""
        Dim sb As New StringBuilder(len + 1)
        GetWindowText(hWnd, sb, sb.Capacity)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Reads the extended style, so a window made topmost by another program counts too.
    ''' </summary>
    Friend Shared Function IsTopMostWindow(hWnd As IntPtr) As Boolean
        Return (GetWindowLong(hWnd, GWL_EXSTYLE) And WS_EX_TOPMOST) <> 0
    End Function

    ''' <summary>
    ''' Windows refuses SetForegroundWindow from a process that is not allowed to take the
    ''' foreground, so success is judged by which window is in front afterwards.
    ''' </summary>
    Friend Shared Function ForceForegroundWindow(hWnd As IntPtr) As Boolean
        If SetForegroundWindow(hWnd) Then Return True
        Return GetForegroundWindow() = hWnd
    End Function
End Class
