''' <summary>
''' The hotkey jobs, through TrayAppContext and HotkeyWindow as the program joins them. The keys
''' are pressed on the X display, and the stand-in for user32 reports focus and topmost.
''' </summary>
Public Class HotkeyTests

    <Fact>
    Public Sub PauseRegistersTheForegroundThenSwitchesToItAndBack()
        RunApp(Sub(app)
                   ' The two windows sit at left 0 and 300, so they never overlap and each can be
                   ' focused on its own.
                   Dim a As IntPtr = ShowWindow("Editor A", 0)
                   Dim b As IntPtr = ShowWindow("Browser B", 300)

                   FocusOn("Editor A")
                   ' With no target yet, Pause takes the foreground window as the target and pins
                   ' it topmost, which the next three asserts check.
                   Press("Pause")
                   Assert.Equal("Editor A", TargetTitle(app))
                   Assert.True(NativeMethods.IsTopMostWindow(a))
                   Assert.Contains("登録しました: Editor A", Popup(app))

                   FocusOn("Browser B")
                   ' Once a target exists and another window is in front, Pause brings the target
                   ' forward; the second press returns to the window that was in front before.
                   Press("Pause")
                   Assert.Equal(a, NativeMethods.GetForegroundWindow())
                   Press("Pause")
                   Assert.Equal(b, NativeMethods.GetForegroundWindow())
               End Sub, "NotifyMode=popup")
    End Sub

    <Fact>
    Public Sub ShiftPauseRetargetsAndUnpinsThePreviousTarget()
        RunApp(Sub(app)
                   Dim a As IntPtr = ShowWindow("Editor A", 0)
                   Dim b As IntPtr = ShowWindow("Browser B", 300)
                   FocusOn("Editor A")
                   ' No settings lines are written, so auto-unpin keeps its default of on, and
                   ' retargeting from A to B must unpin A.
                   Press("shift+Pause")
                   FocusOn("Browser B")
                   Press("shift+Pause")

                   Assert.Equal("Browser B", TargetTitle(app))
                   Assert.True(NativeMethods.IsTopMostWindow(b))
                   Assert.False(NativeMethods.IsTopMostWindow(a))
               End Sub)
    End Sub

    <Fact>
    Public Sub CtrlPauseUnpinsTheForegroundEvenWhenAnotherProgramPinnedIt()
        RunApp(Sub(app)
                   Dim a As IntPtr = ShowWindow("Editor A", 0)
                   Dim b As IntPtr = ShowWindow("Browser B", 300)
                   FocusOn("Editor A")
                   ' Pause pins A as the target, so this first Ctrl+Pause undoes the program's own
                   ' pin.
                   Press("Pause")
                   Press("ctrl+Pause")
                   Assert.False(NativeMethods.IsTopMostWindow(a))

                   ' B is pinned directly, not through the program; the unpin below must still
                   ' work because IsTopMostWindow reads the window's extended style.
                   NativeMethods.SetWindowPos(b, NativeMethods.HWND_TOPMOST, 0, 0, 0, 0, NativeMethods.SWP_NOMOVE Or NativeMethods.SWP_NOSIZE)
                   FocusOn("Browser B")
                   Press("ctrl+Pause")
                   Assert.False(NativeMethods.IsTopMostWindow(b))
               End Sub)
    End Sub

    <Fact>
    Public Sub ToggleHotkeysFlipTheOptionsSaveThemAndRepin()
        ' Ctrl+Shift+P and Ctrl+Shift+U.
        RunApp(Sub(app)
                   Dim a As IntPtr = ShowWindow("Editor A", 0)
                   FocusOn("Editor A")
                   ' A becomes the pinned target, so flipping the pin option has a window to unpin
                   ' and repin.
                   Press("Pause")

                   ' Turning the pin option off unpins the current target at once and saves
                   ' PinEnabled as 0; the second press repins the same target and saves 1.
                   Press("ctrl+shift+p")
                   Assert.False(NativeMethods.IsTopMostWindow(a))
                   Assert.Equal("0", SavedValue("PinEnabled"))
                   Assert.Contains("常に最前面(ピン) を OFF", Popup(app))

                   Press("ctrl+shift+p")
                   Assert.True(NativeMethods.IsTopMostWindow(a))
                   Assert.Equal("1", SavedValue("PinEnabled"))

                   ' Auto-unpin starts on by default, so one press flips it to 0 in the saved
                   ' file.
                   Press("ctrl+shift+u")
                   Assert.Equal("0", SavedValue("AutoUnpinPreviousOnRetarget"))
               End Sub, "HotkeyTogglePinEnabled=6,80", "HotkeyToggleAutoUnpin=6,85", "NotifyMode=popup")
    End Sub

    <Fact>
    Public Sub ClearAllHotkeyUnpinsEveryWindowAndForgetsTheTarget()
        ' Ctrl+Shift+C; auto-unpin off, so both windows stay pinned until then.
        RunApp(Sub(app)
                   Dim a As IntPtr = ShowWindow("Editor A", 0)
                   Dim b As IntPtr = ShowWindow("Browser B", 300)
                   FocusOn("Editor A")
                   Press("Pause")
                   FocusOn("Browser B")
                   ' With AutoUnpinPreviousOnRetarget=0 the Shift+Pause retarget leaves A pinned,
                   ' so both windows are topmost before Clear All; 6,67 is Ctrl (2) plus Shift (4)
                   ' with C.
                   Press("shift+Pause")
                   Assert.True(NativeMethods.IsTopMostWindow(a) AndAlso NativeMethods.IsTopMostWindow(b))

                   Press("ctrl+shift+c")
                   Assert.False(NativeMethods.IsTopMostWindow(a))
                   Assert.False(NativeMethods.IsTopMostWindow(b))
                   ' Clear All also forgets the target, leaving targetHwnd at zero.
                   Assert.Equal(IntPtr.Zero, Field(Of IntPtr)(app, "targetHwnd"))
               End Sub, "HotkeyClearAll=6,67", "AutoUnpinPreviousOnRetarget=0")
    End Sub

    <Fact>
    Public Sub HotkeysHeldElsewhereAreReportedAndTheRestStillWork()
        RunUi(Sub()
                  WriteSettings("NotifyMode=popup")
                  Dim other As New HotkeyWindow()
                  Dim ignore As String = ""
                  ' A second HotkeyWindow takes Pause (0,19) and Shift+Pause (4,19) first, so the
                  ' program's own registration of those two fails when it starts.
                  Assert.True(other.RegisterAll(New HotKeySpec(0, Keys.Pause), New HotKeySpec(4, Keys.Pause), Nothing, Nothing, Nothing, Nothing, ignore))
                  Dim app As New TrayAppContext()
                  Try
                      ' The failed keys are listed in RegisterAll's order, joined with ", ", and
                      ' each is written as ToDisplayString gives it.
                      Assert.Contains("ホットキー登録に失敗。競合してるかも。 Pause, Shift+Pause", Popup(app))

                      Dim a As IntPtr = ShowWindow("Editor A", 0)
                      FocusOn("Editor A")
                      NativeMethods.SetWindowPos(a, NativeMethods.HWND_TOPMOST, 0, 0, 0, 0, NativeMethods.SWP_NOMOVE Or NativeMethods.SWP_NOSIZE)
                      ' Ctrl+Pause was not held elsewhere, so it still registers and unpins.
                      Press("ctrl+Pause")
                      Assert.False(NativeMethods.IsTopMostWindow(a))
                  Finally
                      ExitApp(app)
                      ' Freeing the other window's keys after the program exits lets later tests
                      ' register Pause again.
                      other.UnregisterAll()
                  End Try
              End Sub)
    End Sub
End Class
