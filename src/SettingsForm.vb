''' <summary>
''' Modal dialog that edits six hotkeys and two pin options, taking starting values through the
''' constructor and handing results back through its properties. Clicking a read-only box arms
''' capture for that row; the form-level KeyDown handler then turns the next non-modifier key plus
''' the held modifiers into a HotKeySpec and stores it. Clear buttons reset one row, Escape cancels
''' capture, and OK keeps the dialog open while any two non-empty hotkeys match. Hotkey properties
''' change as soon as keys are captured, whereas the two Boolean properties are copied from the
''' checkboxes only when OK succeeds.
''' </summary>
Friend NotInheritable Class SettingsForm

    ''' <summary>
    ''' Names the hotkey row waiting for a key; None means no row is armed and OnFormKeyDown ignores
    ''' key presses.
    ''' </summary>
    Private Enum CaptureTarget
        None
        Pause
        Shift
        Ctrl
        TogglePin
        ToggleAutoUnpin
        ClearAll
    End Enum

    ''' <summary>
    ''' Shared capture state: set by BeginCapture, reset to None by ClearOne, Escape or a finished
    ''' capture, and read by HighlightCaptureTarget to pick the highlighted box.
    ''' </summary>
    Private captureMode As CaptureTarget = CaptureTarget.None

    ''' <summary>
    ''' Written from the checkboxes only in OnOk, so after Cancel these still hold the constructor
    ''' values.
    ''' </summary>
    Friend Property PinEnabled As Boolean
    Friend Property AutoUnpinPreviousOnRetarget As Boolean

    ''' <summary>
    ''' These six are replaced as soon as a key is captured or a row cleared, before OK or Cancel,
    ''' so a cancelled dialog can still hold edited specs here.
    ''' </summary>
    Friend Property HotkeyPause As HotKeySpec
    Friend Property HotkeyShift As HotKeySpec
    Friend Property HotkeyCtrl As HotKeySpec
    Friend Property HotkeyTogglePinEnabled As HotKeySpec
    Friend Property HotkeyToggleAutoUnpin As HotKeySpec
    Friend Property HotkeyClearAll As HotKeySpec

    ''' <summary>
    ''' The spec arguments are stored unchanged and first shown by RefreshTextBoxes at the end, once
    ''' all six text boxes exist.
    ''' </summary>
    Public Sub New(pinEnabledValue As Boolean, autoUnpin As Boolean, pauseSpec As HotKeySpec, shiftSpec As HotKeySpec, ctrlSpec As HotKeySpec, togglePinSpec As HotKeySpec, toggleAutoUnpinSpec As HotKeySpec, clearAllSpec As HotKeySpec)
        Me.Text = "PauseFocus 設定"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        ' KeyPreview lets the form's KeyDown see keys before the focused text box does, which is
        ' how captured keys reach OnFormKeyDown.
        Me.KeyPreview = True
        Me.Width = 640
        Me.Height = 420

        Me.PinEnabled = pinEnabledValue
        Me.AutoUnpinPreviousOnRetarget = autoUnpin
        Me.HotkeyPause = pauseSpec
        Me.HotkeyShift = shiftSpec
        Me.HotkeyCtrl = ctrlSpec
        Me.HotkeyTogglePinEnabled = togglePinSpec
        Me.HotkeyToggleAutoUnpin = toggleAutoUnpinSpec
        Me.HotkeyClearAll = clearAllSpec

        Dim lblGuide As New Label()
        lblGuide.AutoSize = False
        lblGuide.Left = 12
        lblGuide.Top = 10
        lblGuide.Width = Me.ClientSize.Width - 24
        lblGuide.Height = 32
        lblGuide.Text = "枠をクリックしてからキーを押してください。"
        Me.Controls.Add(lblGuide)

        ' Rows sit 40 pixels apart from y = 52; labels are nudged 6 pixels down and clear buttons
        ' 1 pixel up to line up with the text boxes.
        Dim labelLeft As Integer = 12
        Dim labelWidth As Integer = 240
        Dim textLeft As Integer = 260
        Dim textWidth As Integer = 240
        Dim clearBtnLeft As Integer = 510
        Dim clearBtnWidth As Integer = 90
        Dim rowStartTop As Integer = 52
        Dim spacing As Integer = 40

        Dim lblPause As New Label() With {.Left = labelLeft, .Top = rowStartTop + 6, .Width = labelWidth, .Text = "ホットキー1（呼び出し/登録）"}
        Dim lblShift As New Label() With {.Left = labelLeft, .Top = rowStartTop + spacing + 6, .Width = labelWidth, .Text = "ホットキー2（登録更新）"}
        Dim lblCtrl As New Label() With {.Left = labelLeft, .Top = rowStartTop + spacing * 2 + 6, .Width = labelWidth, .Text = "ホットキー3（最前面解除）"}
        Dim lblTogglePin As New Label() With {.Left = labelLeft, .Top = rowStartTop + spacing * 3 + 6, .Width = labelWidth, .Text = "ホットキー4（常に最前面 ON/OFF）"}
        Dim lblToggleAutoUnpin As New Label() With {.Left = labelLeft, .Top = rowStartTop + spacing * 4 + 6, .Width = labelWidth, .Text = "ホットキー5（自動解除 ON/OFF）"}
        ' Sixth row label top: 52 + 40 * 5 + 6 = 258.
        Dim lblClearAll As New Label() With {.Left = labelLeft, .Top = rowStartTop + spacing * 5 + 6, .Width = labelWidth, .Text = "ホットキー6（全登録解除）"}
        Me.Controls.Add(lblPause)
        Me.Controls.Add(lblShift)
        Me.Controls.Add(lblCtrl)
        Me.Controls.Add(lblTogglePin)
        Me.Controls.Add(lblToggleAutoUnpin)
        Me.Controls.Add(lblClearAll)

        ' Read-only so typing never edits the text; each box only shows ToDisplayString output.
        tbPause = New TextBox() With {.Left = textLeft, .Top = rowStartTop, .Width = textWidth, .ReadOnly = True}
        tbShift = New TextBox() With {.Left = textLeft, .Top = rowStartTop + spacing, .Width = textWidth, .ReadOnly = True}
        tbCtrl = New TextBox() With {.Left = textLeft, .Top = rowStartTop + spacing * 2, .Width = textWidth, .ReadOnly = True}
        tbTogglePin = New TextBox() With {.Left = textLeft, .Top = rowStartTop + spacing * 3, .Width = textWidth, .ReadOnly = True}
        tbToggleAutoUnpin = New TextBox() With {.Left = textLeft, .Top = rowStartTop + spacing * 4, .Width = textWidth, .ReadOnly = True}
        tbClearAll = New TextBox() With {.Left = textLeft, .Top = rowStartTop + spacing * 5, .Width = textWidth, .ReadOnly = True}

        ' MouseDown arms capture as soon as a box is pressed; pressing another box just moves
        ' capture to that row.
        AddHandler tbPause.MouseDown, Sub(s, a) BeginCapture(CaptureTarget.Pause)
        AddHandler tbShift.MouseDown, Sub(s, a) BeginCapture(CaptureTarget.Shift)
        AddHandler tbCtrl.MouseDown, Sub(s, a) BeginCapture(CaptureTarget.Ctrl)
        AddHandler tbTogglePin.MouseDown, Sub(s, a) BeginCapture(CaptureTarget.TogglePin)
        AddHandler tbToggleAutoUnpin.MouseDown, Sub(s, a) BeginCapture(CaptureTarget.ToggleAutoUnpin)
        AddHandler tbClearAll.MouseDown, Sub(s, a) BeginCapture(CaptureTarget.ClearAll)

        Me.Controls.Add(tbPause)
        Me.Controls.Add(tbShift)
        Me.Controls.Add(tbCtrl)
        Me.Controls.Add(tbTogglePin)
        Me.Controls.Add(tbToggleAutoUnpin)
        Me.Controls.Add(tbClearAll)

        btnClearPause = New Button() With {.Left = clearBtnLeft, .Top = rowStartTop - 1, .Width = clearBtnWidth, .Text = "クリア"}
        btnClearShift = New Button() With {.Left = clearBtnLeft, .Top = rowStartTop + spacing - 1, .Width = clearBtnWidth, .Text = "クリア"}
        btnClearCtrl = New Button() With {.Left = clearBtnLeft, .Top = rowStartTop + spacing * 2 - 1, .Width = clearBtnWidth, .Text = "クリア"}
        btnClearTogglePin = New Button() With {.Left = clearBtnLeft, .Top = rowStartTop + spacing * 3 - 1, .Width = clearBtnWidth, .Text = "クリア"}
        btnClearToggleAutoUnpin = New Button() With {.Left = clearBtnLeft, .Top = rowStartTop + spacing * 4 - 1, .Width = clearBtnWidth, .Text = "クリア"}
        btnClearClearAll = New Button() With {.Left = clearBtnLeft, .Top = rowStartTop + spacing * 5 - 1, .Width = clearBtnWidth, .Text = "クリア"}

        AddHandler btnClearPause.Click, Sub(s, a) ClearOne(CaptureTarget.Pause)
        AddHandler btnClearShift.Click, Sub(s, a) ClearOne(CaptureTarget.Shift)
        AddHandler btnClearCtrl.Click, Sub(s, a) ClearOne(CaptureTarget.Ctrl)
        AddHandler btnClearTogglePin.Click, Sub(s, a) ClearOne(CaptureTarget.TogglePin)
        AddHandler btnClearToggleAutoUnpin.Click, Sub(s, a) ClearOne(CaptureTarget.ToggleAutoUnpin)
        AddHandler btnClearClearAll.Click, Sub(s, a) ClearOne(CaptureTarget.ClearAll)

        Me.Controls.Add(btnClearPause)
        Me.Controls.Add(btnClearShift)
        Me.Controls.Add(btnClearCtrl)
        Me.Controls.Add(btnClearTogglePin)
        Me.Controls.Add(btnClearToggleAutoUnpin)
        Me.Controls.Add(btnClearClearAll)

        ' Options start below the sixth row: 52 + 40 * 6 + 6 = 298.
        Dim optionsTop As Integer = rowStartTop + spacing * 6 + 6
        cbPinEnabled = New CheckBox() With {.Left = labelLeft, .Top = optionsTop, .Width = Me.ClientSize.Width - 24, .Text = "常に最前面(ピン) を有効にする", .Checked = pinEnabledValue}
        Me.Controls.Add(cbPinEnabled)
        ' Initialised from the property set above, which holds the autoUnpin argument.
        cbAutoUnpin = New CheckBox() With {.Left = labelLeft, .Top = optionsTop + 26, .Width = Me.ClientSize.Width - 24, .Text = "再設定時に前の最前面設定を自動解除する", .Checked = Me.AutoUnpinPreviousOnRetarget}
        Me.Controls.Add(cbAutoUnpin)

        AddHandler cbPinEnabled.CheckedChanged, AddressOf OnPinEnabledChanged
        ' Called once here so the auto-unpin box matches the pin box before any CheckedChanged
        ' event fires.
        ApplyOptionEnableState()

        ' Positions come from the client area, which already reflects the Width and Height set at
        ' the top.
        btnOk = New Button() With {.Left = Me.ClientSize.Width - 200, .Top = Me.ClientSize.Height - 44, .Width = 90, .Text = "OK"}
        btnCancel = New Button() With {.Left = Me.ClientSize.Width - 104, .Top = Me.ClientSize.Height - 44, .Width = 90, .Text = "キャンセル"}
        AddHandler btnOk.Click, AddressOf OnOk
        AddHandler btnCancel.Click, Sub(s, a) Me.DialogResult = DialogResult.Cancel
        Me.Controls.Add(btnOk)
        Me.Controls.Add(btnCancel)

        ' Has to follow creation of all six text boxes, since it writes to each of them.
        RefreshTextBoxes()

        AddHandler Me.KeyDown, AddressOf OnFormKeyDown
    End Sub

    ''' <summary>
    ''' The owner is the hidden form far off screen. Windows keeps a CenterParent dialog inside the
    ''' owner's screen; Mono does not, so the same limit is applied here once the dialog shows.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Dim wa As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' Clamps each axis into the primary working area. Example: area 0–1920 wide, dialog 640
        ' wide, Left 5000 gives Min(5000, 1280) = 1280; Left -3000 gives Max(0, -3000) = 0.
        Me.Location = New Point(Math.Max(wa.Left, Math.Min(Me.Left, wa.Right - Me.Width)), Math.Max(wa.Top, Math.Min(Me.Top, wa.Bottom - Me.Height)))
    End Sub

    Private Sub OnPinEnabledChanged(sender As Object, e As EventArgs)
        ApplyOptionEnableState()
    End Sub

    ''' <summary>
    ''' The auto-unpin box is usable only while the pin box is checked; disabling it keeps its
    ''' Checked value, which OnOk still copies.
    ''' </summary>
    Private Sub ApplyOptionEnableState()
        cbAutoUnpin.Enabled = cbPinEnabled.Checked
    End Sub

    Private Sub BeginCapture(target As CaptureTarget)
        captureMode = target
        HighlightCaptureTarget()
    End Sub

    ''' <summary>
    ''' Resets all six boxes first, so at most one is highlighted, and none when captureMode is
    ''' None.
    ''' </summary>
    Private Sub HighlightCaptureTarget()
        tbPause.BackColor = SystemColors.Window
        tbShift.BackColor = SystemColors.Window
        tbCtrl.BackColor = SystemColors.Window
        tbTogglePin.BackColor = SystemColors.Window
        tbToggleAutoUnpin.BackColor = SystemColors.Window
        tbClearAll.BackColor = SystemColors.Window
        Select Case captureMode
            Case CaptureTarget.Pause
                tbPause.BackColor = Color.LemonChiffon
            Case CaptureTarget.Shift
                tbShift.BackColor = Color.LemonChiffon
            Case CaptureTarget.Ctrl
                tbCtrl.BackColor = Color.LemonChiffon
            Case CaptureTarget.TogglePin
                tbTogglePin.BackColor = Color.LemonChiffon
            Case CaptureTarget.ToggleAutoUnpin
                tbToggleAutoUnpin.BackColor = Color.LemonChiffon
            Case CaptureTarget.ClearAll
                tbClearAll.BackColor = Color.LemonChiffon
        End Select
    End Sub

    ''' <summary>
    ''' Writes a (0, 0) spec into the chosen slot and also ends any pending capture, even one armed
    ''' on a different row.
    ''' </summary>
    Private Sub ClearOne(target As CaptureTarget)
        Select Case target
            Case CaptureTarget.Pause
                HotkeyPause = New HotKeySpec(0, 0)
            Case CaptureTarget.Shift
                HotkeyShift = New HotKeySpec(0, 0)
            Case CaptureTarget.Ctrl
                HotkeyCtrl = New HotKeySpec(0, 0)
            Case CaptureTarget.TogglePin
                HotkeyTogglePinEnabled = New HotKeySpec(0, 0)
            Case CaptureTarget.ToggleAutoUnpin
                HotkeyToggleAutoUnpin = New HotKeySpec(0, 0)
            Case CaptureTarget.ClearAll
                HotkeyClearAll = New HotKeySpec(0, 0)
        End Select
        captureMode = CaptureTarget.None
        HighlightCaptureTarget()
        RefreshTextBoxes()
    End Sub

    Private Sub RefreshTextBoxes()
        tbPause.Text = HotkeyPause.ToDisplayString()
        tbShift.Text = HotkeyShift.ToDisplayString()
        tbCtrl.Text = HotkeyCtrl.ToDisplayString()
        tbTogglePin.Text = HotkeyTogglePinEnabled.ToDisplayString()
        tbToggleAutoUnpin.Text = HotkeyToggleAutoUnpin.ToDisplayString()
        tbClearAll.Text = HotkeyClearAll.ToDisplayString()
    End Sub

    ''' <summary>
    ''' Runs for every key pressed in the dialog because of KeyPreview, but acts only while a row is
    ''' armed.
    ''' </summary>
    Private Sub OnFormKeyDown(sender As Object, e As KeyEventArgs)
        If captureMode = CaptureTarget.None Then
            Return
        End If

        ' Escape ends capture without touching the stored spec, so Escape itself can never be
        ' captured.
        If e.KeyCode = Keys.Escape Then
            captureMode = CaptureTarget.None
            HighlightCaptureTarget()
            e.SuppressKeyPress = True
            Return
        End If

        ' A lone modifier press is swallowed and capture stays armed, so holding Ctrl, then Shift,
        ' then pressing P records one combination rather than Ctrl alone.
        Select Case e.KeyCode
            Case Keys.ControlKey, Keys.ShiftKey, Keys.Menu, Keys.LWin, Keys.RWin
                e.SuppressKeyPress = True
                Return
        End Select

        ' Bits are 1 = Alt, 2 = Ctrl, 4 = Shift, the same values as the Win32 MOD_ALT, MOD_CONTROL
        ' and MOD_SHIFT flags; Windows-key state is not recorded. Ctrl+Shift+P gives 2 Or 4 = 6.
        Dim modifiersValue As Integer = 0
        If e.Control Then modifiersValue = modifiersValue Or 2
        If e.Shift Then modifiersValue = modifiersValue Or 4
        If e.Alt Then modifiersValue = modifiersValue Or 1

        ' KeyCode holds the key without modifier bits, so Ctrl+Shift+P yields vk = 80 and the spec
        ' (6, 80).
        Dim vk As Integer = CInt(e.KeyCode)
        Dim spec As New HotKeySpec(modifiersValue, vk)

        Select Case captureMode
            Case CaptureTarget.Pause
                HotkeyPause = spec
            Case CaptureTarget.Shift
                HotkeyShift = spec
            Case CaptureTarget.Ctrl
                HotkeyCtrl = spec
            Case CaptureTarget.TogglePin
                HotkeyTogglePinEnabled = spec
            Case CaptureTarget.ToggleAutoUnpin
                HotkeyToggleAutoUnpin = spec
            Case CaptureTarget.ClearAll
                HotkeyClearAll = spec
        End Select

        ' Capture is one-shot: the row is disarmed and the boxes redrawn, and SuppressKeyPress
        ' keeps the key from also reaching the focused control.
        captureMode = CaptureTarget.None
        HighlightCaptureTarget()
        RefreshTextBoxes()
        e.SuppressKeyPress = True
    End Sub

    Private Sub OnOk(sender As Object, e As EventArgs)
        ' Returning without setting DialogResult keeps the modal dialog open so the conflicting
        ' hotkey can be changed.
        If HasDuplicateHotkeys() Then
            MessageBox.Show("同じホットキーが複数に設定されています。別々にしてください。", "PauseFocus", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Me.PinEnabled = cbPinEnabled.Checked
        Me.AutoUnpinPreviousOnRetarget = cbAutoUnpin.Checked

        ' Setting DialogResult on a modal form closes it and makes ShowDialog return OK.
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Compares every pair of the six specs by Modifiers and VirtualKey. Example: Pause and
    ''' ClearAll both (6, 80) are found at i = 0, j = 5 and return True.
    ''' </summary>
    Private Function HasDuplicateHotkeys() As Boolean
        Dim specs() As HotKeySpec = {HotkeyPause, HotkeyShift, HotkeyCtrl, HotkeyTogglePinEnabled, HotkeyToggleAutoUnpin, HotkeyClearAll}
        For i As Integer = 0 To specs.Length - 1
            ' Entries reporting IsEmpty are skipped on both sides of the comparison, so any number
            ' of them may coexist without being flagged.
            If specs(i).IsEmpty Then Continue For
            For j As Integer = i + 1 To specs.Length - 1
                If specs(j).IsEmpty Then Continue For
                If specs(i).Modifiers = specs(j).Modifiers AndAlso specs(i).VirtualKey = specs(j).VirtualKey Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function
End Class
