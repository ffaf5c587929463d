Imports System.Diagnostics
Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' The tray's menu and clicks, through TrayAppContext as the program builds them.
''' </summary>
Public Class TrayMenuTests

    ''' <summary>
    ''' It must be called before the call that shows the dialog modally: the dialog's own loop runs
    ''' the timer, taking one step per 300 ms tick, and the last step clicks the button that closes
    ''' the dialog.
    ''' </summary>
    Private Shared Sub EditHotkey(box As String, keys As String, button As String, Optional beforeButton As Action = Nothing)
        WhenShown("PauseFocus 設定",
                  Sub(dlg) Xdo("windowfocus " & dlg.Handle.ToInt64()),
                  Sub(dlg) ClickAt(Field(Of TextBox)(dlg, box)),
                  Sub(dlg) Xdo("key " & keys),
                  Sub(dlg) beforeButton?.Invoke(),
                  Sub(dlg) ClickAt(Field(Of Button)(dlg, button)))
    End Sub

    <Fact>
    Public Sub SettingsFromTheTrayCancelKeepsAllAndOkRegistersSavesAndNotifies()
        RunApp(Sub(app)
                   EditHotkey("tbClearAll", "ctrl+shift+c", "btnCancel")
                   ' A left click on the tray icon opens the settings dialog; after Cancel the
                   ' file still holds only its one original line.
                   TrayEvent(app, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                   Assert.Equal({"NotifyMode=popup"}, File.ReadAllLines(SettingsFile()))

                   EditHotkey("tbClearAll", "ctrl+shift+c", "btnOk")
                   ' This time the dialog opens from the menu item, and OK saves Ctrl+Shift+C as
                   ' 6,67 and shows the update popup.
                   MenuItem(app, "設定...").PerformClick()
                   Assert.Equal("6,67", SavedValue("HotkeyClearAll"))
                   Assert.Contains("設定を更新しました。", Popup(app))

                   Dim a As IntPtr = ShowWindow("Editor A", 0)
                   FocusOn("Editor A")
                   Press("Pause")
                   ' The new Clear All hotkey is registered once OK returns, so it unpins the
                   ' window that Pause pinned.
                   Press("ctrl+shift+c")
                   Assert.False(NativeMethods.IsTopMostWindow(a))
               End Sub, "NotifyMode=popup")
    End Sub

    <Fact>
    Public Sub SettingsOkWithAHotkeyHeldElsewhereRollsBack()
        RunApp(Sub(app)
                   ' Another program takes Ctrl+Shift+C while the dialog is open.
                   Dim other As New HotkeyWindow()
                   Dim ignore As String = ""
                   Try
                       EditHotkey("tbShift", "ctrl+shift+c", "btnOk",
                                  Sub() other.RegisterAll(New HotKeySpec(6, Keys.C), Nothing, Nothing, Nothing, Nothing, Nothing, ignore))
                       ' The helper has to be started before the dialog opens, because the message
                       ' box's own loop holds this thread until the helper answers it.
                       Dim helper As Process = AnswerBox("PauseFocus")
                       MenuItem(app, "設定...").PerformClick()
                       Assert.True(Answered(helper))
                       ' After the failure nothing is saved: the file keeps only its single
                       ' original line.
                       Assert.Equal({"NotifyMode=off"}, File.ReadAllLines(SettingsFile()))

                       ' The old Shift+Pause is registered again.
                       ShowWindow("Editor A", 0)
                       FocusOn("Editor A")
                       ' The earlier Shift+Pause works again after the rollback, so pressing it
                       ' retargets to Editor A.
                       Press("shift+Pause")
                       Assert.Equal("Editor A", TargetTitle(app))
                   Finally
                       other.UnregisterAll()
                   End Try
               End Sub, "NotifyMode=off")
    End Sub

    <Fact>
    Public Sub MenuListsBringOneForwardAndUnpinOne()
        RunApp(Sub(app)
                   Dim a As IntPtr = ShowWindow("Editor A", 0)
                   Dim b As IntPtr = ShowWindow("Browser B", 300)
                   FocusOn("Editor A")
                   Press("Pause")
                   FocusOn("Browser B")
                   ' Auto-unpin is off, so A and B both stay pinned and both appear in the two
                   ' lists below.
                   Press("shift+Pause")

                   OpenMenu(app)
                   Dim forward As ToolStripMenuItem = MenuItem(app, "ウィンドウ呼び出し（個別選択）")
                   ' In this case the target B is listed first with its marker, then A; each entry
                   ' ends with the window handle in hex.
                   Assert.Equal({"Browser B（登録中） [0x" & b.ToString("X") & "]", "Editor A [0x" & a.ToString("X") & "]"},
                                forward.DropDownItems.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
                   ' The second entry is A, so clicking it brings A forward and shows the popup
                   ' that names it.
                   forward.DropDownItems(1).PerformClick()
                   Pump()
                   Assert.Equal(a, NativeMethods.GetForegroundWindow())
                   Assert.Contains("前面化しました: Editor A", Popup(app))

                   OpenMenu(app)
                   Dim unpin As ToolStripMenuItem = MenuItem(app, "最前面解除（個別選択）")
                   ' Unpinning A from the list leaves B pinned, since only the chosen window is
                   ' changed.
                   unpin.DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Text.StartsWith("Editor A ")).PerformClick()
                   Assert.False(NativeMethods.IsTopMostWindow(a))
                   Assert.True(NativeMethods.IsTopMostWindow(b))
                   Assert.Contains("最前面を解除しました: Editor A", Popup(app))
               End Sub, "NotifyMode=popup", "AutoUnpinPreviousOnRetarget=0")
    End Sub

    <Fact>
    Public Sub NotifyModeIsSavedOffSilencesAndDoubleClickNamesTheTarget()
        RunApp(Sub(app)
                   ' Choosing off saves NotifyMode=off, so the Pause that follows sets the target
                   ' without showing a popup.
                   MenuItem(app, "OFF（通知しない）").PerformClick()
                   Assert.Equal("off", SavedValue("NotifyMode"))
                   ShowWindow("Editor A", 0)
                   FocusOn("Editor A")
                   Press("Pause")
                   Assert.Equal("Editor A", TargetTitle(app))
                   Assert.DoesNotContain("登録しました", Popup(app))

                   MenuItem(app, "ポップアップ").PerformClick()
                   Assert.Equal("popup", SavedValue("NotifyMode"))
                   ' After popup mode is chosen again, a double click on the tray icon shows a
                   ' popup with the current target's title.
                   TrayEvent(app, "OnDoubleClick", EventArgs.Empty)
                   Assert.Contains("Editor A", Popup(app))
               End Sub)
    End Sub

    <Fact>
    Public Sub StartupMenuWritesAndRemovesTheRunValue()
        RunApp(Sub(app)
                   OpenMenu(app)
                   ' Registering for startup writes Application.ExecutablePath under the value
                   ' PauseFocus in the current user's Run key.
                   MenuItem(app, "スタートアップに登録する").PerformClick()
                   Using run As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
                       Assert.Equal(Application.ExecutablePath, run.GetValue("PauseFocus"))
                   End Using
                   MenuItem(app, "スタートアップから解除する").PerformClick()
                   Assert.False(StartupRunRegistry.IsRegistered())
                   ' After the value is removed, the menu item's text goes back to the register
                   ' wording.
                   Assert.Equal("スタートアップに登録する", Field(Of ToolStripMenuItem)(app, "miStartup").Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub RunValueQuotesAPathWithASpaceOnceAndRefusesABlankOne()
        RunUi(Sub()
                  Dim err As String = ""
                  ' A path that contains a space is stored inside one pair of quotes.
                  Assert.True(StartupRunRegistry.Register("/opt/Pause Focus/PauseFocus.exe", "", err))
                  Using run As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
                      Assert.Equal("""/opt/Pause Focus/PauseFocus.exe""", run.GetValue("PauseFocus"))
                      ' A path that is already quoted is not quoted again, and the arguments are
                      ' appended after one space.
                      Assert.True(StartupRunRegistry.Register("""/opt/Pause Focus/PauseFocus.exe""", "--tray", err))
                      Assert.Equal("""/opt/Pause Focus/PauseFocus.exe"" --tray", run.GetValue("PauseFocus"))
                  End Using
                  Assert.True(StartupRunRegistry.IsRegistered())

                  ' A blank path is refused, and err then holds the empty-path message.
                  Assert.False(StartupRunRegistry.Register(" ", "", err))
                  Assert.Equal("exePath が空です。", err)

                  Assert.True(StartupRunRegistry.Unregister(err))
                  Assert.False(StartupRunRegistry.IsRegistered())
                  ' Unregistering when no value is present still returns True.
                  Assert.True(StartupRunRegistry.Unregister(err))
              End Sub)
    End Sub

    <Fact>
    Public Sub ExitUnpinsEverythingAndFreesTheHotkeys()
        RunUi(Sub()
                  Dim app As New TrayAppContext()
                  Dim a As IntPtr = ShowWindow("Editor A", 0)
                  FocusOn("Editor A")
                  Press("Pause")
                  Assert.True(NativeMethods.IsTopMostWindow(a))

                  ' Exit unpins the target and hides the tray icon; the program's hotkeys are
                  ' freed too, which the following RegisterAll proves.
                  ExitApp(app)
                  Assert.False(NativeMethods.IsTopMostWindow(a))
                  Assert.False(Field(Of NotifyIcon)(app, "notify").Visible)
                  Dim other As New HotkeyWindow()
                  Dim err As String = ""
                  ' The program no longer holds Pause (0,19), so another window can now register
                  ' it.
                  Assert.True(other.RegisterAll(New HotKeySpec(0, Keys.Pause), Nothing, Nothing, Nothing, Nothing, Nothing, err))
                  other.UnregisterAll()
              End Sub)
    End Sub
End Class
