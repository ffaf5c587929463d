' Names six hotkey actions, each fixed to an integer from zero to five.
Option Strict On
Option Explicit On

Enum HotkeyKind
    Pause = 0
    ShiftPause = 1
    CtrlPause = 2
    TogglePinEnabled = 3
    ToggleAutoUnpin = 4
    ClearAll = 5
End Enum
