Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's own classes as a person meets them: windows on the X display, keys and
''' clicks sent with xdotool, a settings folder of the test's own.
''' </summary>
Friend Module TestSupport

    ''' <summary>
    ''' Each test gets a thread and message queue of its own, and a fresh settings folder
    ''' (LocalApplicationData follows XDG_DATA_HOME under Mono).
    ''' </summary>
    Friend Sub RunUi(body As Action)
        Dim dataHome As String = Path.Combine(Path.GetTempPath(), "pf-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", dataHome)
        ' Windows always has the Run key; Mono's registry has it only once made.
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run").Dispose()
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    body()
                                Catch ex As Exception
                                    failure = ex
                                Finally
                                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        f.Dispose()
                                    Next
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ''' <summary>
    ''' Starts the program with these settings.txt lines, runs body, then ends it through "終了".
    ''' </summary>
    Friend Sub RunApp(body As Action(Of TrayAppContext), ParamArray settings() As String)
        RunUi(Sub()
                  If settings.Length > 0 Then WriteSettings(settings)
                  Dim app As New TrayAppContext()
                  Try
                      body(app)
                  Finally
                      ExitApp(app)
                  End Try
              End Sub)
    End Sub

    Friend Function SettingsFile() As String
        Return Path.Combine(Environment.GetEnvironmentVariable("XDG_DATA_HOME"), "PauseFocus", "settings.txt")
    End Function

    Friend Sub WriteSettings(ParamArray lines() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile()))
        File.WriteAllLines(SettingsFile(), lines)
    End Sub

    Friend Function SavedValue(key As String) As String
        Return File.ReadAllLines(SettingsFile()).Last(Function(l) l.StartsWith(key & "=")).Substring(key.Length + 1)
    End Function

    Friend Sub Pump(Optional ms As Integer = 300)
        Dim until As Date = Date.Now.AddMilliseconds(ms)
        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While Date.Now < until
    End Sub

    Friend Function PumpUntil(condition As Func(Of Boolean), Optional ms As Integer = 3000) As Boolean
        Dim until As Date = Date.Now.AddMilliseconds(ms)
        Do
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(10)
        Loop While Date.Now < until
        Return condition()
    End Function

    Friend Function Xdo(args As String) As String
        Dim psi As New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>
    ''' Sends keys as a person presses them, then lets the program handle them.
    ''' </summary>
    Friend Sub Press(keys As String)
        Xdo("key " & keys)
        Pump()
    End Sub

    Friend Sub ClickOn(c As Control)
        ClickAt(c)
        Pump()
    End Sub

    Friend Sub ClickAt(c As Control)
        Dim p As Point = c.PointToScreen(New Point(c.Width \ 2, c.Height \ 2))
        Xdo("mousemove " & p.X & " " & p.Y & " click 1")
    End Sub

    ''' <summary>
    ''' The top-level X window that carries the title, as the stand-in for user32 sees it.
    ''' </summary>
    Friend Function WindowOf(title As String) As IntPtr
        Return New IntPtr(Long.Parse(Xdo("search --name ""^" & title & "$""").Split(ControlChars.Lf)(0)))
    End Function

    ''' <summary>
    ''' Gives the window the input focus, as a click on it would with a window manager.
    ''' </summary>
    Friend Sub FocusOn(title As String)
        Xdo("windowfocus " & WindowOf(title).ToInt64())
        Pump()
    End Sub

    ''' <summary>
    ''' Mono keeps its own state of the modifier keys from the key events it handles, and a
    ''' release that reached an earlier test's windows never reaches it; pressing each modifier
    ''' once on the new focus sets that state right before keys are typed into a dialog.
    ''' </summary>
    Friend Sub FocusOn(f As Form)
        Xdo("windowfocus " & f.Handle.ToInt64() & " key shift ctrl alt")
        Pump()
    End Sub

    ''' <summary>
    ''' A window of the test's own, standing for another program's.
    ''' </summary>
    Friend Function ShowWindow(title As String, left As Integer) As IntPtr
        Dim f As New Form() With {.Text = title, .StartPosition = FormStartPosition.Manual, .Left = left, .Top = 100, .Width = 200, .Height = 120}
        f.Show()
        Pump()
        Return WindowOf(title)
    End Function

    Friend Function Field(Of T)(owner As Object, name As String) As T
        Return CType(owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), T)
    End Function

    Friend Function TargetTitle(app As TrayAppContext) As String
        Return NativeMethods.GetWindowTitle(Field(Of IntPtr)(app, "targetHwnd"))
    End Function

    ''' <summary>
    ''' The body of the popup that is showing now (NotifyMode=popup), or "" when none is.
    ''' </summary>
    Friend Function Popup(app As TrayAppContext) As String
        Dim f As Form = Field(Of Form)(app, "popup")
        If f Is Nothing OrElse f.IsDisposed Then Return ""
        Return String.Join(" ", f.Controls.Cast(Of Control)().Select(Function(c) c.Text))
    End Function

    Friend Function MenuItem(app As TrayAppContext, text As String) As ToolStripMenuItem
        Dim menu As ContextMenuStrip = Field(Of ContextMenuStrip)(app, "menu")
        Dim all = menu.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(i) {i}.Concat(i.DropDownItems.OfType(Of ToolStripMenuItem)()))
        Return all.First(Function(i) i.Text.StartsWith(text))
    End Function

    ''' <summary>
    ''' Opens the tray menu as a right click does, so its lists are rebuilt.
    ''' </summary>
    Friend Function OpenMenu(app As TrayAppContext) As ContextMenuStrip
        Dim menu As ContextMenuStrip = Field(Of ContextMenuStrip)(app, "menu")
        menu.Show(0, 0)
        Pump()
        menu.Close()
        Return menu
    End Function

    ''' <summary>
    ''' Answers the next message box with this title by clicking its OK button, as a person does.
    ''' It runs outside, since the box's own loop holds this thread; it prints "answered" once done.
    ''' </summary>
    Friend Function AnswerBox(title As String) As Process
        Dim script As String = "for i in $(seq 40); do if g=$(xdotool search --onlyvisible --name '^" & title & "$' getwindowgeometry --shell 2>/dev/null); " &
            "then eval $g; seen=1; xdotool mousemove $((X+WIDTH/2)) $((Y+HEIGHT-22)) click 1; " &
            "elif test $seen; then echo answered; exit; fi; sleep 0.3; done"
        Return Process.Start(New ProcessStartInfo("sh", "-c """ & script & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
    End Function

    Friend Function Answered(helper As Process) As Boolean
        Dim output As String = helper.StandardOutput.ReadToEnd()
        helper.WaitForExit()
        Return output.Contains("answered")
    End Function

    ''' <summary>
    ''' Works a dialog that another call is about to show modally: one step a tick once the
    ''' form shows, each step only sending input, which the dialog's own loop then handles.
    ''' </summary>
    Friend Sub WhenShown(title As String, ParamArray steps() As Action(Of Form))
        Dim t As New System.Windows.Forms.Timer() With {.Interval = 300}
        Dim done As Integer = 0
        AddHandler t.Tick, Sub()
                               Dim f As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Text = title AndAlso x.Visible)
                               If f Is Nothing Then Return
                               steps(done)(f)
                               done += 1
                               If done = steps.Length Then t.Stop()
                           End Sub
        t.Start()
    End Sub

    ''' <summary>
    ''' Ends the program through its own "終了" item, which unpins and unregisters.
    ''' </summary>
    Friend Sub ExitApp(app As TrayAppContext)
        MenuItem(app, "終了").PerformClick()
        Pump(100)
    End Sub
End Module

Friend Module TrayHost
    ''' <summary>
    ''' Xvfb has no tray, so the tray's own click is raised the way Mono's tray window raises it.
    ''' </summary>
    Friend Sub TrayEvent(app As TrayAppContext, name As String, e As EventArgs)
        Dim icon As NotifyIcon = Field(Of NotifyIcon)(app, "notify")
        GetType(NotifyIcon).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(icon, {e})
    End Sub
End Module
