' Keeps one per-user Windows startup entry as a string value under the current user's Run key.
' Register builds a command line and writes it, IsRegistered checks for a non-blank string value,
' and Unregister deletes it. Register and Unregister report failures by returning False with the
' exception type and message in errorText instead of throwing.
Imports Microsoft.Win32

Friend NotInheritable Class StartupRunRegistry

    Private Const RUN_KEY As String =
        "Software\Microsoft\Windows\CurrentVersion\Run"

    Friend Const VALUE_NAME As String = "PauseFocus"

    ''' <summary>
    ''' The private constructor blocks instantiation, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function IsRegistered() As Boolean
        Try
            Using regKey As RegistryKey =
                Registry.CurrentUser.OpenSubKey(RUN_KEY, writable:=False)

                If regKey Is Nothing Then
                    Return False
                End If

                Dim value As Object =
                    regKey.GetValue(VALUE_NAME, Nothing)

                If value Is Nothing Then
                    Return False
                End If

                ' A value stored as a non-string kind gives Nothing from TryCast, so it counts as
                ' not registered.
                Return Not String.IsNullOrWhiteSpace(TryCast(value, String))
            End Using
        Catch
            ' Any read failure, such as denied access, is reported as not registered.
            Return False
        End Try
    End Function

    Friend Shared Function Register(
        ByVal exePath As String,
        ByVal arguments As String,
        ByRef errorText As String
    ) As Boolean

        errorText = ""

        If String.IsNullOrWhiteSpace(exePath) Then
            errorText = "exePath が空です。"
            Return False
        End If

        Dim cmd As String

        ' Example: exePath C:\Program Files\App.exe with arguments /tray gives "C:\Program
        ' Files\App.exe" /tray.
        If String.IsNullOrEmpty(arguments) Then
            cmd = QuoteIfNeeded(exePath)
        Else
            cmd = QuoteIfNeeded(exePath) & " " & arguments
        End If

        Try
            Using regKey As RegistryKey =
                Registry.CurrentUser.OpenSubKey(RUN_KEY, writable:=True)

                If regKey Is Nothing Then
                    errorText = "Runキーを開けません。"
                    Return False
                End If

                ' SetValue overwrites an existing value, so calling Register again replaces the
                ' stored command.
                regKey.SetValue(
                    VALUE_NAME,
                    cmd,
                    RegistryValueKind.String
                )
            End Using
        Catch ex As Exception
            errorText = ex.GetType().Name & ": " & ex.Message
            Return False
        End Try

        Return True
    End Function

    Friend Shared Function Unregister(ByRef errorText As String) As Boolean
        errorText = ""

        Try
            Using regKey As RegistryKey =
                Registry.CurrentUser.OpenSubKey(RUN_KEY, writable:=True)

                ' A missing Run key means there is nothing to delete, so this counts as success; a
                ' missing value is likewise ignored.
                If regKey Is Nothing Then
                    Return True
                End If

                regKey.DeleteValue(VALUE_NAME, throwOnMissingValue:=False)
            End Using
        Catch ex As Exception
            errorText = ex.GetType().Name & ": " & ex.Message
            Return False
        End Try

        Return True
    End Function

    Private Shared Function QuoteIfNeeded(ByVal path As String) As String
        Dim p As String = path.Trim()

        ' A path that is already quoted is returned as is, which avoids double quoting.
        If p.StartsWith("""") AndAlso p.EndsWith("""") Then
            Return p
        End If

        If p.IndexOf(" "c) >= 0 OrElse p.IndexOf(ControlChars.Tab) >= 0 Then
            Return """" & p & """"
        End If

        Return p
    End Function

End Class
