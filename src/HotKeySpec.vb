Option Strict On
Option Explicit On

''' <summary>
''' One hotkey: Win32 modifier bits (MOD_ALT 1, MOD_CONTROL 2, MOD_SHIFT 4, MOD_WIN 8) and a
''' virtual-key code. (0,0) means unassigned.
''' </summary>
Friend Structure HotKeySpec

    Friend ReadOnly Property Modifiers As Integer
    Friend ReadOnly Property VirtualKey As Integer

    Public Sub New(modifiersValue As Integer, virtualKeyValue As Integer)
        Modifiers = modifiersValue
        VirtualKey = virtualKeyValue
    End Sub

    ''' <summary>
    ''' Without a key there is nothing to register, whatever the modifier bits say.
    ''' </summary>
    Friend ReadOnly Property IsEmpty As Boolean
        Get
            Return VirtualKey = 0
        End Get
    End Property

    ''' <summary>
    ''' For example (4,19) gives "Shift+Pause" and (3,80) gives "Ctrl+Alt+P".
    ''' </summary>
    Friend Function ToDisplayString() As String
        If IsEmpty Then Return "(なし)"

        Dim parts As New List(Of String)
        If (Modifiers And 2) <> 0 Then parts.Add("Ctrl")
        If (Modifiers And 1) <> 0 Then parts.Add("Alt")
        If (Modifiers And 4) <> 0 Then parts.Add("Shift")
        If (Modifiers And 8) <> 0 Then parts.Add("Win")
        ' Keys values match Windows virtual-key codes, so the enum name is the key's name.
        parts.Add(CType(VirtualKey, Keys).ToString())
        Return String.Join("+", parts)
    End Function
End Structure
