' Runs a tray-only Windows Forms application in which global hotkeys register the foreground
' window as a target, make it always-on-top, switch focus back and forth between it and the
' previously active window, and remove topmost state from windows. The constructor loads key=value
' settings from a text file under local application data, builds the tray icon and its context
' menu, and registers the hotkeys through HotkeyWindow, whose HotkeyPressed event drives
' OnHotkeyPressed. All actions share targetHwnd, toggleBackHwnd and the pinnedWindows set. After
' each change they refresh the tray tooltip and menu text and report through NotifyUser, which
' chooses a balloon, a popup or silence from the notify mode. Settings changes are saved right
' away, and ExitApp undoes every pin and hotkey registration before ending the message loop.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Serves as the application context, so the run loop lasts as long as this object does; the tray
''' icon is the only visible surface, and closing the hidden MainForm or calling Application.Exit
''' ends the program.
''' </summary>
Friend NotInheritable Class TrayAppContext
    Inherits ApplicationContext

    ''' <summary>
    ''' Full path of settings.txt, fixed at construction; SaveSettingsSafe rewrites this file after
    ''' every settings change.
    ''' </summary>
    Private ReadOnly settingsPath As String
    ''' <summary>
    ''' In-memory settings that menu clicks, hotkeys and the settings dialog change in place before
    ''' calling SaveSettingsSafe, so the file follows them except when a write fails.
    ''' </summary>
    Private settings As AppSettings

    ''' <summary>
    ''' Tray icon whose Text is the tooltip kept current by UpdateTrayText; it also shows balloons
    ''' when the notify mode resolves to balloon.
    ''' </summary>
    Private ReadOnly notify As NotifyIcon
    Private ReadOnly menu As ContextMenuStrip

    Private ReadOnly miSettings As ToolStripMenuItem
    Private ReadOnly miPinEnabled As ToolStripMenuItem
    Private ReadOnly miAutoUnpin As ToolStripMenuItem

    Private ReadOnly miClear As ToolStripMenuItem
    Private ReadOnly miUnpinSelect As ToolStripMenuItem
    Private ReadOnly miActivateSelect As ToolStripMenuItem


    Private ReadOnly miStartup As ToolStripMenuItem
    ''' <summary>
    ''' Last failure text from CreateStartupRunSafe or RemoveStartupRunSafe; each attempt resets it,
    ''' and ToggleStartup appends it to the warning.
    ''' </summary>
    Private startupLastError As String = ""
    Private ReadOnly miNotifyMenu As ToolStripMenuItem
    Private ReadOnly miNotifyAuto As ToolStripMenuItem
    Private ReadOnly miNotifyBalloon As ToolStripMenuItem
    Private ReadOnly miNotifyPopup As ToolStripMenuItem
    Private ReadOnly miNotifyOff As ToolStripMenuItem

    ''' <summary>
    ''' Disabled menu line that lists the assigned hotkeys; UpdateHotkeyInfoText hides it when no
    ''' hotkey is assigned.
    ''' </summary>
    Private ReadOnly miHotkeyInfo As ToolStripMenuItem

    Private ReadOnly appIcon As Icon
    ''' <summary>
    ''' Invisible form set as the context's MainForm; it also owns the settings dialog.
    ''' </summary>
    Private ReadOnly hiddenMain As Form
    ''' <summary>
    ''' Receives global hotkey presses; its Handle is excluded wherever a foreground window is
    ''' recorded as target or return window.
    ''' </summary>
    Private ReadOnly hotkeyWin As HotkeyWindow

    ' 登録対象
    Private targetHwnd As IntPtr = IntPtr.Zero
    ' 登録時点のウィンドウタイトル（表示用）
    Private targetTitle As String = ""
    ' 一時的にフォーカスを前面に移す仕組み: 直前の前景を記録しておき、解除でその直前の前景を前面に戻す。
    Private toggleBackHwnd As IntPtr = IntPtr.Zero

    ' 最前面設定したウィンドウ一覧（複数）
    Private ReadOnly pinnedWindows As New HashSet(Of IntPtr)

    ''' <summary>
    ''' Notification popup currently on screen, if any; ShowPopup closes it before showing the next,
    ''' so at most one is visible.
    ''' </summary>
    Private popup As AutoClosePopup = Nothing
    ''' <summary>
    ''' Order matters here: settings are loaded before any menu text is built, because
    ''' UpdateHotkeyInfoText and ApplyMenuStateFromSettings read them, and each menu item field is
    ''' assigned before the first call that writes to it.
    ''' </summary>
    Public Sub New()
        settingsPath = GetSettingsPath()
        settings = LoadSettingsSafe(settingsPath)
        appIcon = LoadAppIconSafe()

        hiddenMain = New HiddenMainForm()
        ' Tying the context to hiddenMain keeps the message loop alive with no visible window; a
        ' failure from Show is ignored, and SetVisibleCore keeps the form hidden either way.
        MainForm = hiddenMain
        Try
            hiddenMain.Show()
        Catch
        End Try

        menu = New ContextMenuStrip()


        ' Fixed heading; miHotkeyInfo below it holds the actual key list and has to exist before
        ' UpdateHotkeyInfoText runs.
        Dim miHotkeyGuide As New ToolStripMenuItem("ホットキーで操作できます（設定で変更可）") With {.Enabled = False}
        miHotkeyInfo = New ToolStripMenuItem With {.Enabled = False}
        UpdateHotkeyInfoText()

        miSettings = New ToolStripMenuItem("設定...")
        AddHandler miSettings.Click, Sub()
                                         OpenSettings()
                                     End Sub

        ' Text is left empty here; UpdateTrayText fills it in together with the assigned clear-all
        ' hotkey.
        miClear = New ToolStripMenuItem
        AddHandler miClear.Click, Sub()
                                      ClearAllPinnedAndTarget()
                                  End Sub

        ' Their submenus are rebuilt from live window handles each time the tray menu opens.
        miUnpinSelect = New ToolStripMenuItem("最前面解除（個別選択）")
        miActivateSelect = New ToolStripMenuItem("ウィンドウ呼び出し（個別選択）")

        ' CheckOnClick stays off on these toggle items, so a click changes nothing by itself; the
        ' action runs first, and then the text (and, for startup, the check mark) is rebuilt from
        ' the resulting state.
        miStartup = New ToolStripMenuItem
        miStartup.CheckOnClick = False
        AddHandler miStartup.Click, Sub()
                                     ToggleStartup()
                                 End Sub

        miPinEnabled = New ToolStripMenuItem
        miPinEnabled.CheckOnClick = False
        AddHandler miPinEnabled.Click, Sub()
                                           TogglePinEnabled()
                                       End Sub

        miAutoUnpin = New ToolStripMenuItem
        miAutoUnpin.CheckOnClick = False
        AddHandler miAutoUnpin.Click, Sub()
                                          ToggleAutoUnpin()
                                      End Sub

        ' 通知方法（親メニュー）
        miNotifyMenu = New ToolStripMenuItem("通知方法")

        ' Each mode item passes one of the four mode strings to SetNotifyMode;
        ' ApplyMenuStateFromSettings then checks exactly one of the four items.
        miNotifyAuto = New ToolStripMenuItem("自動")
        AddHandler miNotifyAuto.Click, Sub()
                                           SetNotifyMode("auto")
                                       End Sub

        miNotifyBalloon = New ToolStripMenuItem("バルーン（通知）")
        AddHandler miNotifyBalloon.Click, Sub()
                                              SetNotifyMode("balloon")
                                          End Sub

        miNotifyPopup = New ToolStripMenuItem("ポップアップ")
        AddHandler miNotifyPopup.Click, Sub()
                                            SetNotifyMode("popup")
                                        End Sub

        miNotifyOff = New ToolStripMenuItem("OFF（通知しない）")
        AddHandler miNotifyOff.Click, Sub()
                                          SetNotifyMode("off")
                                      End Sub

        ' 親に子を追加
        miNotifyMenu.DropDownItems.Add(miNotifyAuto)
        miNotifyMenu.DropDownItems.Add(miNotifyBalloon)
        miNotifyMenu.DropDownItems.Add(miNotifyPopup)
        miNotifyMenu.DropDownItems.Add(New ToolStripSeparator())
        miNotifyMenu.DropDownItems.Add(miNotifyOff)


        Dim miExit As New ToolStripMenuItem("終了")
        AddHandler miExit.Click, Sub()
                                     ExitApp()
                                 End Sub

        menu.Items.Add(miHotkeyGuide)
        menu.Items.Add(miHotkeyInfo)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(miSettings)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(miClear)
        menu.Items.Add(miUnpinSelect)
        menu.Items.Add(miActivateSelect)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(miStartup)
        menu.Items.Add(miPinEnabled)
        menu.Items.Add(miAutoUnpin)
        menu.Items.Add(miNotifyMenu)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(miExit)

        ' Refreshes the submenus, startup state and texts each time the menu opens, so the lists
        ' match windows that opened or closed since the last refresh.
        AddHandler menu.Opening, AddressOf OnMenuOpening

        ' UpdateTrayText replaces this initial tooltip at the end of the constructor.
        notify = New NotifyIcon With {
            .Icon = appIcon,
            .Visible = True,
            .Text = "PauseFocus"
        }
        notify.ContextMenuStrip = menu
        ' A left click opens the settings dialog; a double-click reports the current target title,
        ' or "(なし)" when no live target is registered.
        AddHandler notify.MouseClick, AddressOf OnNotifyMouseClick
        AddHandler notify.DoubleClick, Sub()
                                           NotifyUser(1200, "PauseFocus", GetTargetDisplayText(), ToolTipIcon.Info)
                                       End Sub

        hotkeyWin = New HotkeyWindow()
        AddHandler hotkeyWin.HotkeyPressed, AddressOf OnHotkeyPressed

        ' A failed registration at startup only produces a warning; the application keeps running,
        ' and the hotkeys can be reassigned from the settings dialog.
        Dim hkErr As String = ""
        If Not ApplyHotkeysSafe(hkErr) Then
            NotifyUser(2500, "PauseFocus", "ホットキー登録に失敗。競合してるかも。 " & hkErr, ToolTipIcon.Warning)
        End If

        ' Final sync of menu texts, check marks and tooltip with the loaded settings and the empty
        ' target state.
        ApplyMenuStateFromSettings()
        UpdateTrayText()
    End Sub

    ''' <summary>
    ''' Returns the hotkey's display string after a tab character for appending to a menu label, or
    ''' an empty string when the hotkey is unassigned, so the label then ends at its ON/OFF state.
    ''' </summary>
    Private Function HotkeySuffix(spec As HotKeySpec) As String
        If spec.IsEmpty Then Return ""
        Return vbTab & spec.ToDisplayString()
    End Function

    ' 任意のホットキーが1つでも設定されているか
    Private Function HasAnyHotkey() As Boolean
        If Not settings.HotkeyPause.IsEmpty Then Return True
        If Not settings.HotkeyShift.IsEmpty Then Return True
        If Not settings.HotkeyCtrl.IsEmpty Then Return True
        If Not settings.HotkeyTogglePinEnabled.IsEmpty Then Return True
        If Not settings.HotkeyToggleAutoUnpin.IsEmpty Then Return True
        If Not settings.HotkeyClearAll.IsEmpty Then Return True
        Return False
    End Function

    ' メニューの「ホットキーで操作できます…」で表示する一覧を更新
    Private Sub UpdateHotkeyInfoText()
        ' Only assigned hotkeys contribute a part; with just the pause and clear-all keys set, for
        ' example, the text becomes "ホットキー: 登録 X / 全解除 Y", where X and Y are their display
        ' strings.
        Dim parts As New List(Of String)

        If Not settings.HotkeyPause.IsEmpty Then parts.Add("登録 " & settings.HotkeyPause.ToDisplayString())
        If Not settings.HotkeyShift.IsEmpty Then parts.Add("更新 " & settings.HotkeyShift.ToDisplayString())
        If Not settings.HotkeyCtrl.IsEmpty Then parts.Add("解除 " & settings.HotkeyCtrl.ToDisplayString())

        If Not settings.HotkeyTogglePinEnabled.IsEmpty Then parts.Add("PIN切替 " & settings.HotkeyTogglePinEnabled.ToDisplayString())
        If Not settings.HotkeyToggleAutoUnpin.IsEmpty Then parts.Add("自動解除切替 " & settings.HotkeyToggleAutoUnpin.ToDisplayString())
        If Not settings.HotkeyClearAll.IsEmpty Then parts.Add("全解除 " & settings.HotkeyClearAll.ToDisplayString())

        ' When no hotkey is assigned, the item is hidden rather than shown empty.
        If parts.Count = 0 Then
            miHotkeyInfo.Visible = False
            miHotkeyInfo.Text = ""
        Else
            miHotkeyInfo.Visible = True
            miHotkeyInfo.Text = "ホットキー: " & String.Join(" / ", parts)
        End If
    End Sub

    ''' <summary>
    ''' Only the left button opens settings; the right button is handled by the ContextMenuStrip
    ''' attached to the icon.
    ''' </summary>
    Private Sub OnNotifyMouseClick(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            OpenSettings()
        End If
    End Sub

    ''' <summary>
    ''' Runs the modal settings dialog and applies its result as one unit: the current pin flags and
    ''' all six hotkeys are captured first, and if the new hotkeys cannot be registered, every value
    ''' is restored, the old hotkeys are registered again and nothing is saved.
    ''' </summary>
    Private Sub OpenSettings()
        ' While the dialog is open, the tray stays clickable. Another click brings that dialog
        ' forward: a second one would save its stale values over what the first one saved.
        Dim openDialog As SettingsForm = Application.OpenForms.OfType(Of SettingsForm)().FirstOrDefault()
        If openDialog IsNot Nothing Then
            openDialog.Activate()
            Return
        End If

        ' 簡易チェックのため保存後に巻き戻す。
        Dim prevPinEnabled As Boolean = settings.PinEnabled
        Dim prevAutoUnpin As Boolean = settings.AutoUnpinPreviousOnRetarget

        ' 例外的にここはUI表示のため、復元用に現在のホットキーをバックアップ
        Dim prevHotkeyPause As HotKeySpec = settings.HotkeyPause
        Dim prevHotkeyShift As HotKeySpec = settings.HotkeyShift
        Dim prevHotkeyCtrl As HotKeySpec = settings.HotkeyCtrl
        Dim prevHotkeyTogglePin As HotKeySpec = settings.HotkeyTogglePinEnabled
        Dim prevHotkeyToggleAuto As HotKeySpec = settings.HotkeyToggleAutoUnpin
        Dim prevHotkeyClearAll As HotKeySpec = settings.HotkeyClearAll

        ' The dialog receives the current values and is owned by hiddenMain; Cancel or closing the
        ' dialog returns early with settings untouched.
        Using dlg As New SettingsForm(settings.PinEnabled, settings.AutoUnpinPreviousOnRetarget, settings.HotkeyPause, settings.HotkeyShift, settings.HotkeyCtrl, settings.HotkeyTogglePinEnabled, settings.HotkeyToggleAutoUnpin, settings.HotkeyClearAll)
            If dlg.ShowDialog(hiddenMain) <> DialogResult.OK Then Return

            ' Dialog values are written into settings before registration is tried, because
            ' ApplyHotkeysSafe reads the hotkeys from settings.
            settings.PinEnabled = dlg.PinEnabled
            settings.AutoUnpinPreviousOnRetarget = dlg.AutoUnpinPreviousOnRetarget

            settings.HotkeyPause = dlg.HotkeyPause
            settings.HotkeyShift = dlg.HotkeyShift
            settings.HotkeyCtrl = dlg.HotkeyCtrl
            settings.HotkeyTogglePinEnabled = dlg.HotkeyTogglePinEnabled
            settings.HotkeyToggleAutoUnpin = dlg.HotkeyToggleAutoUnpin
            settings.HotkeyClearAll = dlg.HotkeyClearAll

            ' 通知方法
            ' notifyMode は設定を開いても変えられないので変更なし。

            Dim hkErr As String = ""
            ' On failure, the rollback has to come before the second ApplyHotkeysSafe call so that
            ' the old key set is what gets registered again; that call's own error is ignored, and
            ' the early return skips the pin changes and the save.
            If Not ApplyHotkeysSafe(hkErr) Then
                settings.PinEnabled = prevPinEnabled
                settings.AutoUnpinPreviousOnRetarget = prevAutoUnpin

                settings.HotkeyPause = prevHotkeyPause
                settings.HotkeyShift = prevHotkeyShift
                settings.HotkeyCtrl = prevHotkeyCtrl
                settings.HotkeyTogglePinEnabled = prevHotkeyTogglePin
                settings.HotkeyToggleAutoUnpin = prevHotkeyToggleAuto
                settings.HotkeyClearAll = prevHotkeyClearAll

                Dim ignore As String = ""
                ApplyHotkeysSafe(ignore)

                MessageBox.Show(
                    "ホットキー登録に失敗しました。" & Environment.NewLine & hkErr,
                    "PauseFocus",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning
                )
                Return
            End If

            ' Pin state changes only when the flag actually changed: turning it off unpins every
            ' window this class pinned, and turning it on pins only the current target if that
            ' window still exists.
            If prevPinEnabled <> settings.PinEnabled Then
                If Not settings.PinEnabled Then
                    RestoreAllPinnedWindows()
                ElseIf targetHwnd <> IntPtr.Zero AndAlso NativeMethods.IsWindow(targetHwnd) Then
                    PinOneSafe(targetHwnd)
                End If
            End If

            ' Saving comes only after registration succeeded; the failure path above returns
            ' before reaching this point.
            SaveSettingsSafe()
            ApplyMenuStateFromSettings()
            UpdateTrayText()
            NotifyUser(1200, "PauseFocus", "設定を更新しました。", ToolTipIcon.Info)
        End Using
    End Sub

    ' ホットキーを登録。失敗したらエラー文字列を返す。
    Private Function ApplyHotkeysSafe(ByRef errorText As String) As Boolean
        ' Clears every earlier registration first so the six current specs replace the old set;
        ' RegisterAll reports its own failure through errorText, and an exception becomes
        ' "TypeName: message".
        errorText = ""
        Try
            hotkeyWin.UnregisterAll()
            Return hotkeyWin.RegisterAll(settings.HotkeyPause, settings.HotkeyShift, settings.HotkeyCtrl, settings.HotkeyTogglePinEnabled, settings.HotkeyToggleAutoUnpin, settings.HotkeyClearAll, errorText)
        Catch ex As Exception
            errorText = ex.GetType().Name & ": " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the icon embedded in the running executable and falls back to the stock application
    ''' icon when extraction throws or returns nothing.
    ''' </summary>
    Private Shared Function LoadAppIconSafe() As Icon
        Try
            ' 実行されるアイコンを取得する
            Dim ic As Icon = Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            If ic IsNot Nothing Then Return ic
        Catch
        End Try
        Return SystemIcons.Application
    End Function


    Private Sub OnMenuOpening(sender As Object, e As CancelEventArgs)
        RebuildUnpinSelectMenu()
        RebuildActivateSelectMenu()
        UpdateStartupMenuItem()
        ApplyMenuStateFromSettings()
        UpdateTrayText()
    End Sub

    ''' <summary>
    ''' Lists every live pinned window, labeled with its title and handle and sorted by label
    ''' ignoring case; closed windows are dropped first and checked again in the loop, so they never
    ''' appear.
    ''' </summary>
    Private Sub RebuildUnpinSelectMenu()
        CleanupPinnedWindows()

        miUnpinSelect.DropDownItems.Clear()

        Dim entries As New List(Of KeyValuePair(Of String, IntPtr))

        For Each h As IntPtr In pinnedWindows
            If NativeMethods.IsWindow(h) Then
                Dim title As String = NativeMethods.GetWindowTitle(h)
                If String.IsNullOrWhiteSpace(title) Then title = "(タイトルなし)"

                Dim text As String = BuildPinnedMenuText(title, h, (h = targetHwnd))
                entries.Add(New KeyValuePair(Of String, IntPtr)(text, h))
            End If
        Next

        entries.Sort(
            Function(a, b) String.Compare(a.Key, b.Key, StringComparison.OrdinalIgnoreCase)
        )

        ' With nothing pinned, the submenu shows a disabled placeholder and the parent item is
        ' disabled, so the submenu cannot be opened.
        If entries.Count = 0 Then
            Dim none As New ToolStripMenuItem("(なし)") With {.Enabled = False}
            miUnpinSelect.DropDownItems.Add(none)
            miUnpinSelect.Enabled = False
            Return
        End If

        For Each kv In entries
            ' hWnd is declared inside the loop, so each click handler captures its own handle
            ' rather than the last one listed.
            Dim hWnd As IntPtr = kv.Value

            Dim mi As New ToolStripMenuItem(kv.Key)
            ' The handle is removed from the set even if UnpinOneSafe skipped it because the
            ' window closed in the meantime; the title is read afterwards and falls back to the
            ' placeholder when the window is gone.
            AddHandler mi.Click, Sub()
                                     UnpinOneSafe(hWnd)
                                     pinnedWindows.Remove(hWnd)
                                     CleanupPinnedWindows()
                                     UpdateTrayText()
                                     Dim title As String = NativeMethods.GetWindowTitle(hWnd)
                                     If String.IsNullOrWhiteSpace(title) Then title = "(タイトルなし)"
                                     NotifyUser(1000, "PauseFocus", "最前面を解除しました: " & title, ToolTipIcon.Info)
                                 End Sub
            miUnpinSelect.DropDownItems.Add(mi)
        Next

        miUnpinSelect.Enabled = True
    End Sub

    ''' <summary>
    ''' Adds the target first even when it is not pinned (for example with pinning off), then every
    ''' other live pinned window; the target is skipped in the pinned loop so it appears once, and
    ''' sorting then orders all entries by label.
    ''' </summary>
    Private Sub RebuildActivateSelectMenu()
        CleanupPinnedWindows()

        miActivateSelect.DropDownItems.Clear()

        Dim entries As New List(Of KeyValuePair(Of String, IntPtr))

        If targetHwnd <> IntPtr.Zero AndAlso NativeMethods.IsWindow(targetHwnd) Then
            ' The title stored at registration is preferred over the live title, which may have
            ' changed since then.
            Dim t = targetTitle
            If String.IsNullOrWhiteSpace(t) Then t = NativeMethods.GetWindowTitle(targetHwnd)
            If String.IsNullOrWhiteSpace(t) Then t = "(タイトルなし)"
            Dim txt = BuildPinnedMenuText(t, targetHwnd, True)
            entries.Add(New KeyValuePair(Of String, IntPtr)(txt, targetHwnd))
        End If

        ' ピン済みも列挙
        For Each h In pinnedWindows
            If h = IntPtr.Zero OrElse h = targetHwnd Then Continue For
            If NativeMethods.IsWindow(h) Then
                Dim title As String = NativeMethods.GetWindowTitle(h)
                If String.IsNullOrWhiteSpace(title) Then title = "(タイトルなし)"

                Dim text As String = BuildPinnedMenuText(title, h, False)
                entries.Add(New KeyValuePair(Of String, IntPtr)(text, h))
            End If
        Next

        entries.Sort(
                Function(a, b) String.Compare(a.Key, b.Key, StringComparison.OrdinalIgnoreCase)
            )

        If entries.Count = 0 Then
            Dim none As New ToolStripMenuItem("(なし)") With {.Enabled = False}
            miActivateSelect.DropDownItems.Add(none)
            miActivateSelect.Enabled = False
            Return
        End If

        For Each kv In entries
            Dim hWnd As IntPtr = kv.Value

            Dim mi As New ToolStripMenuItem(kv.Key)
            AddHandler mi.Click, Sub()
                                     ActivateOneFromMenu(hWnd)
                                 End Sub
            miActivateSelect.DropDownItems.Add(mi)
        Next

        miActivateSelect.Enabled = True
    End Sub

    ''' <summary>
    ''' Restores a minimized window before raising it, then reports whether it could take the
    ''' foreground; zero or closed handles return silently.
    ''' </summary>
    Private Sub ActivateOneFromMenu(hWnd As IntPtr)
        If hWnd = IntPtr.Zero Then Return
        If Not NativeMethods.IsWindow(hWnd) Then Return

        If NativeMethods.IsIconic(hWnd) Then
            NativeMethods.ShowWindow(hWnd, NativeMethods.SW_RESTORE)
        End If

        NativeMethods.BringWindowToTop(hWnd)
        Dim ok As Boolean = NativeMethods.ForceForegroundWindow(hWnd)

        Dim title As String = NativeMethods.GetWindowTitle(hWnd)
        If String.IsNullOrWhiteSpace(title) Then title = "(タイトルなし)"

        If ok Then
            NotifyUser(1000, "PauseFocus", "前面化しました: " & title, ToolTipIcon.Info)
        Else
            NotifyUser(1500, "PauseFocus", "前面化できませんでした: " & title, ToolTipIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Same steps as ActivateOneFromMenu without a notification; HandlePause uses the result to
    ''' warn when switching back fails.
    ''' </summary>
    Private Function ActivateAnyWindow(hWnd As IntPtr) As Boolean
        If hWnd = IntPtr.Zero Then Return False
        If Not NativeMethods.IsWindow(hWnd) Then Return False

        If NativeMethods.IsIconic(hWnd) Then
            NativeMethods.ShowWindow(hWnd, NativeMethods.SW_RESTORE)
        End If

        NativeMethods.BringWindowToTop(hWnd)
        Return NativeMethods.ForceForegroundWindow(hWnd)
    End Function

    ''' <summary>
    ''' Example: title "  Editor " for handle 1A2B as the target gives "Editor（登録中） [0x1A2B]"; the
    ''' hex handle keeps windows with equal titles apart, and the result is cut to 90 characters.
    ''' </summary>
    Private Function BuildPinnedMenuText(title As String, hWnd As IntPtr, isTarget As Boolean) As String
        Dim t As String = If(title, "")
        t = t.Trim()
        If t = "" Then t = "(タイトルなし)"

        Dim hex As String = "0x" & hWnd.ToInt64().ToString("X")
        Dim suffix As String = ""
        If isTarget Then
            suffix = "（登録中）"
        End If

        Dim s As String = t & suffix & " [" & hex & "]"
        Return TruncateMenuText(s, 90)
    End Function

    ''' <summary>
    ''' Cuts to maxLen characters including the ellipsis: a 100-character label with maxLen 90
    ''' becomes its first 89 characters plus "…". Math.Max keeps the Substring length valid when
    ''' maxLen is 0.
    ''' </summary>
    Private Function TruncateMenuText(s As String, maxLen As Integer) As String
        If s Is Nothing Then Return ""
        If s.Length <= maxLen Then Return s
        Return s.Substring(0, Math.Max(0, maxLen - 1)) & "…"
    End Function


    ''' <summary>
    ''' Registration state is read from StartupRunRegistry on every call instead of being cached.
    ''' </summary>
    Private Function IsStartupRegistered() As Boolean
        Return StartupRunRegistry.IsRegistered()
    End Function


    ''' <summary>
    ''' The text offers the opposite action: when registered it shows the "remove" wording with a
    ''' check mark, and when not registered it shows the "register" wording.
    ''' </summary>
    Private Sub UpdateStartupMenuItem()
        Dim registered As Boolean = IsStartupRegistered()
        miStartup.Text = "スタートアップ" & If(registered, "から解除する", "に登録する")
        miStartup.Checked = registered
    End Sub

    ''' <summary>
    ''' Chooses the action from the current registration, reports the outcome with startupLastError
    ''' appended on failure, then reads the state again for the menu.
    ''' </summary>
    Private Sub ToggleStartup()
        If IsStartupRegistered() Then
            If RemoveStartupRunSafe() Then
                NotifyUser(1200, "PauseFocus", "スタートアップから解除しました。", ToolTipIcon.Info)
            Else
                Dim msg As String = "スタートアップ解除に失敗しました。"
                If Not String.IsNullOrWhiteSpace(startupLastError) Then
                    msg &= " (" & startupLastError & ")"
                End If
                NotifyUser(2500, "PauseFocus", msg, ToolTipIcon.Warning)
            End If
        Else
            If CreateStartupRunSafe() Then
                NotifyUser(1200, "PauseFocus", "スタートアップに登録しました。", ToolTipIcon.Info)
            Else
                Dim msg As String = "スタートアップ登録に失敗しました。"
                If Not String.IsNullOrWhiteSpace(startupLastError) Then
                    msg &= " (" & startupLastError & ")"
                End If
                NotifyUser(2500, "PauseFocus", msg, ToolTipIcon.Warning)
            End If
        End If

        UpdateStartupMenuItem()
    End Sub

    ''' <summary>
    ''' Registers the executable path with an empty second argument; a failure message from Register
    ''' or an exception is stored in startupLastError, and False is returned.
    ''' </summary>
    Private Function CreateStartupRunSafe() As Boolean
        startupLastError = ""
        Try
            Dim err As String = ""
            Dim ok As Boolean = StartupRunRegistry.Register(Application.ExecutablePath, "", err)
            If Not ok AndAlso Not String.IsNullOrWhiteSpace(err) Then
                startupLastError = err
            End If
            Return ok
        Catch ex As Exception
            startupLastError = ex.GetType().Name & ": " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of CreateStartupRunSafe for removal, reporting errors through startupLastError
    ''' in the same way.
    ''' </summary>
    Private Function RemoveStartupRunSafe() As Boolean
        startupLastError = ""
        Try
            Dim err As String = ""
            Dim ok As Boolean = StartupRunRegistry.Unregister(err)
            If Not ok AndAlso Not String.IsNullOrWhiteSpace(err) Then
                startupLastError = err
            End If
            Return ok
        Catch ex As Exception
            startupLastError = ex.GetType().Name & ": " & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Maps each hotkey kind to its action; any kind not listed here is ignored.
    ''' </summary>
    Private Sub OnHotkeyPressed(sender As Object, e As HotkeyEventArgs)
        Select Case e.Kind
            Case HotkeyKind.Pause
                HandlePause()
            Case HotkeyKind.ShiftPause
                SetTargetFromForeground()
            Case HotkeyKind.CtrlPause
                UnpinForegroundTopMost()

            Case HotkeyKind.TogglePinEnabled
                TogglePinEnabled()
            Case HotkeyKind.ToggleAutoUnpin
                ToggleAutoUnpin()
            Case HotkeyKind.ClearAll
                ClearAllPinnedAndTarget()
        End Select
    End Sub

    ''' <summary>
    ''' Toggles focus between the target and the window that was active before it. With no live
    ''' target, it registers the foreground window instead. With the target in front, it activates
    ''' toggleBackHwnd. Otherwise, it records the current foreground window as toggleBackHwnd and
    ''' activates the target.
    ''' </summary>
    Private Sub HandlePause()
        If targetHwnd = IntPtr.Zero OrElse Not NativeMethods.IsWindow(targetHwnd) Then
            toggleBackHwnd = IntPtr.Zero
            SetTargetFromForeground()
            Return
        End If

        Dim fg As IntPtr = NativeMethods.GetForegroundWindow()

        ' Example: with A in front and target T, the first press stores A and raises T; the second
        ' press, with T in front, raises A again; a third press raises T once more.
        If fg = targetHwnd Then
            ' 一時的に前面化（フォーカス）を解除して元へ戻す
            ' 直前の前景ウィンドウを前面へ戻す

            If toggleBackHwnd <> IntPtr.Zero AndAlso toggleBackHwnd <> hotkeyWin.Handle AndAlso toggleBackHwnd <> targetHwnd AndAlso NativeMethods.IsWindow(toggleBackHwnd) Then
                ' Reached only when the saved window still exists and is neither the hotkey window
                ' nor the target; if no window qualifies, the press does nothing.
                If Not ActivateAnyWindow(toggleBackHwnd) Then
                    NotifyUser(1500, "PauseFocus", "前のウィンドウへ戻れませんでした（閉じた/権限/UAC/フルスクリーン等）。", ToolTipIcon.Warning)
                End If
            End If
        Else
            ' 対象以外の前面を戻り先として記憶する
            If fg <> IntPtr.Zero AndAlso fg <> hotkeyWin.Handle AndAlso fg <> targetHwnd Then
                ' A zero handle, the hotkey window or the target in front leaves the earlier
                ' return window in place.
                toggleBackHwnd = fg
            End If

            ' 対象を前面化
            If Not ActivateTargetWindow() Then
                NotifyUser(1500, "PauseFocus", "対象を前面化できませんでした（閉じた/権限/UAC/フルスクリーン等）。", ToolTipIcon.Warning)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Makes the foreground window the target, records its title at that moment and forgets the
    ''' return window; a zero handle or the hotkey window is ignored.
    ''' </summary>
    Private Sub SetTargetFromForeground()
        Dim fg As IntPtr = NativeMethods.GetForegroundWindow()
        If fg = IntPtr.Zero OrElse fg = hotkeyWin.Handle Then Return

        Dim prev As IntPtr = targetHwnd
        targetHwnd = fg
        targetTitle = NativeMethods.GetWindowTitle(fg)
        toggleBackHwnd = IntPtr.Zero

        If settings.PinEnabled Then
            ' With pinning and auto-unpin both on, the previous target loses its topmost state;
            ' with auto-unpin off, it stays pinned and remains in pinnedWindows, so several
            ' windows can be pinned at once. The prev <> targetHwnd check keeps re-registering the
            ' same window from unpinning it.
            If settings.AutoUnpinPreviousOnRetarget AndAlso prev <> IntPtr.Zero AndAlso prev <> targetHwnd Then
                UnpinOneSafe(prev)
                pinnedWindows.Remove(prev)
            End If

            PinOneSafe(targetHwnd)
        End If

        ' Cleanup drops closed handles before the tooltip counts them.
        CleanupPinnedWindows()
        UpdateTrayText()

        Dim t As String = If(String.IsNullOrWhiteSpace(targetTitle), "(タイトルなし)", targetTitle)
        Dim pin As String = If(settings.PinEnabled, "ピンON", "ピンOFF")
        Dim autoUn As String = If(settings.AutoUnpinPreviousOnRetarget, "自動解除ON", "自動解除OFF")
        NotifyUser(1200, "PauseFocus", "登録しました: " & t & "（" & pin & " / " & autoUn & "）", ToolTipIcon.Info)
    End Sub

    ''' <summary>
    ''' Removes topmost state from the foreground window if it is topmost for any reason or is in
    ''' pinnedWindows, so it also works on windows this class never pinned; otherwise it does
    ''' nothing.
    ''' </summary>
    Private Sub UnpinForegroundTopMost()
        CleanupPinnedWindows()

        Dim fg As IntPtr = NativeMethods.GetForegroundWindow()
        If fg = IntPtr.Zero OrElse fg = hotkeyWin.Handle OrElse Not NativeMethods.IsWindow(fg) Then Return

        If NativeMethods.IsTopMostWindow(fg) OrElse pinnedWindows.Contains(fg) Then
            UnpinOneSafe(fg)
            pinnedWindows.Remove(fg)
            CleanupPinnedWindows()
            UpdateTrayText()
            Dim t As String = NativeMethods.GetWindowTitle(fg)
            If String.IsNullOrWhiteSpace(t) Then t = "(タイトルなし)"
            NotifyUser(1000, "PauseFocus", "最前面を解除しました: " & t, ToolTipIcon.Info)
        End If
    End Sub

    ''' <summary>
    ''' Returns False when there is no target; if the target window has closed, it is cleared (which
    ''' produces a notification) and False is returned.
    ''' </summary>
    Private Function ActivateTargetWindow() As Boolean
        If targetHwnd = IntPtr.Zero Then Return False

        If Not NativeMethods.IsWindow(targetHwnd) Then
            ClearTarget()
            Return False
        End If

        If NativeMethods.IsIconic(targetHwnd) Then
            NativeMethods.ShowWindow(targetHwnd, NativeMethods.SW_RESTORE)
        End If

        ' With pinning on, the target is pinned again, which also puts it back into pinnedWindows
        ' if it had been unpinned; with pinning off, it is only raised to the top of the normal
        ' z-order.
        If settings.PinEnabled Then
            PinOneSafe(targetHwnd)
        Else
            NativeMethods.SetWindowPos(targetHwnd, NativeMethods.HWND_TOP, 0, 0, 0, 0, NativeMethods.SWP_NOMOVE Or NativeMethods.SWP_NOSIZE Or NativeMethods.SWP_SHOWWINDOW)
        End If

        NativeMethods.BringWindowToTop(targetHwnd)

        Return NativeMethods.ForceForegroundWindow(targetHwnd)
    End Function

    ''' <summary>
    ''' Unpins every pinned window and forgets both the target and the return window, whereas
    ''' ClearTarget unpins only the target.
    ''' </summary>
    Private Sub ClearAllPinnedAndTarget()
        RestoreAllPinnedWindows()

        targetHwnd = IntPtr.Zero
        targetTitle = ""
        toggleBackHwnd = IntPtr.Zero

        CleanupPinnedWindows()
        UpdateTrayText()
        NotifyUser(1000, "PauseFocus", "登録解除しました（最前面を全解除）", ToolTipIcon.Info)
    End Sub

    Private Sub ClearTarget()
        ' The display text is captured before the fields are cleared, because afterwards
        ' GetTargetDisplayText would return "(なし)".
        Dim keep As String = GetTargetDisplayText()

        If targetHwnd <> IntPtr.Zero AndAlso NativeMethods.IsWindow(targetHwnd) Then
            UnpinOneSafe(targetHwnd)
            pinnedWindows.Remove(targetHwnd)
        End If

        targetHwnd = IntPtr.Zero
        targetTitle = ""
        toggleBackHwnd = IntPtr.Zero

        CleanupPinnedWindows()
        UpdateTrayText()
        NotifyUser(1000, "PauseFocus", "登録解除しました: " & keep, ToolTipIcon.Info)
    End Sub

    ''' <summary>
    ''' Turning pinning off unpins every window in pinnedWindows, not just the target; turning it on
    ''' pins only the current target, so earlier targets stay unpinned.
    ''' </summary>
    Private Sub TogglePinEnabled()
        settings.PinEnabled = Not settings.PinEnabled

        If Not settings.PinEnabled Then
            RestoreAllPinnedWindows()
        ElseIf targetHwnd <> IntPtr.Zero AndAlso NativeMethods.IsWindow(targetHwnd) Then
            PinOneSafe(targetHwnd)
        End If

        SaveSettingsSafe()
        ApplyMenuStateFromSettings()
        UpdateTrayText()

        Dim t As String = If(settings.PinEnabled, "ON", "OFF")
        NotifyUser(1000, "PauseFocus", "常に最前面(ピン) を " & t & " にしました。", ToolTipIcon.Info)
    End Sub

    ''' <summary>
    ''' Only the flag changes; nothing is unpinned now, and the new value affects the next
    ''' SetTargetFromForeground.
    ''' </summary>
    Private Sub ToggleAutoUnpin()
        settings.AutoUnpinPreviousOnRetarget = Not settings.AutoUnpinPreviousOnRetarget
        SaveSettingsSafe()
        ApplyMenuStateFromSettings()
        UpdateTrayText()

        Dim t As String = If(settings.AutoUnpinPreviousOnRetarget, "ON", "OFF")
        NotifyUser(1000, "PauseFocus", "再設定時の前ピン自動解除 を " & t & " にしました。", ToolTipIcon.Info)
    End Sub

    ' 通知方法の即時切り替え
    Private Sub SetNotifyMode(mode As String)
        ' Null, blank or unknown mode strings become "auto"; for example, " Popup " normalizes to
        ' "popup".
        If mode Is Nothing Then mode = "auto"
        Dim m As String = mode.Trim().ToLowerInvariant()
        If m <> "auto" AndAlso m <> "balloon" AndAlso m <> "popup" AndAlso m <> "off" Then m = "auto"

        settings.NotifyMode = m
        SaveSettingsSafe()
        ApplyMenuStateFromSettings()
        UpdateTrayText()

        Dim label As String = GetNotifyModeLabel(m)
        ' The confirmation goes straight to ShowPopup instead of NotifyUser, so it appears even
        ' when the new mode is "off".
        ShowPopup(1000, "PauseFocus", "通知方法を " & label & " にしました。", ToolTipIcon.Info)
    End Sub

    ''' <summary>
    ''' Maps a mode string to its menu label, treating unknown values as automatic.
    ''' </summary>
    Private Function GetNotifyModeLabel(mode As String) As String
        Dim m As String = If(mode, "").Trim().ToLowerInvariant()
        Select Case m
            Case "auto" : Return "自動"
            Case "balloon" : Return "バルーン"
            Case "popup" : Return "ポップアップ"
            Case "off" : Return "OFF（通知しない）"
            Case Else : Return "自動"
        End Select
    End Function

    ''' <summary>
    ''' Sets HWND_TOPMOST without moving or resizing and records the handle; the HashSet ignores
    ''' duplicates, so pinning twice leaves one entry. Zero or closed handles are skipped.
    ''' </summary>
    Private Sub PinOneSafe(hWnd As IntPtr)
        If hWnd = IntPtr.Zero Then Return
        If Not NativeMethods.IsWindow(hWnd) Then Return

        NativeMethods.SetWindowPos(hWnd, NativeMethods.HWND_TOPMOST, 0, 0, 0, 0,
                                   NativeMethods.SWP_NOMOVE Or NativeMethods.SWP_NOSIZE Or NativeMethods.SWP_SHOWWINDOW)
        pinnedWindows.Add(hWnd)
    End Sub

    ''' <summary>
    ''' Clears topmost state without moving or resizing; it leaves pinnedWindows alone, so callers
    ''' remove the handle themselves.
    ''' </summary>
    Private Sub UnpinOneSafe(hWnd As IntPtr)
        If hWnd = IntPtr.Zero Then Return
        If Not NativeMethods.IsWindow(hWnd) Then Return

        NativeMethods.SetWindowPos(hWnd, NativeMethods.HWND_NOTOPMOST, 0, 0, 0, 0,
                                   NativeMethods.SWP_NOMOVE Or NativeMethods.SWP_NOSIZE Or NativeMethods.SWP_SHOWWINDOW)
    End Sub

    ''' <summary>
    ''' Unpins live windows and empties the set; removal waits for a second loop because removing
    ''' from a HashSet while enumerating it with For Each throws.
    ''' </summary>
    Private Sub RestoreAllPinnedWindows()
        Dim copy As New List(Of IntPtr)
        For Each h As IntPtr In pinnedWindows
            If NativeMethods.IsWindow(h) Then
                UnpinOneSafe(h)
            End If
            copy.Add(h)
        Next
        For Each h As IntPtr In copy
            pinnedWindows.Remove(h)
        Next
    End Sub

    ''' <summary>
    ''' Drops handles whose windows no longer exist, in two passes so the set is not changed during
    ''' enumeration; the counting and menu-listing methods call this first.
    ''' </summary>
    Private Sub CleanupPinnedWindows()
        Dim remove As New List(Of IntPtr)
        For Each h As IntPtr In pinnedWindows
            If Not NativeMethods.IsWindow(h) Then
                remove.Add(h)
            End If
        Next
        For Each h As IntPtr In remove
            pinnedWindows.Remove(h)
        Next
    End Sub

    ''' <summary>
    ''' Unknown notify mode strings check the auto item. The call also refreshes the startup item
    ''' and the hotkey list, so this one method resyncs all menu text that depends on settings.
    ''' </summary>
    Private Sub ApplyMenuStateFromSettings()
        miPinEnabled.Text = "常に最前面: " & If(settings.PinEnabled, "ON", "OFF") & HotkeySuffix(settings.HotkeyTogglePinEnabled)
        miAutoUnpin.Text = "再設定時に前の最前面設定を自動解除: " & If(settings.AutoUnpinPreviousOnRetarget, "ON", "OFF") & HotkeySuffix(settings.HotkeyToggleAutoUnpin)

        Dim m As String = (If(settings.NotifyMode, "auto")).Trim().ToLowerInvariant()
        If m <> "auto" AndAlso m <> "balloon" AndAlso m <> "popup" AndAlso m <> "off" Then
            m = "auto"
        End If
        miNotifyAuto.Checked = (m = "auto")
        miNotifyBalloon.Checked = (m = "balloon")
        miNotifyPopup.Checked = (m = "popup")
        miNotifyOff.Checked = (m = "off")

        UpdateStartupMenuItem()
        UpdateHotkeyInfoText()
    End Sub
    ''' <summary>
    ''' Recomputes the tooltip and the enabled state of the clear and selection items from the
    ''' cleaned pin set and the target; the tooltip joins the target title, both flags and the live
    ''' pin count, then TruncateNotifyText caps it.
    ''' </summary>
    Private Sub UpdateTrayText()
        CleanupPinnedWindows()

        Dim t As String = GetTargetDisplayText()
        Dim pinEnabledText As String = If(settings.PinEnabled, "PIN:ON", "PIN:OFF")
        Dim autoUnpinText As String = If(settings.AutoUnpinPreviousOnRetarget, "AUTO:ON", "AUTO:OFF")
        Dim pinnedCount As Integer = pinnedWindows.Count

        notify.Text = TruncateNotifyText("PauseFocus - " & t & " [" & pinEnabledText & "/" & autoUnpinText & "] ピン数:" & pinnedCount)

        miClear.Text = "登録解除（最前面を全解除）" & HotkeySuffix(settings.HotkeyClearAll)
        ' Clearing stays available while a live target exists even if nothing is pinned; the
        ' activate submenu likewise needs either a pinned window or a live target.
        miClear.Enabled = (pinnedCount > 0) OrElse (targetHwnd <> IntPtr.Zero AndAlso NativeMethods.IsWindow(targetHwnd))

        miUnpinSelect.Enabled = (pinnedCount > 0)

        Dim canActivate As Boolean = (targetHwnd <> IntPtr.Zero AndAlso NativeMethods.IsWindow(targetHwnd))
        miActivateSelect.Enabled = (pinnedCount > 0) OrElse canActivate

        UpdateStartupMenuItem()
    End Sub

    ''' <summary>
    ''' Returns "(なし)" for a missing or closed target; otherwise it uses the stored title, then the
    ''' live title, then "(タイトルなし)".
    ''' </summary>
    Private Function GetTargetDisplayText() As String
        If targetHwnd = IntPtr.Zero OrElse Not NativeMethods.IsWindow(targetHwnd) Then
            Return "(なし)"
        End If

        Dim t As String = targetTitle
        If String.IsNullOrWhiteSpace(t) Then
            t = NativeMethods.GetWindowTitle(targetHwnd)
        End If
        If String.IsNullOrWhiteSpace(t) Then
            t = "(タイトルなし)"
        End If
        Return t
    End Function

    ''' <summary>
    ''' Caps the tooltip at 60 characters: a 75-character string becomes its first 59 characters
    ''' plus "…".
    ''' </summary>
    Private Function TruncateNotifyText(s As String) As String
        Dim maxLen As Integer = 60
        If s Is Nothing Then Return ""
        If s.Length <= maxLen Then Return s
        Return s.Substring(0, maxLen - 1) & "…"
    End Function

    ''' <summary>
    ''' Resolves the mode on each call, so setting and registry changes apply at once; a balloon
    ''' call that throws falls through to the popup path, and "off" shows nothing.
    ''' </summary>
    Private Sub NotifyUser(ms As Integer, title As String, text As String, icon As ToolTipIcon)
        Dim mode As String = ResolveNotifyMode()

        If mode = "off" Then Return

        If mode = "balloon" Then
            Try
                notify.ShowBalloonTip(ms, title, text, icon)
                Return
            Catch
                ' 失敗したらポップアップに切り替える
            End Try
        End If

        ShowPopup(ms, title, text, icon)
    End Sub

    ''' <summary>
    ''' Null or blank becomes "auto", which picks balloon when toasts appear enabled and popup
    ''' otherwise; any other unrecognized string yields "balloon".
    ''' </summary>
    Private Function ResolveNotifyMode() As String
        Dim m As String = (If(settings.NotifyMode, "auto")).Trim().ToLowerInvariant()
        If m = "" Then m = "auto"

        If m = "off" Then Return "off"
        If m = "auto" Then
            ' トースト通知が有効ならバルーン、無効ならポップアップ
            If IsToastLikelyEnabled() Then Return "balloon"
            Return "popup"
        End If

        ' balloon/popup はそのまま
        If m = "balloon" OrElse m = "popup" Then Return m

        Return "balloon"
    End Function

    ''' <summary>
    ''' Reads ToastEnabled from the current user's PushNotifications key: 0 means disabled, and any
    ''' other number means enabled. A missing key or value, or a read or conversion error, counts as
    ''' enabled.
    ''' </summary>
    Private Function IsToastLikelyEnabled() As Boolean
        Try
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\PushNotifications", False)
                If key IsNot Nothing Then
                    Dim v = key.GetValue("ToastEnabled", Nothing)
                    If v IsNot Nothing Then
                        Return Convert.ToInt32(v) <> 0
                    End If
                End If
            End Using
        Catch
        End Try

        ' 不明時は有効とみなす
        Return True
    End Function

    ''' <summary>
    ''' Replaces any popup still showing with the new one; errors from closing or creating it are
    ''' swallowed, so a notification never interrupts the calling action.
    ''' </summary>
    Private Sub ShowPopup(ms As Integer, title As String, text As String, icon As ToolTipIcon)
        Try
            If popup IsNot Nothing Then
                Try : popup.Close() : Catch : End Try
                popup = Nothing
            End If

            popup = New AutoClosePopup(title, text, ms, icon)
            popup.Show()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Creates the application's folder under local application data if needed and returns the path
    ''' of settings.txt inside it.
    ''' </summary>
    Private Function GetSettingsPath() As String
        Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "PauseFocus")
        If Not Directory.Exists(dir) Then
            Directory.CreateDirectory(dir)
        End If
        Return Path.Combine(dir, "settings.txt")
    End Function

    ''' <summary>
    ''' Parses key=value lines into a fresh AppSettings, starting from its defaults: blank lines and
    ''' lines starting with "#" are skipped, keys are case-insensitive, and unknown keys or
    ''' unparsable values leave the default. A missing file yields pure defaults, and an exception
    ''' partway through keeps whatever was parsed so far.
    ''' </summary>
    Private Function LoadSettingsSafe(path As String) As AppSettings
        Dim s As New AppSettings()
        Try
            If Not File.Exists(path) Then Return s

            Dim lines() As String = File.ReadAllLines(path, Encoding.UTF8)
            For Each line As String In lines
                If line Is Nothing Then Continue For
                Dim t As String = line.Trim()
                If t.Length = 0 Then Continue For
                If t.StartsWith("#") Then Continue For

                ' A split limit of 2 cuts only at the first "=", so "HotkeyPause = 3,65" gives the
                ' key "hotkeypause" and the value "3,65"; a line without "=" is skipped.
                Dim parts() As String = t.Split(New Char() {"="c}, 2)
                If parts Is Nothing OrElse parts.Length <> 2 Then Continue For

                Dim key As String = parts(0).Trim().ToLowerInvariant()
                Dim val As String = parts(1).Trim()

                Select Case key
                    Case "pinenabled"
                        Dim b As Boolean
                        If TryParseBool(val, b) Then s.PinEnabled = b

                    Case "autounpinpreviousonretarget"
                        Dim b As Boolean
                        If TryParseBool(val, b) Then s.AutoUnpinPreviousOnRetarget = b

                    Case "notifymode" ' 通知方法
                        ' Accepts only the four known modes, in any case; any other value keeps
                        ' "auto".
                        If val IsNot Nothing Then
                            Dim m As String = val.Trim().ToLowerInvariant()
                            If m = "auto" OrElse m = "balloon" OrElse m = "popup" OrElse m = "off" Then
                                s.NotifyMode = m
                            End If
                        End If
                    Case "hotkeypause"
                        Dim spec As HotKeySpec
                        If TryParseHotkeySpec(val, spec) Then s.HotkeyPause = spec

                    Case "hotkeyshift"
                        Dim spec As HotKeySpec
                        If TryParseHotkeySpec(val, spec) Then s.HotkeyShift = spec

                    Case "hotkeyctrl"
                        Dim spec As HotKeySpec
                        If TryParseHotkeySpec(val, spec) Then s.HotkeyCtrl = spec

                    Case "hotkeytogglepinenabled"
                        Dim spec As HotKeySpec
                        If TryParseHotkeySpec(val, spec) Then s.HotkeyTogglePinEnabled = spec

                    Case "hotkeytoggleautounpin"
                        Dim spec As HotKeySpec
                        If TryParseHotkeySpec(val, spec) Then s.HotkeyToggleAutoUnpin = spec

                    Case "hotkeyclearall"
                        Dim spec As HotKeySpec
                        If TryParseHotkeySpec(val, spec) Then s.HotkeyClearAll = spec

                End Select
            Next
        Catch
        End Try
        Return s
    End Function
    ''' <summary>
    ''' An empty value succeeds with HotKeySpec(0, 0), the value AppSettings uses for unassigned
    ''' hotkeys, so a blank entry clears that hotkey; null fails. Otherwise the text must be two
    ''' non-negative integers separated by a comma: " 3 , 65 " gives HotKeySpec(3, 65), while "3" or
    ''' "3,x" fail and keep the default.
    ''' </summary>
    Private Function TryParseHotkeySpec(text As String, ByRef spec As HotKeySpec) As Boolean
        spec = New HotKeySpec(0, 0)

        If text Is Nothing Then Return False

        Dim t As String = text.Trim()
        If t.Length = 0 Then Return True

        ' With a limit of 2, "1,2,3" splits into "1" and "2,3", and the second part then fails to
        ' parse.
        Dim parts() As String = t.Split(New Char() {","c}, 2)
        If parts Is Nothing OrElse parts.Length <> 2 Then Return False

        Dim m As Integer = 0
        Dim k As Integer = 0

        If Not Integer.TryParse(parts(0).Trim(), m) Then Return False
        If Not Integer.TryParse(parts(1).Trim(), k) Then Return False
        If m < 0 OrElse k < 0 Then Return False

        spec = New HotKeySpec(m, k)
        Return True
    End Function

    ''' <summary>
    ''' Rewrites the whole file with all nine keys each time, writing booleans as 1/0 and hotkeys as
    ''' "modifiers,key", forms that LoadSettingsSafe and TryParseHotkeySpec read back; an unknown
    ''' notify mode is written as "auto". Write errors are swallowed, and the in-memory settings
    ''' stay in effect.
    ''' </summary>
    Private Sub SaveSettingsSafe()
        Try
            Dim nm As String = (If(settings.NotifyMode, "auto")).Trim().ToLowerInvariant()
            If nm <> "auto" AndAlso nm <> "balloon" AndAlso nm <> "popup" AndAlso nm <> "off" Then
                nm = "auto"
            End If

            Dim sb As New StringBuilder()
            sb.AppendLine("PinEnabled=" & If(settings.PinEnabled, "1", "0"))
            sb.AppendLine("AutoUnpinPreviousOnRetarget=" & If(settings.AutoUnpinPreviousOnRetarget, "1", "0"))
            sb.AppendLine("NotifyMode=" & nm)
            sb.AppendLine("HotkeyPause=" & (settings.HotkeyPause.Modifiers.ToString() & "," & settings.HotkeyPause.VirtualKey.ToString()))
            sb.AppendLine("HotkeyShift=" & (settings.HotkeyShift.Modifiers.ToString() & "," & settings.HotkeyShift.VirtualKey.ToString()))
            sb.AppendLine("HotkeyCtrl=" & (settings.HotkeyCtrl.Modifiers.ToString() & "," & settings.HotkeyCtrl.VirtualKey.ToString()))
            sb.AppendLine("HotkeyTogglePinEnabled=" & (settings.HotkeyTogglePinEnabled.Modifiers.ToString() & "," & settings.HotkeyTogglePinEnabled.VirtualKey.ToString()))
            sb.AppendLine("HotkeyToggleAutoUnpin=" & (settings.HotkeyToggleAutoUnpin.Modifiers.ToString() & "," & settings.HotkeyToggleAutoUnpin.VirtualKey.ToString()))
            sb.AppendLine("HotkeyClearAll=" & (settings.HotkeyClearAll.Modifiers.ToString() & "," & settings.HotkeyClearAll.VirtualKey.ToString()))

            ' UTF-8 without a byte order mark; ReadAllLines with Encoding.UTF8 reads it back
            ' unchanged.
            File.WriteAllText(settingsPath, sb.ToString(), New UTF8Encoding(False))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Accepts 1/true/yes/on and 0/false/no/off in any case and with surrounding spaces; any other
    ''' text goes to Boolean.TryParse, and a False return leaves the caller's setting unchanged.
    ''' </summary>
    Private Function TryParseBool(s As String, ByRef result As Boolean) As Boolean
        If s Is Nothing Then Return False
        Dim t As String = s.Trim().ToLowerInvariant()
        If t = "1" OrElse t = "true" OrElse t = "yes" OrElse t = "on" Then
            result = True
            Return True
        End If
        If t = "0" OrElse t = "false" OrElse t = "no" OrElse t = "off" Then
            result = False
            Return True
        End If
        Return Boolean.TryParse(t, result)
    End Function
    ''' <summary>
    ''' Tears down in order: unpin all windows so none stays topmost after exit, release the
    ''' hotkeys, hide and dispose the tray icon, then dispose the menu, hotkey window, hidden form
    ''' and icon, and finally call Application.Exit. Each step has its own Try, so one failure does
    ''' not skip the rest.
    ''' </summary>
    Private Sub ExitApp()
        Try
            RestoreAllPinnedWindows()
        Catch
        End Try

        Try
            hotkeyWin.UnregisterAll()
        Catch
        End Try

        Try
            notify.Visible = False
            notify.Dispose()
        Catch
        End Try

        Try
            menu.Dispose()
        Catch
        End Try

        Try
            hotkeyWin.Destroy()
        Catch
        End Try

        Try
            If hiddenMain IsNot Nothing Then
                hiddenMain.Close()
                hiddenMain.Dispose()
            End If
        Catch
        End Try

        Try
            If appIcon IsNot Nothing Then
                appIcon.Dispose()
            End If
        Catch
        End Try

        Application.Exit()
    End Sub

    ' 非表示のメインフォーム（アプリ維持用）
    Private NotInheritable Class HiddenMainForm
        Inherits Form

        ''' <summary>
        ''' Sized 1x1 at a far off-screen position, with zero opacity and no taskbar button, so even
        ''' a brief show would not be seen.
        ''' </summary>
        Public Sub New()
            ShowInTaskbar = False
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.Manual
            Location = New Point(-32000, -32000)
            Size = New Size(1, 1)
            Opacity = 0.0
            ' Mono ticks the Windows Forms timers only once the context's MainForm has loaded, and it
            ' loads a form from OnCreateControl. The handle is made first, while the form is hidden,
            ' so it is never shown. Windows raises no Load there for a form never made visible.
            CreateHandle()
            OnCreateControl()
        End Sub

        ''' <summary>
        ''' Every request to show the form is turned into a hide, so Show calls on it never make it
        ''' visible.
        ''' </summary>
        Protected Overrides Sub SetVisibleCore(value As Boolean)
            MyBase.SetVisibleCore(False)
        End Sub
    End Class

    ' フォーカスを奪わないポップアップ
    Private NotInheritable Class AutoClosePopup
        Inherits Form

        ''' <summary>
        ''' A Windows Forms timer, so Tick runs on the UI thread and can close the form directly.
        ''' </summary>
        Private ReadOnly closeTimer As Timer

        ''' <summary>
        ''' Extended window styles added in CreateParams: the window is not activated when shown or
        ''' clicked, and the tool-window style keeps it out of the Alt+Tab list.
        ''' </summary>
        Private Const WS_EX_NOACTIVATE As Integer = &H8000000
        Private Const WS_EX_TOOLWINDOW As Integer = &H80

        ''' <summary>
        ''' Lays out a 380x120 tool window at the bottom right of the primary screen's working area
        ''' with a 12-pixel margin; for a 1920x1040 working area, Left is 1920-380-12 = 1528 and Top
        ''' is 1040-120-12 = 908.
        ''' </summary>
        Public Sub New(caption As String, body As String, ms As Integer, icon As ToolTipIcon)
            ShowInTaskbar = False
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            StartPosition = FormStartPosition.Manual
            TopMost = True
            Me.Text = caption
            Me.Width = 380
            Me.Height = 120

            Dim wa = Screen.PrimaryScreen.WorkingArea
            Me.Left = wa.Right - Me.Width - 12
            Me.Top = wa.Bottom - Me.Height - 12

            Dim pic As New PictureBox With {
                .Width = 32,
                .Height = 32,
                .Left = 12,
                .Top = 18,
                .SizeMode = PictureBoxSizeMode.CenterImage
            }
            pic.Image = GetIconBitmap(icon)

            ' Labels start at x=56 and are ClientSize.Width - 68 wide, which leaves a 12-pixel
            ' right margin matching the icon's left margin.
            Dim lblTitle As New Label With {
                .AutoSize = False,
                .Left = 56,
                .Top = 12,
                .Width = ClientSize.Width - 68,
                .Height = 20,
                .Font = New Font(SystemFonts.MessageBoxFont, FontStyle.Bold)
            }
            lblTitle.Text = caption

            Dim lblBody As New Label With {
                .AutoSize = False,
                .Left = 56,
                .Top = 34,
                .Width = ClientSize.Width - 68,
                .Height = 60
            }
            lblBody.Text = body

            Me.Controls.Add(pic)
            Me.Controls.Add(lblTitle)
            Me.Controls.Add(lblBody)
            ' The bold font and the icon bitmap are made for this popup alone, so they go with it.
            AddHandler Me.FormClosed, Sub()
                                          lblTitle.Font.Dispose()
                                          pic.Image.Dispose()
                                      End Sub

            closeTimer = New Timer()
            ' Display time is clamped to 300–5000 ms: 1200 stays 1200, 100 becomes 300, and 10000
            ' becomes 5000.
            closeTimer.Interval = Math.Max(300, Math.Min(5000, ms))
            AddHandler closeTimer.Tick, Sub()
                                            Try
                                                ' タイマーを停止してから閉じる
                                                closeTimer.Stop()
                                                Me.Close()
                                            Catch
                                            End Try
                                        End Sub
        End Sub

        ''' <summary>
        ''' Together with WS_EX_NOACTIVATE, this keeps the popup from taking focus, so
        ''' GetForegroundWindow in HandlePause still sees the user's window after a notification.
        ''' </summary>
        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides ReadOnly Property CreateParams As CreateParams
            Get
                Dim cp = MyBase.CreateParams
                cp.ExStyle = cp.ExStyle Or WS_EX_NOACTIVATE Or WS_EX_TOOLWINDOW
                Return cp
            End Get
        End Property

        ''' <summary>
        ''' The countdown starts only once the form is shown, not when it is constructed.
        ''' </summary>
        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            closeTimer.Start()
        End Sub

        ''' <summary>
        ''' Stops and disposes the timer whether the form closed on timeout, by the user, or because
        ''' ShowPopup replaced it.
        ''' </summary>
        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            Try
                closeTimer.Stop()
                closeTimer.Dispose()
            Catch
            End Try
            MyBase.OnFormClosed(e)
        End Sub

        ''' <summary>
        ''' Warning and Error get their stock icons, and Info and None both get Information; the
        ''' bitmap is created fresh, which is why the FormClosed handler disposes it.
        ''' </summary>
        Private Shared Function GetIconBitmap(icon As ToolTipIcon) As Bitmap
            Dim ic As Icon = SystemIcons.Information
            Select Case icon
                Case ToolTipIcon.Warning : ic = SystemIcons.Warning
                Case ToolTipIcon.Error : ic = SystemIcons.Error
                Case Else : ic = SystemIcons.Information
            End Select
            Return ic.ToBitmap()
        End Function
    End Class

    ''' <summary>
    ''' Defaults used when the file is missing or a key is absent or invalid: pinning and auto-unpin
    ''' on, notify mode auto, the three hotkeys on the Pause key with different modifier values, and
    ''' the three toggle hotkeys unassigned as HotKeySpec(0, 0).
    ''' </summary>
    Private NotInheritable Class AppSettings
        Public Property PinEnabled As Boolean = True
        Public Property AutoUnpinPreviousOnRetarget As Boolean = True

        Public Property NotifyMode As String = "auto"

        Public Property HotkeyPause As HotKeySpec = New HotKeySpec(0, CInt(Keys.Pause))
        Public Property HotkeyShift As HotKeySpec = New HotKeySpec(4, CInt(Keys.Pause))
        Public Property HotkeyCtrl As HotKeySpec = New HotKeySpec(2, CInt(Keys.Pause))

        Public Property HotkeyTogglePinEnabled As HotKeySpec = New HotKeySpec(0, 0)
        Public Property HotkeyToggleAutoUnpin As HotKeySpec = New HotKeySpec(0, 0)
        Public Property HotkeyClearAll As HotKeySpec = New HotKeySpec(0, 0)
    End Class
End Class
