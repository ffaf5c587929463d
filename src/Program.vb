' Entry point that installs error dialogs for unhandled exceptions, lets only the first process
' holding a named mutex continue, and then runs TrayAppContext until its message loop ends.
Imports System.Threading

Friend Module Program
    <STAThread>
    Public Sub Main()
        ' Must run before any window is created; it sends UI-thread exceptions to the
        ' ThreadException handler instead of ending the process.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, AddressOf OnThreadException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException

        Dim created As Boolean
        ' The mutex stays owned for the whole of Application.Run; a second launch gets created =
        ' False and returns at once.
        Using mutex As New Mutex(True, "PauseFocus_SingleInstance", created)
            If Not created Then
                Return
            End If

            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            Application.Run(New TrayAppContext())
        End Using
    End Sub

    Private Sub OnThreadException(sender As Object, e As ThreadExceptionEventArgs)
        MessageBox.Show(e.Exception.ToString(), "PauseFocus エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        Dim ex = TryCast(e.ExceptionObject, Exception)
        MessageBox.Show(If(ex IsNot Nothing, ex.ToString(), "Unhandled exception"), "PauseFocus 致命的エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Module
