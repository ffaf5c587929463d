Option Strict On
Option Explicit On

''' <summary>
''' Hidden window (never shown) that owns the global hotkeys. Each hotkey is registered with its
''' HotkeyKind value as the id, so WM_HOTKEY's wParam is the kind.
''' </summary>
Friend NotInheritable Class HotkeyWindow
    Inherits NativeWindow

    Private Const WM_HOTKEY As Integer = &H312

    Private ReadOnly registeredIds As New List(Of Integer)

    Friend Event HotkeyPressed As EventHandler(Of HotkeyEventArgs)

    Public Sub New()
        ' Mono's CreateHandle throws on a Caption of Nothing, and on the HWND_MESSAGE parent, so
        ' this is a plain top-level window with a name. Without WS_VISIBLE it is never shown.
        Dim cp As New CreateParams() With {.Caption = "PauseFocusHotkeyWindow"}
        CreateHandle(cp)
    End Sub

    ''' <summary>
    ''' Empty specs are skipped. A failure does not stop the rest: every hotkey that could not
    ''' be registered is named in errorText, and the result is False.
    ''' </summary>
    Friend Function RegisterAll(pause As HotKeySpec, shift As HotKeySpec, ctrl As HotKeySpec, togglePin As HotKeySpec, toggleAutoUnpin As HotKeySpec, clearAll As HotKeySpec, ByRef errorText As String) As Boolean
        Dim failed As New List(Of String)
        RegisterOne(HotkeyKind.Pause, pause, failed)
        RegisterOne(HotkeyKind.ShiftPause, shift, failed)
        RegisterOne(HotkeyKind.CtrlPause, ctrl, failed)
        RegisterOne(HotkeyKind.TogglePinEnabled, togglePin, failed)
        RegisterOne(HotkeyKind.ToggleAutoUnpin, toggleAutoUnpin, failed)
        RegisterOne(HotkeyKind.ClearAll, clearAll, failed)

        errorText = String.Join(", ", failed)
        Return failed.Count = 0
    End Function

    Private Sub RegisterOne(kind As HotkeyKind, spec As HotKeySpec, failed As List(Of String))
        If spec.IsEmpty Then Return
        If NativeMethods.RegisterHotKey(Handle, CInt(kind), CUInt(spec.Modifiers), CUInt(spec.VirtualKey)) Then
            registeredIds.Add(CInt(kind))
        Else
            failed.Add(spec.ToDisplayString())
        End If
    End Sub

    Friend Sub UnregisterAll()
        For Each id As Integer In registeredIds
            NativeMethods.UnregisterHotKey(Handle, id)
        Next
        registeredIds.Clear()
    End Sub

    Friend Sub Destroy()
        DestroyHandle()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_HOTKEY Then
            RaiseEvent HotkeyPressed(Me, New HotkeyEventArgs(CType(m.WParam.ToInt32(), HotkeyKind)))
            Return
        End If
        MyBase.WndProc(m)
    End Sub
End Class
