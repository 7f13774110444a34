' Fetches system-information reports from the server's sysinfo pages, posts zipped reports as
' hand-built multipart forms, and downloads database volumes with resume and reconnection.
' Download streams one volume into a file, appending after any partial copy when the server
' answers with partial content. For a fresh database file it also checks the header against the
' expected update number. Every recoverable failure goes to ReDownload, which counts disconnects
' in _connCtrl, may wait or switch servers through ChangeDBServer, and then calls Download again.
' Retries therefore nest as recursion until the file is complete or an OperationCanceledException
' ends them. Module-level stopwatches and byte totals carry speed and remaining-time figures
' across attempts.
Imports Ionic.Zip
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Text.Encoding
Imports System.Text.Json
Imports System.Threading

Partial Module Cross_platform

#Region "Параметры копирования"

#End Region 'Параметры копирования

#Region "SysInfo"

    ''' <summary>
    ''' Returns "" on success with the body in resultXML, otherwise an error text. On 401/403 it
    ''' retries once with the sysinfo account from the settings, when one is set; a further refusal
    ''' or a connection failure throws, because exceptions thrown inside this Catch are not handled
    ''' by the Catch below.
    ''' </summary>
    Private Function GetSysInfoXML(ByRef resultXML As String, Optional userName As String = "", Optional password As String = "") As String
        Try
            Dim method As String = "sysinfo/si_save_request?type=xml&include=(about)(licenses)(registration)(operupdates)(products)"
            ' The timeout is 1,800,000 ms, which is 30 minutes, because the server builds the
            ' report while the request waits. The request shares the _cookiesKS container with
            ' other calls, so any session cookies already obtained are sent.
            Dim request As HttpWebRequest = NewRequest(CombineUri(_Settings.KServerURL, method), 0, userName, password, False, 1800000)
            request.CookieContainer = _cookiesKS
            Using response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream, UTF8)
                    resultXML = reader.ReadToEnd()
                End Using 'reader As StreamReader
            End Using 'response As HttpWebResponse
        Catch ex As WebException
            ' A refused connection is logged for the operator and then rethrown as a short status
            ' text; the caller gets that text only through the exception, not through the return
            ' value.
            If ex.Status = WebExceptionStatus.ConnectFailure Then
                AddToLog("ВНИМАНИЕ! Не удалось проверить работоспособность системы Кодекс/Техэксперт - невозможно соединиться с Кодекс-Сервером. Обратитесь в тех. поддержку.", True, True, True)
                Throw New Exception("Не удалось сформировать (ИС недоступна)")
            ElseIf ex.Status = WebExceptionStatus.ProtocolError Then
                If DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Unauthorized OrElse
                   DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Forbidden Then
                    ' The retry passes a non-empty userName, so a second 401/403 skips this branch
                    ' and reaches the instruction log and throw instead of recursing again.
                    If userName = "" AndAlso _SysInfoUser <> "" Then
                        Return GetSysInfoXML(resultXML, _SysInfoUser, _SysInfoPassword)
                    Else
                        AddToLog("ВНИМАНИЕ! Не удалось проверить работоспособность системы Кодекс/Техэксперт из-за установленной авторизации на виртуальном каталоге sysinfo. Для того чтобы эта ошибка не повторялась, проделайте следующие действия:" & vbNewLine &
                                 "- зайдите на страницу администрирования системы: " & _Settings.KServerURL & "/admin;" & vbNewLine &
                                 "- перейдите по ссылке «Каталоги»;" & vbNewLine &
                                 "- выберите каталог /sysinfo/;" & vbNewLine &
                                 "- нажмите кнопку «Ограничения по IP»;" & vbNewLine &
                                 "- нажмите кнопку «Добавить»;" & vbNewLine &
                                 "- в поле «IP» введите: 127.0.0.1 (если утилита запускается на компьютере с Кодекс-Сервером), либо укажите ip-адрес того компьютера, на котором запускается утилита;" & vbNewLine &
                                 "- в поле «Доступ» выберите «Не требуется пароль»;" & vbNewLine &
                                 "- завершив ввод, нажмите кнопку «Установить».", True, True, True)
                        Throw New Exception("Не удалось сформировать (авторизация)")
                    End If
                End If
            End If
            ' This is reached for every WebException other than connection failure and 401/403,
            ' such as timeouts or other HTTP codes. The message is returned rather than thrown.
            Return ex.Message
        Catch ex As Exception
            Return ex.Message
        End Try
        ' This is reached only after the body was read into resultXML. The empty string is the
        ' success signal.
        Return ""
    End Function 'GetSysInfoXML

    ''' <summary>
    ''' Mirrors GetSysInfoXML, but it never throws for connection or authorization failures. Every
    ''' path returns "", so success or failure must be read from pkState: Html is filled on success,
    ''' and HtmlErr holds a short error text otherwise. The 401/403 retry with the sysinfo account
    ''' happens at most once for the same reason as in the XML variant.
    ''' </summary>
    Private Function GetSysInfoHTML(ByRef pkState As PKState, Optional userName As String = "", Optional password As String = "") As String
        Try
            Dim method As String = "sysinfo/si_save_request?type=html"
            Dim request As HttpWebRequest = NewRequest(CombineUri(_Settings.KServerURL, method), 0, userName, password, False, 1800000)
            request.CookieContainer = _cookiesKS
            Using response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream, UTF8)
                    pkState.Html = reader.ReadToEnd()
                End Using 'reader As StreamReader
            End Using 'response As HttpWebResponse
        Catch ex As WebException
            ' Unlike the XML variant, nothing is logged here. Only the short status text is stored
            ' for the caller.
            If ex.Status = WebExceptionStatus.ConnectFailure Then
                pkState.HtmlErr = "Не удалось сформировать (ИС недоступна)"
                Return ""
            ElseIf ex.Status = WebExceptionStatus.ProtocolError Then
                If DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Unauthorized OrElse
                   DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Forbidden Then
                    If userName = "" AndAlso _SysInfoUser <> "" Then
                        Return GetSysInfoHTML(pkState, _SysInfoUser, _SysInfoPassword)
                    Else
                        pkState.HtmlErr = "Не удалось сформировать (авторизация)"
                        Return ""
                    End If
                End If
            End If
            ' This covers WebException statuses and HTTP codes not handled above. Their raw
            ' message becomes the error text.
            pkState.HtmlErr = ex.Message
        Catch ex As Exception
            pkState.HtmlErr = ex.Message
        End Try
        Return ""
    End Function 'GetSysInfoHTML

    ''' <summary>
    ''' Sends the zipped report in ms together with login and password form fields, and returns a
    ''' short status or the server's raw reply. The stream is disposed here after being written, so
    ''' the caller must not use ms afterwards. Request and response failures are not caught and
    ''' propagate to the caller. The 900,000 ms timeout is 15 minutes.
    ''' </summary>
    Private Function UploadToASRP(ms As MemoryStream, asru As String, asrp As String) As String
        Dim res As String = ""
        ' The "N" format gives 32 hex digits with no dashes, so the boundary cannot occur by
        ' chance in the form fields.
        Dim boundary As String = String.Format("{0:N}", Guid.NewGuid())
        Dim request As HttpWebRequest = NewRequest("https://reports.example/?module=uploadReports&action=uploadFiles", 0, "", "", True, 900000)
        request.Method = "POST"
        request.Referer = "https://reports.example/?module=uploadReports"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.KeepAlive = True

        ' The Content-Type header carries the bare boundary. Each part delimiter in the body is
        ' that boundary prefixed with "--", and the closing delimiter adds a trailing "--".
        boundary = "--" & boundary
        Dim bodyStart As New StringBuilder
        bodyStart.AppendLine(boundary)
        bodyStart.AppendLine("Content-Disposition: form-data; name='login'")
        bodyStart.AppendLine()
        bodyStart.AppendLine(asru)
        bodyStart.AppendLine(boundary)
        bodyStart.AppendLine("Content-Disposition: form-data; name='password'")
        bodyStart.AppendLine()
        bodyStart.AppendLine(asrp)
        bodyStart.AppendLine(boundary)
        bodyStart.AppendLine("Content-Disposition: form-data; name='specialistId'")
        bodyStart.AppendLine()
        bodyStart.AppendLine("undefined")
        bodyStart.AppendLine(boundary)
        bodyStart.AppendLine("Content-Disposition: form-data; name='reports[]'; filename='report'")
        bodyStart.AppendLine("Content-Type: application/x-zip-compressed")
        ' The empty line ends the file part's headers. The zip bytes follow directly after it in
        ' the request stream.
        bodyStart.AppendLine()
        Using stream As Stream = request.GetRequestStream
            ' The header text is encoded once for the bytes and again for the count. Both agree,
            ' so the whole prologue is written, including any non-ASCII characters in the login or
            ' password.
            stream.Write(UTF8.GetBytes(bodyStart.ToString), 0, UTF8.GetByteCount(bodyStart.ToString))
            ms.WriteTo(stream)
            ms.Dispose()
            ' The newline first ends the binary content line, then the closing delimiter
            ' terminates the multipart body.
            Dim footer As Byte() = UTF8.GetBytes(Environment.NewLine & boundary & "--" & Environment.NewLine)
            stream.Write(footer, 0, footer.Length)
        End Using
        Using response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)
            Using reader As New StreamReader(response.GetResponseStream(), UTF8)
                res = reader.ReadToEnd()
                Try
                    ' The reply is expected to be a JSON array of result objects. Any parse error,
                    ' or First on an empty list, lands in the empty Catch, which leaves res as the
                    ' raw response text.
                    Dim rez As List(Of SysInfoUploadResult) = DirectCast(JSON_DeserializeToObject(res, GetType(List(Of SysInfoUploadResult))), List(Of SysInfoUploadResult))
                    If Not IsNothing(rez) AndAlso
                       Not IsNothing(rez.First) AndAlso
                       Not IsNothing(rez.First.Info) AndAlso
                       Not String.IsNullOrWhiteSpace(rez.First.Info) Then
                        ' A reply whose first Info starts with the "report sent" phrase is reduced
                        ' to just that phrase. Any other non-blank Info is returned whole.
                        If rez.First.Info.StartsWith("Отчёт отправлен") Then
                            res = "Отчёт отправлен"
                        Else
                            res = rez.First.Info
                        End If
                    End If
                Catch ex As Exception
                End Try
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Posts the zip as a single file part named report_&lt;regNumber&gt;.zip to the address orsh,
    ''' passing orsu and orsp to NewRequest as credentials. The raw response body is returned.
    ''' Unlike UploadToASRP, ms is left open for the caller, and network errors propagate.
    ''' </summary>
    Private Function UploadToORS(ms As MemoryStream, orsh As String, orsu As String, orsp As String, regNumber As String) As String
        Dim res As String = ""
        Dim boundary As String = String.Format("{0:N}", Guid.NewGuid())
        Dim request As HttpWebRequest = NewRequest(orsh, 0, orsu, orsp, True, 900000)
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.KeepAlive = True

        boundary = "--" & boundary
        Dim bodyStart As New StringBuilder
        bodyStart.AppendLine(boundary)
        bodyStart.AppendLine($"Content-Disposition: form-data; name=file; filename=report_{regNumber}.zip")
        bodyStart.AppendLine("Content-Type: application/x-zip-compressed")
        bodyStart.AppendLine()
        Using stream As Stream = request.GetRequestStream
            stream.Write(UTF8.GetBytes(bodyStart.ToString), 0, UTF8.GetByteCount(bodyStart.ToString))
            ms.WriteTo(stream)
            Dim footer As Byte() = UTF8.GetBytes(Environment.NewLine & boundary & "--" & Environment.NewLine)
            stream.Write(footer, 0, footer.Length)
        End Using
        Using response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)
            Using reader As New StreamReader(response.GetResponseStream(), UTF8)
                res = reader.ReadToEnd()
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Posts an id form field followed by the zip as a file part, and returns the raw response
    ''' body. The caller's stream stays open, and exceptions are not caught. The file part's
    ''' filename is the "--"-prefixed boundary string.
    ''' </summary>
    Private Function UploadFile(ms As MemoryStream, host As String, userName As String, password As String, id As String) As String
        Dim res As String = ""
        Dim boundary As String = String.Format("{0:N}", Guid.NewGuid())
        Dim request As HttpWebRequest = NewRequest(host, 0, userName, password, True, 900000)
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.KeepAlive = True

        boundary = "--" & boundary
        Dim bodyStart As New StringBuilder
        bodyStart.AppendLine(boundary)
        bodyStart.AppendLine($"Content-Disposition: form-data; name=id")
        bodyStart.AppendLine()
        bodyStart.AppendLine(id)
        bodyStart.AppendLine(boundary)
        bodyStart.AppendLine($"Content-Disposition: form-data; name=file; filename={boundary}")
        bodyStart.AppendLine("Content-Type: application/x-zip-compressed")
        bodyStart.AppendLine()
        Using stream As Stream = request.GetRequestStream
            stream.Write(UTF8.GetBytes(bodyStart.ToString), 0, UTF8.GetByteCount(bodyStart.ToString))
            ms.WriteTo(stream)
            Dim footer As Byte() = UTF8.GetBytes(Environment.NewLine & boundary & "--" & Environment.NewLine)
            stream.Write(footer, 0, footer.Length)
        End Using
        Using response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)
            Using reader As New StreamReader(response.GetResponseStream(), UTF8)
                res = reader.ReadToEnd()
            End Using
        End Using
        Return res
    End Function

