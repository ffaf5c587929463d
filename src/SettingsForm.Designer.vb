Partial Class SettingsForm
    Inherits Form

    Private ReadOnly cbPinEnabled As CheckBox
    Private ReadOnly cbAutoUnpin As CheckBox

    Private ReadOnly tbPause As TextBox
    Private ReadOnly tbShift As TextBox
    Private ReadOnly tbCtrl As TextBox
    Private ReadOnly tbTogglePin As TextBox
    Private ReadOnly tbToggleAutoUnpin As TextBox
    Private ReadOnly tbClearAll As TextBox

    Private ReadOnly btnClearPause As Button
    Private ReadOnly btnClearShift As Button
    Private ReadOnly btnClearCtrl As Button
    Private ReadOnly btnClearTogglePin As Button
    Private ReadOnly btnClearToggleAutoUnpin As Button
    Private ReadOnly btnClearClearAll As Button

    Private ReadOnly btnOk As Button
    Private ReadOnly btnCancel As Button
End Class
