' Queries and changes the state of an external server executable by running it with a single
' command-line argument and reading its redirected output. GetStateAsync runs it with "status"
' and, on a zero exit code, maps English or Russian status text onto the public state constants;
' on a nonzero exit code it returns the raw error text instead. ChangeStateAsync passes the
' requested state straight through as the argument and returns whatever the process wrote to
' standard error. Both methods catch every exception and return its message, so callers always get
' a string rather than an exception.
Option Strict On
Option Explicit On
Option Infer Off

Partial Module LnxModule
    Public NotInheritable Class KS_State
        Public Const Stopped As String = "Stopped"
        Public Const Starting As String = "Starting"
        Public Const Stopping As String = "Stopping"
        Public Const Running As String = "Running"
        Public Const Suspended As String = "Suspended"

        ''' <summary>
        ''' Unrecognized text is returned unchanged, so a caller may receive raw output that equals
        ''' none of the state constants.
        ''' </summary>
        Private Shared Function ConvertState(value As String) As String
            Select Case value.Trim()
                Case "Server is not running", "Сервер не запущен", "Server is stopped", "Сервер остановлен"
                    Return KS_State.Stopped
                Case "Server is starting", "Сервер запускается"
                    Return KS_State.Starting
                Case "Server is stopping", "Сервер останавливается"
                    Return KS_State.Stopping
                Case "Server is running", "Сервер запущен"
                    Return KS_State.Running
                Case "Server is paused", "Сервер приостановлен"
                    Return KS_State.Suspended
                Case Else
                    Return value
            End Select
        End Function

        Public Shared Async Function GetStateAsync(kserverPath As String) As Task(Of String)
            Try
                Using proc As New Process
                    proc.StartInfo = New ProcessStartInfo With {
                        .Arguments = "status",
                        .FileName = kserverPath,
                        .UseShellExecute = False,
                        .WindowStyle = ProcessWindowStyle.Hidden,
                        .RedirectStandardInput = True,
                        .RedirectStandardOutput = True,
                        .RedirectStandardError = True
                    }
                    proc.Start()
                    Await proc.WaitForExitAsync()

                    If proc.ExitCode <> 0 Then
                        Dim [error] As String = Await proc.StandardError.ReadToEndAsync()
                        Return [error]
                    Else
                        Dim output As String = Await proc.StandardOutput.ReadToEndAsync()
                        ' Stripping line breaks first lets multi-line or newline-terminated output
                        ' such as "Server is running" plus a line break match a case; Trim then
                        ' removes any leftover surrounding spaces.
                        Return ConvertState(output.Replace(Environment.NewLine, ""))
                    End If
                End Using
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        Public Shared Async Function ChangeStateAsync(kserverPath As String, state As String) As Task(Of String)
            Try
                Using proc As New Process
                    proc.StartInfo = New ProcessStartInfo With {
                        .Arguments = state,
                        .FileName = kserverPath,
                        .UseShellExecute = False,
                        .WindowStyle = ProcessWindowStyle.Hidden,
                        .RedirectStandardInput = True,
                        .RedirectStandardOutput = True,
                        .RedirectStandardError = True
                    }
                    proc.Start()
                    Await proc.WaitForExitAsync()

                    ' Standard output is redirected but not read here; only the error stream's
                    ' text is returned, which is empty when nothing was written to it.
                    Return Await proc.StandardError.ReadToEndAsync()
                End Using
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

    End Class
End Module
