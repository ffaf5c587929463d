Option Strict On
Option Explicit On

''' <summary>
''' Carries which hotkey fired; HotkeyWindow builds it from WM_HOTKEY's wParam.
''' </summary>
Friend NotInheritable Class HotkeyEventArgs
    Inherits EventArgs

    Friend ReadOnly Property Kind As HotkeyKind

    Public Sub New(kindValue As HotkeyKind)
        Kind = kindValue
    End Sub
End Class
