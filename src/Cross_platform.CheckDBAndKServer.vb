Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Imports Ionic.Zip
Imports Mono.Unix.Native

Partial Module Cross_platform

#Region "Утилиты"

    Public Sub CheckDB()
        Dim result = ""
        ' The folder is listed twice: here only to refuse an empty folder before any network call,
        ' and again for the check loop after the download.
        Dim LocalToms = IO.Directory.GetFiles(_Settings.PathToBase)
        If LocalToms.Count < 1 Then Throw New OperationCanceledException("В папке с базами данных отсутствуют файлы.")
        _token.Token.ThrowIfCancellationRequested()

        AddToLog($"Запрос информации с сервера {_Settings.URL} для рег. № {_Settings.RegNumber}.", True, True, True)
        Using wc = New Net.WebClient With {
            .Proxy = _proxy,
            .Encoding = Text.Encoding.UTF8}

            ' Each value is added through implicit conversion to text, so the flags go out as
            ' "True". The result is a query string such as ?id=…&major=…&checkdb=True&lnx=True.
            Dim nc As New Specialized.NameValueCollection()
            nc.Add("id", _Settings.RegNumber)
            nc.Add("major", _thisVersion.Major)
            nc.Add("minor", _thisVersion.Minor)
            nc.Add("build", _thisVersion.Build)
            nc.Add("checkdb", True)
            nc.Add("lnx", True)
            wc.QueryString.Add(nc)
            result = wc.DownloadString(New Uri(_Settings.URL & "/api/Values"))
            ' The service signals a refusal with an errMsg response header. In that case the body
            ' holds the error text, which is thrown as the cancellation message.
            If Not IsNothing(wc.ResponseHeaders.Item("errMsg")) Then Throw New OperationCanceledException(result)
        End Using

        ' The deserialized list is the reference set: each entry gives a file name, update name,
        ' expected size (FileSource) and hash.
        Dim toms As List(Of DatabaseVolume) = JSON_DeserializeToObject(result, GetType(List(Of DatabaseVolume)))
        If IsNothing(toms) OrElse toms.Count < 1 Then Throw New OperationCanceledException("ВНИМАНИЕ! Не удалось получить информацию необходимую для проверки БД.")
        AddToLog("Выполняется проверка целостности БД.", True, True, True)
        _token.Token.ThrowIfCancellationRequested()

        ' Only local files are walked, so a volume that the server lists but which is missing
        ' locally is not reported here.
        For Each tp In IO.Directory.GetFiles(_Settings.PathToBase)
            Dim tN = IO.Path.GetFileName(tp)
            GUIUpdate(New ProgressData With {.ProgressState = "Проверяется: " & tN})
            ' Matching uses exact, case-sensitive file name equality.
            Dim servTom = toms.FirstOrDefault(Function(t) t.FileName = tN)
            If IsNothing(servTom) Then
                AddToLog($"{tN} > отсутствует в списке томов текущего обновления.", True, True, True)
                ' A local file with no server entry is logged but does not set _hasError.
                Continue For
            End If

            Dim updateN As String = ""
            Try
                updateN = GetUpdateNumber(tp)
            Catch ex As Exception
                ' Any failure to read the update number aborts the whole check, not just this
                ' file.
                Throw New OperationCanceledException("Не удалось определить № обновления БД. " & ex.Message)
            End Try

            ' The checks run from cheapest to most costly, and the first failing one decides the
            ' message. MD5 is only computed when the update number and size already match.
            If String.IsNullOrWhiteSpace(updateN) Then
                AddToLog($"{tN} > не удалось прочитать номер обновления!", True, True, True)
                _hasError = True
            ElseIf updateN <> servTom.UpdateName Then
                AddToLog($"{tN} > номер обновления ({updateN}) не соответствует актуальному ({servTom.UpdateName})!", True, True, True)
                _hasError = True
            ElseIf (New IO.FileInfo(tp)).Length <> servTom.FileSource Then
                AddToLog($"{tN} > размер не соответствует эталону!", True, True, True)
                _hasError = True
            ElseIf GetMD5(tp) <> servTom.FileHash.ToUpper Then
                AddToLog($"{tN} > содержимое не соответствует эталону!", True, True, True)
                _hasError = True
            Else
                AddToLog($"{tN} > соответствует эталону.", True, True, True)
                ' Cancellation is checked only after a file that matches. A run of mismatched
                ' files continues without a check.
                _token.Token.ThrowIfCancellationRequested()
                Continue For
            End If
        Next

        ' _hasError is only set to True in this method, never cleared, so a True left from earlier
        ' work also produces the warning result.
        If _hasError = True Then
            _resultMsg = "Результат: В ходе проверки возникли предупреждения, см. подробности!"
            Exit Sub
        End If
        _resultMsg = "Результат: Целостность файлов в порядке."
    End Sub

    ''' <summary>
    ''' Marks which volumes still need work by comparing local files with the server list. isDel
    ''' allows deleting unusable files, and isAppend allows resuming partial ones. Results go into
    ''' the volume objects themselves (IsUpdated, CurrentSize, IsTemp).
    ''' </summary>
    Private Sub AnalysisDB(toms As List(Of DatabaseVolume), folderPath As String, isDel As Boolean, isAppend As Boolean, Optional IsTemp As Boolean = False)
        For Each tom In toms
            ' IsTemp is set before the existence check, so it is marked even for volumes with no
            ' local file.
            If IsTemp Then tom.IsTemp = True
            Dim FN As String = IO.Path.Combine(folderPath, tom.FileName)
            If Not IO.File.Exists(FN) Then Continue For
            Dim updateN As String = ""
            Try
                updateN = GetUpdateNumber(FN)
            Catch ex As Exception
                Throw New OperationCanceledException("Не удалось определить № обновления БД. " & ex.Message)
            End Try
            ' String.Equals treats two Nothing values as equal, and compares case-sensitively. A
            ' file from a different update is useless as a base, so it is deleted when isDel
            ' allows it.
            If Not String.Equals(updateN, tom.UpdateName) Then
                If isDel Then IO.File.Delete(FN)
            Else
                Dim len = (New IO.FileInfo(FN)).Length
                If len = tom.FileSource Then
                    tom.IsUpdated = True
                    AddToLog($"{tom.FileName} > актуален.", True, True, True)
                ElseIf len > tom.FileSource Then
                    If isDel Then IO.File.Delete(FN)
                ElseIf isAppend Then
                    ' Example: expected 1000 bytes and 600 on disk with isAppend gives CurrentSize
                    ' = 600, the resume point. Without isAppend the smaller file is left untouched
                    ' and unmarked.
                    tom.CurrentSize = len
                End If
            End If
        Next
    End Sub

#End Region

#Region "Задачи"

    ''' <summary>
    ''' Обертка начальной проверки.
    ''' </summary>
    Friend Sub KodeksStart_withTryCatch()
        Dim tasks As New List(Of Task)
        ' The start check runs only when a server URL is configured.
        If Not String.IsNullOrWhiteSpace(_Settings.KServerURL) Then tasks.Add(Task.Factory.StartNew(Sub() KServerCheckAndStart(_Settings.KServerURL)))
        If _Settings.StopAllServers Then
            ' In VB each For Each iteration has its own listener variable, so each lambda stops
            ' its own port rather than the last one.
            For Each listener In GetKServerPorts(True)
                tasks.Add(Task.Factory.StartNew(Sub() KServerCheckAndStop($"http://127.0.0.1:{listener.Port}")))
            Next
        End If
        ' Blocks until every start and stop has finished. An exception in a task, such as a
        ' cancellation from the wait loops, surfaces here as an AggregateException.
        Task.WaitAll(tasks.ToArray)
    End Sub

    ''' <summary>
    ''' Проверить работу сервера по заданному url и остановить его.
    ''' </summary>
    Friend Sub KServerCheckAndStop(url As String)
        Try
            ' Tasks run on pool threads, which do not inherit the caller's culture. Setting it
            ' here keeps the messages in the expected language. A failure is only logged.
            Threading.Thread.CurrentThread.CurrentCulture = _ruCulture
            Threading.Thread.CurrentThread.CurrentUICulture = _ruCulture
        Catch ex As Exception
            AddToLog(ex.Message, True, True, True)
        End Try
        Dim ksState = KServerGetState(url)
        ' Per the log texts, state "0" is maintenance, "1" starting, "2" stopping and "3" running.
        Select Case ksState
            Case Is = "0"
                AddToLog($"Состояние Кодекс-Сервера {url} > тех. обслуживание.", True, True, True)
                Exit Sub
            Case Is = "1"
                AddToLog($"Состояние Кодекс-Сервера {url} > запускается. Ждём, когда он запустится, а потом переведём его в режим тех. обслуживания.", True, True, True)
                GUIUpdate(New ProgressData With {.ProgressState = "Запуск Кодекс-Сервера"})
                ' A server that is still starting is first allowed to finish, and is only then
                ' told to stop.
                Dim startWaitResult = KServerWaitStarted(url)
                Select Case startWaitResult
                    Case Is = "started"
                        AddToLog($"Состояние Кодекс-Сервера {url} > запущен.", True, True, True)
                        If KServerStop(url) = "err" Then
                            AddToLog($"ВНИМАНИЕ! Не удалось перевести Кодекс-Сервер {url} в режим тех. обслуживания.", True, True, True)
                            Exit Sub
                        End If
                    Case Is = "timeout"
                        AddToLog($"ВНИМАНИЕ! Кодекс-Сервер {url} не подтвердил свой запуск за отведённое время (timeout 100 минут).", True, True, True)
                        Exit Sub
                    Case Is = "err"
                        AddToLog($"ВНИМАНИЕ! Не удалось определить состояние Кодекс-Сервера {url}.", True, True, True)
                        Exit Sub
                End Select
            ' State "2" has an empty branch, so it goes straight to the stop wait below. So does
            ' any state text not listed here.
            Case Is = "2"
            Case Is = "3"
                If KServerStop(url) = "err" Then
                    AddToLog($"ВНИМАНИЕ! Не удалось перевести Кодекс-Сервер {url} в режим тех. обслуживания.", True, True, True)
                    Exit Sub
                End If
            Case Is = "err"
                AddToLog($"ВНИМАНИЕ! Не удалось перевести Кодекс-Сервер {url} в режим тех. обслуживания.", True, True, True)
                Exit Sub
        End Select

        AddToLog($"Перевод Кодекс-Сервера {url} в режим тех. обслуживания.", True, True, True)
        GUIUpdate(New ProgressData With {.ProgressState = "Остановка Кодекс-Сервера"})
        ' Reached after a stop request, or when the server was already stopping. Polling confirms
        ' state "0".
        Dim stopWaitResult = KServerWaitStopped(url)
        Select Case stopWaitResult
            Case Is = "stopped"
                AddToLog($"Состояние Кодекс-Сервера {url} > тех. обслуживание.", True, True, True)
            Case Is = "timeout"
                AddToLog($"ВНИМАНИЕ! Кодекс-Сервер {url} не подтвердил свой перевод в режим тех. обслуживания за отведённое время (timeout 100 минут).", True, True, True)
            Case Is = "err"
                AddToLog($"ВНИМАНИЕ! Не удалось определить состояние Кодекс-Сервера {url}.", True, True, True)
        End Select
    End Sub

    ''' <summary>
    ''' Проверить работу сервера по заданному url и запустить его.
    ''' </summary>
    Friend Sub KServerCheckAndStart(url As String)
        Try
            Threading.Thread.CurrentThread.CurrentCulture = _ruCulture
            Threading.Thread.CurrentThread.CurrentUICulture = _ruCulture
        Catch ex As Exception
            AddToLog(ex.Message, True, True, True)
        End Try
        ' Mirror of KServerCheckAndStop. The server is brought to state "3", waiting out a stop in
        ' progress before starting it again.
        Dim ksState = KServerGetState(url)
        Select Case ksState
            Case Is = "0"
                If KServerStart(url) = "err" Then
                    AddToLog($"ВНИМАНИЕ! Не удалось запустить Кодекс-Сервер {url}.", True, True, True)
                    Exit Sub
                End If
            ' State "1" (starting) has an empty branch, so it only waits for the start below. So
            ' does any state text not listed here.
            Case Is = "1"
            Case Is = "2"
                AddToLog($"Состояние Кодекс-Сервера {url} > остановка. Ждём, когда он остановится, а потом запустим его.", True, True, True)
                GUIUpdate(New ProgressData With {.ProgressState = "Остановка Кодекс-Сервера"})
                Dim stopWaitResult = KServerWaitStopped(url)
                Select Case stopWaitResult
                    Case Is = "stopped"
                        AddToLog($"Состояние Кодекс-Сервера {url} > остановлен.", True, True, True)
                        If KServerStart(url) = "err" Then
                            AddToLog($"ВНИМАНИЕ! Не удалось запустить Кодекс-Сервер {url}.", True, True, True)
                            Exit Sub
                        End If
                    Case Is = "timeout"
                        AddToLog($"ВНИМАНИЕ! Кодекс-Сервер {url} не подтвердил свою остановку за отведённое время (timeout 100 минут).", True, True, True)
                        Exit Sub
                    Case Is = "err"
                        AddToLog($"ВНИМАНИЕ! Не удалось определить состояние Кодекс-Сервера {url}.", True, True, True)
                        Exit Sub
                End Select
            Case Is = "3"
                AddToLog($"Состояние Кодекс-Сервера {url} > запущен.", True, True, True)
                Exit Sub
            Case Is = "err"
                AddToLog($"ВНИМАНИЕ! Не удалось запустить Кодекс-Сервер {url}.", True, True, True)
                Exit Sub
        End Select

        AddToLog($"Запуск Кодекс-Сервера {url}.", True, True, True)
        GUIUpdate(New ProgressData With {.ProgressState = "Запуск Кодекс-Сервера"})
        Dim startWaitResult = KServerWaitStarted(url)
        Select Case startWaitResult
            Case Is = "started"
                AddToLog($"Состояние Кодекс-Сервера {url} > запущен.", True, True, True)
            Case Is = "timeout"
                AddToLog($"ВНИМАНИЕ! Кодекс-Сервер {url} не подтвердил свой запуск за отведённое время (timeout 100 минут).", True, True, True)
            Case Is = "err"
                AddToLog($"ВНИМАНИЕ! Кодекс-Сервер {url} недоступен, возможно, запуск не удался.", True, True, True)
        End Select
    End Sub

    ''' <summary>
    ''' Returns the raw status body, or "err" for any failure, including a refused connection or a
    ''' bad URL. Callers treat "err" as unreachable.
    ''' </summary>
    Friend Function KServerGetState(url As String) As String
        Try
            Using wc = New Net.WebClient() With {.Encoding = Text.Encoding.UTF8}
                Return wc.DownloadString(New Uri(CombineUri(url, "serverstatus")))
            End Using
        Catch ex As Exception
            Return "err"
        End Try
    End Function

    ''' <summary>
    ''' Simplified state for display: "1" and "2" (in transition) collapse to "0". A refused
    ''' connection becomes "4", and other failures return the exception message. Any other body,
    ''' such as "3", passes through unchanged.
    ''' </summary>
    Friend Function KServerGetSimpleState(url As String) As String
        Dim state As String = ""
        Try
            Using wc = New Net.WebClient() With {.Encoding = Text.Encoding.UTF8}
                state = wc.DownloadString(New Uri(CombineUri(url, "serverstatus")))
            End Using
            If state = "1" OrElse state = "2" Then state = "0"
        Catch wsex As Net.WebException
            If wsex.Status = Net.WebExceptionStatus.ConnectFailure Then Return "4"
            state = wsex.Message
        Catch ex As Exception
            state = ex.Message
        End Try
        Return state
    End Function

    ''' <summary>
    ''' "sent" only means the HTTP request completed. The response is ignored and the state change
    ''' is not confirmed, so callers poll with KServerWaitStopped afterwards.
    ''' </summary>
    Friend Function KServerStop(url As String) As String
        Try
            Using wc = New Net.WebClient() With {.Encoding = Text.Encoding.UTF8}
                wc.DownloadString(New Uri(CombineUri(url, "serverstatus?action=stop&pass=" & _KServerPass)))
            End Using
        Catch ex As Exception
            Return "err"
        End Try
        Return "sent"
    End Function

    ''' <summary>
    ''' Like KServerStop: "sent" confirms the request, not the start, which KServerWaitStarted
    ''' checks.
    ''' </summary>
    Friend Function KServerStart(url As String) As String
        Try
            Using wc = New Net.WebClient() With {.Encoding = Text.Encoding.UTF8}
                wc.DownloadString(New Uri(CombineUri(url, "serverstatus?action=start&pass=" & _KServerPass)))
            End Using
        Catch ex As Exception
            Return "err"
        End Try
        Return "sent"
    End Function

    ''' <summary>
    ''' После запуска Кодекс-Сервера дождаться, когда он отправит состояние сервера "Запущен", и тогда вернуть started.
    ''' </summary>
    Private Function KServerWaitStarted(url As String) As String
        ' Polls once per second for up to 6000 attempts, about 100 minutes, which is the timeout
        ' named in the log messages.
        For idx = 1 To 6000
            Dim state = KServerGetState(url)
            If state = "3" Then Return "started"
            ' A single failed poll ends the wait at once with "err". There is no retry.
            If state = "err" Then Return "err"
            Threading.Thread.Sleep(1000)
            ' Cancellation is checked after each sleep. The resulting OperationCanceledException
            ' leaves the task rather than returning a value.
            _token.Token.ThrowIfCancellationRequested()
        Next
        Return "timeout"
    End Function

    ''' <summary>
    ''' Ожидать когда Кодекс-Сервер остановится.
    ''' </summary>
    Private Function KServerWaitStopped(url As String) As String
        ' Same polling scheme as KServerWaitStarted (6000 × 1 s ≈ 100 minutes), waiting for state
        ' "0" instead of "3".
        For idx = 1 To 6000
            Dim state = KServerGetState(url)
            If state = "0" Then Return "stopped"
            If state = "err" Then Return "err"
            Threading.Thread.Sleep(1000)
            _token.Token.ThrowIfCancellationRequested()
        Next
        Return "timeout"
    End Function

#Region "ToDo для посылки логов КС по дате"

    Friend Sub ToDoKSLog()
        AddToLog("Проверка задач.", True, True, True)
        ' td starts as Nothing so that the error handler can tell whether the temp folder was ever
        ' created. Directory.Exists(Nothing) returns False.
        Dim result = "", td As String = Nothing
        Try
            Using wc = New Net.WebClient With {
                .Proxy = _proxy,
                .Encoding = Text.Encoding.UTF8}
                Dim q As New Specialized.NameValueCollection()
                q.Add("id", _Settings.RegNumber)
                wc.QueryString.Add(q)
                result = wc.DownloadString(New Uri(_Settings.URL & "/Client/CheckToDoKSLog"))
            End Using
        Catch ex As Exception
            AddToLog("Внимание! Не удалось проверить задачи. " & ex.Message, True, True, True)
            Exit Sub
        End Try

        ' An empty response means there is no pending task, and nothing further happens.
        If Not String.IsNullOrWhiteSpace(result) Then
            Dim toDo As ToDoData
            Try
                toDo = JSON_DeserializeToObject(result, GetType(ToDoData))
                If IsNothing(toDo) Then Throw New Exception()
            Catch ex As Exception
                AddToLog("Внимание! Не удалось десериализировать ответ: " & result, True, True, True)
                Exit Sub
            End Try

            Try
                If String.IsNullOrWhiteSpace(_Settings.PathToPK) Then Throw New Exception("Не указан путь к ПК.")
                Dim tp = Path.Combine(_Settings.PathToPK, "logs")
                If Not Directory.Exists(tp) Then Throw New Exception("По указанному пути отсутствует папка logs.")
                ' A fresh GUID-named folder under Temp keeps concurrent or repeated runs from
                ' mixing their copied files.
                td = Path.Combine(_appDirectory, "Temp", Guid.NewGuid.ToString)
                Directory.CreateDirectory(td)
                Dim resC = 0
                CopyAll_DateFrom(tp, td, toDo.Description, resC)
                If resC < 1 Then Throw New Exception("Нет файлов с запрошенной датой изменения.")
                Using ms = New IO.MemoryStream
                    CreateZip(td, ms)
                    Try
                        ' The archive is already held in memory, so the temp folder can go right
                        ' after zipping. A failed delete is logged but does not stop the upload.
                        Directory.Delete(td, True)
                    Catch ex As Exception
                        AddToLog("Внимание! Не удалось удалить временный каталог. " & ex.Message, True, True, True)
                    End Try
                    ' The limit is 100 × 1024 × 1024 = 104857600 bytes. Example: a 150 MB archive
                    ' is refused with "150 МБ" in the message and reported via FailToDo_Try.
                    If ms.Length > 100 * 1024 * 1024 Then Throw New Exception($"Размер сформированного архива - {Math.Round(ms.Length / 1024 / 1024)} МБ (превышает ограничение).")
                    UploadFile(ms, _Settings.URL & "/Client/UploadKSLog", "", "", toDo.Id)
                End Using
            Catch ex As Exception
                AddToLog("Внимание! Не удалось выполнить задачу. " & ex.Message, True, True, True)
                If Directory.Exists(td) Then Directory.Delete(td, True)
                ' The failure is reported back under the task id, so the service learns why the
                ' task did not complete.
                FailToDo_Try(toDo.Id, ex.Message)
                Exit Sub
            End Try

            Try
                Using wc = New Net.WebClient With {
                .Proxy = _proxy,
                .Encoding = Text.Encoding.UTF8}
                    ' The task is closed only after a successful upload. A failure to close is
                    ' logged but not reported as a task failure.
                    wc.DownloadString(New Uri($"{_Settings.URL}/Client/CloseToDo?id={toDo.Id}"))
                End Using
            Catch ex As Exception
                AddToLog("Внимание! Не удалось закрыть задачу на сервере. " & ex.Message, True, True, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' POSTs the task id and error text as form fields. Every exception is caught and logged, so
    ''' this reporting step never interrupts the caller.
    ''' </summary>
    Friend Sub FailToDo_Try(toDoId As String, msg As String)
        Try
            Using wc = New Net.WebClient With {
                .Proxy = _proxy,
                .Encoding = Text.Encoding.UTF8}
                Dim data As New Specialized.NameValueCollection()
                data.Add("id", toDoId)
                data.Add("msg", msg)
                wc.UploadValues(New Uri(_Settings.URL & "/Client/FailToDo"), data)
            End Using
        Catch ex As Exception
            AddToLog("Внимание! Не удалось информировать сервис о проблеме, которая возникла при выполнении задачи. " & ex.Message, True, True, True)
        End Try
    End Sub

#End Region

#End Region

End Module
