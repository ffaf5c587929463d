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
End Class