#End Region 'SysInfo

#Region "Обработка исключений"

    ''' <summary>
    ''' Waits in one-second steps. A value of zero or less returns at once.
    ''' </summary>
    Private Sub Sleep(seconds As Integer)
        For i As Integer = 1 To seconds
            Thread.Sleep(1000)
        Next 'i As Integer = 1 To seconds
    End Sub 'Sleep

    ''' <summary>
    ''' Maps a consecutive-failure count to a wait in seconds: 2 gives 10, 3 gives 60, and anything
    ''' else gives 300. ReDownload uses it for counts 2 to 4, and ChangeDBServer uses it for counts
    ''' 2 to 8.
    ''' </summary>
    Private Function GetDelay(counter As Byte) As Integer
        Select Case counter
            Case 2
                Return 10
            Case 3
                Return 60
            Case Else
                Return 5 * 60
        End Select
    End Function 'GetDelay

    ''' <summary>
    ''' Starts both stopwatches without resetting them, so elapsed time adds up over every attempt.
    ''' Download calls DownloadStopped on each exit before any retry wait, so sleeps are not counted
    ''' in the speed.
    ''' </summary>
    Friend Sub DownloadStarted()
        _durationFileDownload.Start()
        _durationAllDownload.Start()
    End Sub 'DownloadStarted

    Friend Sub DownloadStopped()
        _durationFileDownload.Stop()
        _durationAllDownload.Stop()
    End Sub 'DownloadStopped

    ''' <summary>
    ''' Downloads one volume into destPath, resuming from the current file length. The download is
    ''' complete once the file length reaches tom.FileSource. On a recoverable error it hands off to
    ''' ReDownload, which calls this method again. A range the server refuses, too many disconnects,
    ''' or a failed server switch end the run with OperationCanceledException. Unlisted errors are
    ''' rethrown.
    ''' </summary>
    Friend Sub Download(tom As DatabaseVolume, destPath As String, isDB As Boolean)
        Dim localLen As Long = 0, downloadedBytes As Long = 0

        Try
            If File.Exists(destPath) Then
                localLen = (New FileInfo(destPath)).Length
            End If 'File.Exists(destPath)

            DownloadStarted()
            ' The local length is passed to NewRequest as the start offset. The 100,000 ms timeout
            ' allows 100 seconds per request.
            Using response As HttpWebResponse = DirectCast(NewRequest(CombineUri(_URIBase, tom.FileName), localLen, _UserNameToBase, _PasswordToBase, True, 100000).GetResponse, HttpWebResponse)
                ' A server that ignores the range sends the whole file, which then replaces the
                ' partial one.
                If response.StatusCode <> HttpStatusCode.PartialContent Then localLen = 0
                Dim bytesRead As Integer = 0
                ' VB array bounds are inclusive, so the buffer holds _bufferSize + 1 bytes. Each
                ' Read may fill all of them.
                Dim buffer As Byte() = New Byte(_bufferSize) {}
                Dim flMode As FileMode
                If _isGUI Then
                    GUIUpdate(New ProgressData With {.ProgressAmount = 0, .ProgressFileName = tom.FileName, .ProgressState = "Coping", .ResidueBytes = _totalBytes - _totalDownloaded})
                End If
                Using body As Stream = response.GetResponseStream
                    bytesRead = body.Read(buffer, 0, buffer.Length)
                    ' An empty first read counts as a zero-progress attempt, so it advances the
                    ' consecutive-failure count in ReDownload.
                    If bytesRead <= 0 Then
                        DownloadStopped()
                        response.Close()
                        ReDownload(0, "NullData", tom, destPath, isDB)
                        Exit Sub
                    End If 'bytesRead <= 0

                    If isDB Then
                        Dim un As String
                        Dim ftUN As String

                        ' The header check runs only on a fresh file, before any file is opened,
                        ' and only until one volume has passed it. Once IsValidDB is set, later
                        ' attempts and appended parts skip it.
                        If localLen = 0 AndAlso Not _connCtrl.IsValidDB Then
                            ftUN = Encoding.ASCII.GetString(buffer)
                            If ftUN.StartsWith("DB") Then
                                ' The update number is read little-endian from bytes 33 and 34.
                                ' For example, byte 33 = 16 and byte 34 = 2 give 2 * 256 + 16 =
                                ' 528, which is compared as text with tom.UpdateName.
                                un = CType(buffer(34) * 256 + buffer(33), String)
                                If un <> tom.UpdateName Then
                                    ' On a mismatch it returns without writing any file and
                                    ' without retrying. The error flags are set for the caller to
                                    ' see.
                                    _hasError = True : _notError = False
                                    AddToLog($"{tom.FileName} > файл на сервере (обн. № {un}) не соответствует требуемому (обн. № {tom.UpdateName}).", True, True, True)
                                    DownloadStopped()
                                    Exit Sub
                                Else 'un != tom.UpdateName
                                    _connCtrl.IsValidDB = True
                                End If 'un != tom.UpdateName
                            Else 'ftUN.StartsWith("DB")
                                AddToLog($"При запросе файла {tom.FileName} получено несоответствующее содержимое, возможно, это связано с тем, что доступ к раздающему обновление серверу запрещён посредником (например, прокси-сервером).", True, True, True)
                                ' Content that does not start with "DB" is treated as a connection
                                ' failure. The WebException handler below then sends it to
                                ' ReDownload with "ConnectFailure", which switches servers.
                                Throw New WebException("", WebExceptionStatus.ConnectFailure)
                            End If 'ftUN.StartsWith("DB")
                        End If 'localLen = 0 AndAlso Not _connCtrl.IsValidDB
                    End If 'isDB

                    ' Append happens only when a partial file exists and the server honoured the
                    ' range. Otherwise Create truncates the file, because the response holds the
                    ' whole volume.
                    flMode = If(localLen > 0, FileMode.Append, FileMode.Create)
                    Using fs As New FileStream(destPath, flMode, FileAccess.Write, FileShare.ReadWrite)
                        Dim s As Decimal 'Скорость в байтах за секунду,
                        Dim residueBytes As Long 'остатки недокачанных байтов.
                        Dim t As Decimal 'Скорость в Мбит/с.
                        While bytesRead > 0
                            ' Cancellation is checked before each block is written. The
                            ' OperationCanceledException it throws is not caught by either handler
                            ' here, so it leaves Download and any enclosing retries.
                            _token.Token.ThrowIfCancellationRequested()
                            fs.Write(buffer, 0, bytesRead)
                            downloadedBytes += bytesRead
                            With _connCtrl
                                .BytesAllAttempts += bytesRead
                                _totalDownloaded += bytesRead
                                residueBytes = _totalBytes - _totalDownloaded

                                If _durationFileDownload.Elapsed.TotalSeconds > 0 Then
                                    ' Speed is taken over all attempts for this file. For example,
                                    ' 5,242,880 bytes in 4 s gives s = 1,310,720 B/s, which is 10
                                    ' Mbit/s after the next steps. With 131,072,000 bytes left,
                                    ' the remaining time is 100 s, shown as 00:01:40.
                                    s = CDec(.BytesAllAttempts / _durationFileDownload.Elapsed.TotalSeconds)
                                    _residueTime = TimeSpan.FromSeconds(CDbl(Math.Round(residueBytes / s, 0))).ToString()
                                    t = Math.Round(s / 1024 / 1024 * 8, 1)
                                End If

                                If _isGUI Then
                                    ' Progress counts the resumed offset plus this attempt's bytes
                                    ' against the volume size, so a resume starts near its earlier
                                    ' percentage rather than at zero.
                                    GUIUpdate(New ProgressData With {.ProgressAmount = CInt((localLen + downloadedBytes) / CDbl(tom.FileSource) * 100), .ProgressFileName = tom.FileName, .ProgressState = "Coping", .Speed = t, .ResidueBytes = residueBytes, .ResidueTime = _residueTime})
                                End If

                                ' The flag is set before sending, so the speed report goes out at
                                ' most once per run after about 51 MB, even if sending fails. The
                                ' average is in KB per second over all downloads.
                                If _totalDownloaded > 51200000 AndAlso Not _isReportedSpeed Then
                                    _isReportedSpeed = True
                                    Try
                                        Using wc As New System.Net.WebClient
                                            wc.Proxy = _proxy
                                            wc.Encoding = UTF8
                                            Dim value As New Collections.Specialized.NameValueCollection()
                                            value.Add("client", _strGUID)
                                            value.Add("averageSpeed", Math.Round(_totalDownloaded / 1024 / _durationAllDownload.Elapsed.TotalSeconds))
                                            value.Add("len", Math.Round(_totalDownloaded / 1024))
                                            value.Add("residue", Math.Round(residueBytes / 1024))
                                            value.Add("residueTime", _residueTime)
                                            wc.UploadValuesAsync(New Uri($"{_Settings.URL}/Client/Report"), value)
                                        End Using
                                    Catch ex As Exception
                                    End Try
                                    AddToLog($"Примерное время скачивания {_residueTime} на скорости {t} Мбит/сек.", True, True, True)
                                End If
                            End With

                            bytesRead = body.Read(buffer, 0, buffer.Length)
                        End While
                    End Using 'fs
                End Using 'body As Stream = response.GetResponseStream
            End Using

            DownloadStopped()

            ' A file still shorter than the volume size means the stream ended without an error.
            ' That case goes back to ReDownload like a dropped connection.
            If (New FileInfo(destPath)).Length >= CDbl(tom.FileSource) Then
                ' The file's timestamp is set from tom.DownloadMirror, which marks it as matching
                ' that server copy.
                File.SetLastWriteTime(destPath, CDate(tom.DownloadMirror))
                If _connCtrl.DisconnectTotal > 0 Then _connCtrl.Msg = $" Восстановлены разрывы соединения: {_connCtrl.GetDisconnects()}."

                Dim rstmsg As String = ""
                ' Equality means the whole size arrived across this file's attempts without
                ' counting a resumed part twice. Otherwise the message reports the bytes fetched
                ' out of the total.
                If CDbl(tom.FileSource) = _connCtrl.BytesAllAttempts Then
                    rstmsg = $"{tom.FileName} > загружен новый ({Math.Round(_connCtrl.BytesAllAttempts / 1024).ToString("N0")} КБ) - {Math.Round(_connCtrl.BytesAllAttempts / 1024 / 1024 * 8 / _durationFileDownload.Elapsed.TotalSeconds, 1)} Мбит/с.{_connCtrl.Msg}"
                Else 'CDbl(tom.FileSource) = _connCtrl.BytesAllAttempts
                    rstmsg = $"{tom.FileName} > загружен новый (докачано {Math.Round(_connCtrl.BytesAllAttempts / 1024).ToString("N0")} КБ из {Math.Round(CDbl(tom.FileSource) / 1024).ToString("N0")} КБ) - {Math.Round(_connCtrl.BytesAllAttempts / 1024 / 1024 * 8 / _durationFileDownload.Elapsed.TotalSeconds, 1)} Мбит/с.{_connCtrl.Msg}"
                End If 'CDbl(tom.FileSource) = _connCtrl.BytesAllAttempts
                ' A file longer than the expected size can result from appending after a partial
                ' copy. The log then advises an integrity check.
                If (New FileInfo(destPath)).Length > CDbl(tom.FileSource) Then rstmsg &= " Внимание! Возможно, файл повреждён, рекомендуем проверить целостность БД."

                AddToLog(rstmsg, True, True, True)
                AddToLog($"Осталось скачивать {_residueTime}.", True, False, False)
            Else 'Length >= CDbl(tom.FileSource)
                ReDownload(downloadedBytes, "NullData", tom, destPath, isDB)
                Exit Sub
            End If 'Length >= CDbl(tom.FileSource)
        Catch ex As IOException
            DownloadStopped()
            ' The message is compared in both English and Russian because the runtime localizes
            ' the exception text.
            If ex.Message.StartsWith("The response ended prematurely") OrElse ex.Message.StartsWith("Ответ закончился преждевременно") Then
                AddToLog($"Восстановление после ошибки: ResponseEndedPrematurely.", True, True, True)
                ReDownload(downloadedBytes, "ResponseEndedPrematurely", tom, destPath, isDB)
            ElseIf Not IsNothing(ex.InnerException) AndAlso TypeOf ex.InnerException Is System.Net.Sockets.SocketException Then
                Dim sex As System.Net.Sockets.SocketException = CType(ex.InnerException, System.Net.Sockets.SocketException)
                ' 10054 and 10053 are the Windows socket codes for reset and aborted connections.
                ' 104 and 110 are the Linux errno values for connection reset and timeout.
                If sex.ErrorCode = 10054 Then ' An existing connection was forcibly closed by the remote host
                    ReDownload(downloadedBytes, "ConnectionReset", tom, destPath, isDB)
                ElseIf sex.ErrorCode = 10053 Then ' An established connection was aborted by the software in your host machine
                    ReDownload(downloadedBytes, "ConnectionReset", tom, destPath, isDB)
                ElseIf sex.ErrorCode = 104 Then
                    ReDownload(downloadedBytes, "ConnectionReset104", tom, destPath, isDB)
                ElseIf sex.ErrorCode = 110 Then
                    ReDownload(downloadedBytes, "ConnectionTimedOut", tom, destPath, isDB)
                Else
                    AddToLog($"SocketException error code: {sex.ErrorCode}.", True, True, True)
                    Throw
                End If
            Else
                Throw
            End If
        Catch ex As WebException
            DownloadStopped()
            If ex.Status = WebExceptionStatus.ConnectFailure Then
                ReDownload(downloadedBytes, "ConnectFailure", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.ConnectionClosed Then
                ReDownload(downloadedBytes, "ConnectionClosed", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.KeepAliveFailure Then
                ReDownload(downloadedBytes, "KeepAliveFailure", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.ReceiveFailure Then
                ReDownload(downloadedBytes, "ReceiveFailure", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.RequestCanceled Then
                ReDownload(downloadedBytes, "RequestCanceled", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.SendFailure Then
                ReDownload(downloadedBytes, "SendFailure", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.Timeout Then
                ReDownload(downloadedBytes, "Timeout", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.NameResolutionFailure Then
                ReDownload(downloadedBytes, "NameResolutionFailure", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso
                DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.InternalServerError Then
                ReDownload(downloadedBytes, "InternalServerError", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso
                DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.BadGateway Then
                ReDownload(downloadedBytes, "BadGateway", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso
                DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.GatewayTimeout Then
                ReDownload(downloadedBytes, "GatewayTimeout", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso
                DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Unauthorized Then
                ReDownload(downloadedBytes, "Unauthorized", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso
                DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Forbidden Then
                ReDownload(downloadedBytes, "Forbidden", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso
                DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.ServiceUnavailable Then
                ReDownload(downloadedBytes, "ServiceUnavailable", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso
                DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.NotFound Then
                AddToLog($"{tom.FileName} > {ex.Message}", True, True, True)
                ReDownload(downloadedBytes, "NotFound", tom, destPath, isDB)
            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso
                DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.RequestedRangeNotSatisfiable Then
                ' A refused range is not retried. OperationCanceledException stops the whole chain
                ' of nested retries.
                Throw New OperationCanceledException($"{tom.FileName} > {ex.Message}")
            ElseIf ex.Message.Contains("No route to host") Then
                ReDownload(downloadedBytes, "NoRouteToHost", tom, destPath, isDB)
            Else
                Throw
            End If
        End Try
    End Sub 'Download

    ''' <summary>
    ''' Records the cause, applies the retry policy, then calls Download again with the same
    ''' arguments. Each retry nests one level deeper. After 250 disconnects for this file the chain
    ''' is aborted, which also limits the recursion depth.
    ''' </summary>
    Private Sub ReDownload(downloadedBytes As Long, why As String, tom As DatabaseVolume, destPath As String, isDB As Boolean)
        _connCtrl.AddDisconnect(why)
        _connCtrl.DisconnectTotal += 1
        If _connCtrl.DisconnectTotal > 250 Then
            Throw New OperationCanceledException($"Превышено допустимое количество разрывов соединения для одного файла: {_connCtrl.GetDisconnects()}.")
        ElseIf why = "ConnectFailure" OrElse why = "Unauthorized" OrElse why = "Forbidden" OrElse why = "ServiceUnavailable" OrElse why = "NotFound" OrElse why = "InternalServerError" OrElse why = "NoRouteToHost" Then
            ChangeDBServer()
        Else
            ' Any progress in the last attempt resets the streak. Only consecutive attempts that
            ' received nothing raise it.
            If downloadedBytes > 0 Then
                _connCtrl.NullTrySequentially = 0
            Else
                _connCtrl.NullTrySequentially += 1
            End If

            ' The first empty attempt retries at once. The second, third and fourth wait 10, 60
            ' and 300 seconds. The fifth switches servers, and ChangeDBServer resets the streak to
            ' 0.
            If _connCtrl.NullTrySequentially > 1 Then
                If _connCtrl.NullTrySequentially < 5 Then
                    AddToLog($"Неполадки с соединением ({why}), следующая попытка через {GetDelay(_connCtrl.NullTrySequentially)} секунд.", True, True, True)
                    Sleep(GetDelay(_connCtrl.NullTrySequentially))
                    AddToLog("Продолжаем.", True, True, True)
                Else 'NullTrySequentially < 5
                    ChangeDBServer()
                End If 'NullTrySequentially < 5
            End If 'NullTrySequentially > 1
        End If
        Download(tom, destPath, isDB)
    End Sub 'ReDownload

    ''' <summary>
    ''' Asks GetFileServer for another server, retrying failed lookups with growing waits. If
    ''' GetFileServer returns False, or the ninth attempt throws, the run is aborted with
    ''' OperationCanceledException. On success _URIBase is expected to point to the new server for
    ''' the next Download.
    ''' </summary>
    Private Sub ChangeDBServer()
        AddToLog($"Нет связи с сервером {_URIBase.TrimEnd("/"c, "d"c, "b"c)}, пробуем подключиться к другому.", True, True, True)
        ' The counter starts at 2, so the waits follow GetDelay: 10 s, 60 s, then 300 s. The
        ' attempts for counts 2 to 9 allow at most eight lookups.
        Dim disconnectsSequentially As Byte = 2
        _connCtrl.NullTrySequentially = 0
        Do
            Try
                If Not GetFileServer(False, True) Then Throw New OperationCanceledException("Нет связи ни с одним из раздающих обновление серверов.")
                Exit Do
            Catch ex1 As OperationCanceledException
                ' Cancellation is rethrown so that the ex2 handler below does not treat it as a
                ' retryable failure.
                Throw ex1
            Catch ex2 As Exception
                AddToLog($"Неполадки с соединением. {ex2.Message}", True, True, True)
                If disconnectsSequentially = 9 Then
                    Throw New OperationCanceledException("Связь отсутствует.")
                Else 'disconnectsSequentially != 9
                    AddToLog($"Следующая попытка через {GetDelay(disconnectsSequentially)} секунд.", True, True, True)
                    Sleep(GetDelay(disconnectsSequentially))
                    AddToLog("Продолжаем.", True, True, True)
                End If 'disconnectsSequentially = 9
            End Try
            disconnectsSequentially += 1
        Loop While disconnectsSequentially < 10
    End Sub 'ChangeDBServer

#End Region 'Обработка исключений

End Module
