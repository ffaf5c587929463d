Imports System.Diagnostics
Imports System.IO

''' <summary>
''' settings.txt as TrayAppContext reads and writes it, and the settings dialog.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub SettingsFileFollowsItsRulesAndTheMenuListsTheHotkeys()
        RunApp(Sub(app)
                   OpenMenu(app)
                   ' The menu's hotkey line shows only the Pause and Ctrl hotkeys; 3,80 reads as
                   ' Ctrl+Alt+P, since 3 is Alt (1) plus Ctrl (2) and 80 is P.
                   Assert.Equal("ホットキー: 登録 Pause / 解除 Ctrl+Alt+P", Field(Of ToolStripMenuItem)(app, "miHotkeyInfo").Text)

                   ' The auto-unpin menu item flips the option and saves.
                   MenuItem(app, "再設定時に前の最前面設定を自動解除: ON").PerformClick()
                   ' Saving rewrites the whole file in a fixed order, drops the comment line, and
                   ' keeps only recognised values: NotifyMode=loud becomes auto, the empty Shift
                   ' becomes 0,0, the bad Pause falls back to 0,19, the spaced Ctrl line is read
                   ' as 3,80, and PinEnabled ends as 1.
                   Assert.Equal({"PinEnabled=1", "AutoUnpinPreviousOnRetarget=0", "NotifyMode=auto",
                                 "HotkeyPause=0,19", "HotkeyShift=0,0", "HotkeyCtrl=3,80",
                                 "HotkeyTogglePinEnabled=0,0", "HotkeyToggleAutoUnpin=0,0", "HotkeyClearAll=0,0"},
                                File.ReadAllLines(SettingsFile()))
               End Sub, "# hand-edited", "PinEnabled=0", "HotkeyShift=", "NotifyMode=loud", " HotkeyCtrl = 3,80", "HotkeyPause=x,1", "PinEnabled=yes")
    End Sub

    <Fact>
    Public Sub DialogCapturesKeysWithModifiersEscapeCancelsAndClearEmpties()
        RunUi(Sub()
                  Dim pause As New HotKeySpec(0, Keys.Pause)
                  Using dlg As New SettingsForm(True, True, pause, New HotKeySpec(4, Keys.Pause), New HotKeySpec(2, Keys.Pause), Nothing, Nothing, Nothing)
                      dlg.Show()
                      Pump()
                      FocusOn(dlg)

                      ' With no hotkey box selected, a key press is not captured, so the
                      ' toggle-pin hotkey stays unassigned.
                      Press("p")
                      Assert.Equal(0, dlg.HotkeyTogglePinEnabled.VirtualKey)

                      ClickOn(Field(Of TextBox)(dlg, "tbTogglePin"))
                      ' The captured modifiers are Ctrl (2) plus Alt (1), which gives 3, and P is
                      ' virtual key 80.
                      Press("ctrl+alt+p")
                      Assert.Equal(3, dlg.HotkeyTogglePinEnabled.Modifiers)
                      Assert.Equal(80, dlg.HotkeyTogglePinEnabled.VirtualKey)
                      Assert.Equal("Ctrl+Alt+P", Field(Of TextBox)(dlg, "tbTogglePin").Text)

                      ClickOn(Field(Of TextBox)(dlg, "tbPause"))
                      ' Escape ends the capture without a key, so the F8 pressed after it is not
                      ' taken and Pause is kept.
                      Press("Escape")
                      Press("F8")
                      Assert.Equal(pause, dlg.HotkeyPause)

                      ' The clear button empties the Shift hotkey, and its box then shows the
                      ' empty text.
                      ClickOn(Field(Of Button)(dlg, "btnClearShift"))
                      Assert.True(dlg.HotkeyShift.IsEmpty)
                      Assert.Equal("(なし)", Field(Of TextBox)(dlg, "tbShift").Text)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub DialogRefusesDuplicatesAndWritesOptionsOnlyOnOk()
        RunUi(Sub()
                  Using dlg As New SettingsForm(True, True, New HotKeySpec(0, Keys.Pause), New HotKeySpec(4, Keys.Pause), New HotKeySpec(2, Keys.Pause), Nothing, Nothing, Nothing)
                      dlg.Show()
                      Pump()
                      FocusOn(dlg)
                      ' Unchecking the pin option disables the auto-unpin check box.
                      ClickOn(Field(Of CheckBox)(dlg, "cbPinEnabled"))
                      Assert.False(Field(Of CheckBox)(dlg, "cbAutoUnpin").Enabled)
                      ClickOn(Field(Of TextBox)(dlg, "tbShift"))
                      ' Shift now holds Pause, the same key as the Pause hotkey, so OK is refused
                      ' with a message box and the dialog stays open.
                      Press("Pause")

                      Dim helper As Process = AnswerBox("PauseFocus")
                      ClickOn(Field(Of Button)(dlg, "btnOk"))
                      Assert.True(Answered(helper))
                      Assert.True(dlg.Visible)
                      ' Options are written only when OK succeeds, so after the refused OK
                      ' PinEnabled still reads True.
                      Assert.True(dlg.PinEnabled)

                      FocusOn(dlg)
                      ClickOn(Field(Of TextBox)(dlg, "tbShift"))
                      ' Shift+F8 matches no other hotkey, so OK closes the dialog with
                      ' DialogResult.OK and the unchecked pin option is now written.
                      Press("shift+F8")
                      ClickOn(Field(Of Button)(dlg, "btnOk"))
                      Assert.Equal(DialogResult.OK, dlg.DialogResult)
                      Assert.False(dlg.PinEnabled)
                  End Using
              End Sub)
    End Sub
End Class
