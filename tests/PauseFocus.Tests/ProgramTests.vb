Imports System.Diagnostics
Imports System.Threading

Public Class ProgramTests

    ''' <summary>
    ''' Mono's named mutexes do not reach across processes, so the other instance is this process
    ''' holding the mutex.
    ''' </summary>
    <Fact>
    Public Sub SecondLaunchEndsAtOnceAndErrorsAreShownInAMessageBox()
        RunUi(Sub()
                  Using held As New Mutex(True, "PauseFocus_SingleInstance")
                      Program.Main()
                  End Using
                  Assert.Empty(Application.OpenForms)

                  Dim helper As Process = AnswerBox("PauseFocus .+")
                  Application.OnThreadException(New InvalidOperationException("boom"))
                  Assert.True(Answered(helper))
              End Sub)
    End Sub

    ''' <summary>
    ''' Application.Run on the context as Main does, with no DoEvents: the popup's own timer has
    ''' to close it. A second thread presses the key and ends the program through "終了".
    ''' </summary>
    <Fact>
    Public Sub PopupClosesByItselfInTheProgramsOwnLoop()
        RunUi(Sub()
                  WriteSettings("NotifyMode=popup")
                  Dim app As New TrayAppContext()
                  ShowWindow("Editor A", 0)
                  FocusOn("Editor A")
                  Dim editor As Form = Application.OpenForms.Cast(Of Form)().First(Function(f) f.Text = "Editor A")
                  Dim shown, closed As Boolean
                  Dim person As New Thread(Sub()
                                               Xdo("key Pause")
                                               shown = SpinWait.SpinUntil(Function() Popup(app) <> "", 3000)
                                               closed = SpinWait.SpinUntil(Function() Popup(app) = "", 4000)
                                               editor.BeginInvoke(New Action(Sub() MenuItem(app, "終了").PerformClick()))
                                           End Sub)
                  person.Start()
                  Application.Run(app)
                  person.Join()
                  Assert.True(shown)
                  Assert.True(closed)
              End Sub)
    End Sub
End Class
