Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' NoUpd is fixed at 0 and each later member takes the next value in declaration order (Moving 1
''' through NotEnoughSpace 6). SendNotify sends that number as "code", so reordering or inserting
''' members changes what the service receives.
''' </summary>
Module Program

    ''' <summary>
    ''' Итог работы, который передаётся сервису. NoUpd = 0: обновление ещё не выполнялось.
    ''' </summary>
    Friend Enum UpdateResult As Byte
        NoUpd = 0
        Moving
        Succsess
        Successful
        notAllDownloaded
        notMoving
        NotEnoughSpace
    End Enum

    ''' <summary>
    ''' Case-insensitive matching lets JSON_DeserializeToObject fill properties whatever the casing
    ''' of the JSON keys. JSON_SerializeToJson uses the same options instance.
    ''' </summary>
    Private ReadOnly _jsonOptions As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
    ''' <summary>
    ''' LoadSettings fills these from sysinfoUser and sysinfoPassword and leaves "" when those keys
    ''' are absent.
    ''' </summary>
    Friend _SysInfoUser, _SysInfoPassword As String

    Sub Main(args As String())
        ' The culture is switched before LoadSettings, so the CDate and CBool conversions there
        ' parse settings.ini and srvdata.ini with _ruCulture rather than the machine culture.
        _defaultCulture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = _ruCulture
        Thread.CurrentThread.CurrentUICulture = _ruCulture
        _appDirectory = AppContext.BaseDirectory
        _pathAppConfig = Path.Combine(_appDirectory, "settings.ini")
        _pathSrvData = Path.Combine(_appDirectory, "srvdata.ini")
        _logFile = Path.Combine(_appDirectory, "BranoMex.log")
        ' With redirected output, GUIUpdate prints nothing and AddToLog writes plain lines instead
        ' of overwriting the current console line.
        _isGUI = Not Console.IsOutputRedirected
        ' Setting e.Cancel keeps the process alive on Ctrl+C and cancels _token instead. Work that
        ' observes the token can then stop, and Main still logs the result and the duration.
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               _token.Cancel()
                                           End Sub
        ' Restart zeroes the stopwatch, so the duration logged at the end covers every mode and
        ' every exception path.
        _durationTotal.Restart()
        Dim isFailed As Boolean = False
        Try
            ' LoadSettings runs first so that LoopProtection and every mode see _Settings and
            ' _proxy. A missing required key throws OperationCanceledException, which is logged
            ' below without the _msgForError suffix.
            LoadSettings()
            LoopProtection()
            ' With no argument the mode is update. The argument is lower-cased, so "CHECK" also
            ' selects check.
            Select Case If(args.Length > 0, args(0).ToLower, "update")
                Case "update"
                    UpdateDB()
                Case "check"
                    CheckDB()
                Case "report"
                    ' HealthControl receives whatever these five variables hold after
                    ' GetReportAuth, together with NoUpd, because this mode performs no update.
                    Dim asru As String = "", asrp As String = "", orsh As String = "", orsu As String = "", orsp As String = ""
                    GetReportAuth(asru, asrp, orsh, orsu, orsp)
                    HealthControl(asru, asrp, UpdateResult.NoUpd, orsh, orsu, orsp)
                Case Else
                    Console.WriteLine("Использование: BranoMex [update|check|report]")
            End Select
        Catch ex As OperationCanceledException
            isFailed = True
            AddToLog(ex.Message, True, True, True)
        Catch ex As Exception
            isFailed = True
            AddToLog($"{DotToEnd(ex.Message)} {_msgForError}", True, True, True)
        End Try
        ' _resultMsg is logged once, whether or not an exception ended the run.
        If Not String.IsNullOrEmpty(_resultMsg) Then AddToLog(_resultMsg, True, True, True)
        ' The duration goes to the file and the console but not to _logSrv. For example, 1 h 2 min
        ' 5 s prints as 01:02:05.
        AddToLog($"Продолжительность работы: {_durationTotal.Elapsed:hh\:mm\:ss}.", True, True, False)
        ' The exit code is 1 if an exception reached Main or _hasError was set during the run, and
        ' 0 otherwise.
        Environment.ExitCode = If(isFailed OrElse _hasError, 1, 0)
    End Sub

    ''' <summary>
    ''' Чтение settings.ini и srvdata.ini, настройка прокси.
    ''' </summary>
    Private Sub LoadSettings()
        Dim ini As Dictionary(Of String, String) = GetIniDictionary(_pathAppConfig)
        ' Only these three keys are mandatory. For example, a missing url aborts with "url: "
        ' followed by Constants.RequiredField, and every other key falls back to "" through the
        ' value lambda.
        For Each key As String In {"url", "regNumber", "pathToBase"}
            If Not ini.ContainsKey(key) Then Throw New OperationCanceledException($"{key}: {Constants.RequiredField}")
        Next
        Dim value = Function(key As String) If(ini.ContainsKey(key), ini(key), "")
        With _Settings
            .URL = value("url")
            .RegNumber = value("regNumber")
            .PathToPK = value("pathToPK")
            .PathToBase = value("pathToBase")
            .PathToOperup = value("pathToOperup")
            .PathToUpdate = value("pathToUpdate")
            ' Boolean keys are False when absent or empty. Otherwise CBool converts the text, so
            ' "True" or "1" work, and any other text throws InvalidCastException, which ends the
            ' run through Main's general handler.
            .IsTemp = value("isTemp") <> "" AndAlso CBool(value("isTemp"))
            .PathToTemp = value("pathToTemp")
            .IgnoreAnnualUpd = value("ignoreAnnualUpd") <> "" AndAlso CBool(value("ignoreAnnualUpd"))
            .CleanBaseFolder = value("cleanBaseFolder") <> "" AndAlso CBool(value("cleanBaseFolder"))
            .StopAllServers = value("stopAllServers") <> "" AndAlso CBool(value("stopAllServers"))
            .KServerURL = value("kServerURL")
            ' An explicit kServerURL wins. Only when it is empty and pathToPK is set is the
            ' address derived from the pathToPK folder by GetKServerURL.
            If .KServerURL = "" AndAlso .PathToPK <> "" Then .KServerURL = GetKServerURL(.PathToPK)
            _KServerPass = value("kServerPass")
            _SysInfoUser = value("sysinfoUser")
            _SysInfoPassword = value("sysinfoPassword")
            .ProxyAuto = value("proxyAuto") <> "" AndAlso CBool(value("proxyAuto"))
            .ProxyServer = value("proxyServer")
            .ProxyUser = value("proxyUser")
            .ProxyPassword = value("proxyPassword")
        End With
        ' srvdata.ini keys that are absent leave the matching _Settings values untouched. CByte
        ' throws for useCount above 255, and CDate throws for text the current culture cannot
        ' parse.
        Dim srv As Dictionary(Of String, String) = GetIniDictionary(_pathSrvData)
        If srv.ContainsKey("useDate") Then _Settings.UseDate = CDate(srv("useDate"))
        If srv.ContainsKey("useCount") Then _Settings.UseCount = CByte(srv("useCount"))
        If srv.ContainsKey("siDate") Then _Settings.SiDate = CDate(srv("siDate"))
        ' An explicit proxyServer takes precedence over proxyAuto. When neither is set, this
        ' method does not assign _proxy.
        If _Settings.ProxyServer <> "" Then
            _proxy = New WebProxy(_Settings.ProxyServer)
            If Not String.IsNullOrEmpty(_Settings.ProxyUser) Then _proxy.Credentials = New NetworkCredential(_Settings.ProxyUser, _Settings.ProxyPassword)
        ElseIf _Settings.ProxyAuto Then
            ' The system proxy is resolved once, for the service URL only. The resulting fixed
            ' WebProxy is then reused for every later request that uses _proxy, including
            ' file-server downloads through NewRequest.
            _proxy = New WebProxy(WebRequest.GetSystemWebProxy().GetProxy(New Uri(_Settings.URL)))
        End If
    End Sub

    ''' <summary>
    ''' The lock serialises writers from parallel tasks, such as the kserver checks started by
    ''' CyledexStop_withTryCatch. The timestamp goes only into the file and _logSrv. On the console,
    ''' vbCr plus padding to 79 columns overwrites a progress line left by GUIUpdate.
    ''' </summary>
    Friend Sub AddToLog(text As String, toFile As Boolean, toConsole As Boolean, toServer As Boolean)
        SyncLock _objLock
            Dim line As String = $"{Date.Now:dd.MM.yyyy HH:mm:ss} {text}"
            If toFile Then File.AppendAllText(_logFile, line & Environment.NewLine)
            If toConsole Then Console.WriteLine(If(_isGUI, vbCr & text.PadRight(79), text))
            ' _logSrv keeps growing for the whole run; SendDetail uploads its full contents.
            If toServer Then _logSrv &= line & Environment.NewLine
        End SyncLock
    End Sub

    ''' <summary>
    ''' The line is written without a newline, so the next GUIUpdate or AddToLog overwrites it.
    ''' Padding to 79 columns erases longer earlier text. With a file name, the output looks like
    ''' "vol.bin: 40%, 12 Мбит/с, осталось …" instead of ProgressState.
    ''' </summary>
    Friend Sub GUIUpdate(progress As ProgressData)
        If Not _isGUI Then Exit Sub
        Dim text As String = progress.ProgressState
        If Not String.IsNullOrEmpty(progress.ProgressFileName) Then
            text = $"{progress.ProgressFileName}: {progress.ProgressAmount}%, {progress.Speed} Мбит/с, осталось {progress.ResidueTime}"
        End If
        Console.Write(vbCr & text.PadRight(79))
    End Sub

    ''' <summary>
    ''' Only rooted paths that do not start with two slashes count as local. For example,
    ''' "/opt/base" is true, while "//srv/share", "\\srv\share" and the relative "base" are false.
    ''' </summary>
    Friend Function IsLocalPath(path As String) As Boolean
        Return IO.Path.IsPathRooted(path) AndAlso Not path.StartsWith("\\") AndAlso Not path.StartsWith("//")
    End Function

    ''' <summary>
    ''' Перевод Кодекс-Серверов в режим тех. обслуживания; ошибки только записываются в журнал.
    ''' </summary>
    Friend Sub CyledexStop_withTryCatch()
        ' Each kserver check runs on its own task. WaitAll returns only after all tasks finish; if
        ' any task threw, it raises an AggregateException, whose message is logged here instead of
        ' propagating.
        Try
            Dim tasks As New List(Of Task)
            If Not String.IsNullOrWhiteSpace(_Settings.KServerURL) Then tasks.Add(Task.Factory.StartNew(Sub() KServerCheckAndStop(_Settings.KServerURL)))
            If _Settings.StopAllServers Then
                ' Passing True excludes the port of KServerURL, so the main server already queued
                ' above is not checked twice.
                For Each listener In GetKServerPorts(True)
                    ' Each iteration's listener is a fresh variable, so every lambda targets its
                    ' own port.
                    tasks.Add(Task.Factory.StartNew(Sub() KServerCheckAndStop($"http://127.0.0.1:{listener.Port}")))
                Next
            End If
            Task.WaitAll(tasks.ToArray)
        Catch ex As Exception
            AddToLog(ex.Message, True, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Порты, которые слушают процессы kserver (по выводу ss -ltnpH).
    ''' </summary>
    Friend Function GetKServerPorts(exceptMain As Boolean) As List(Of Netstat)
        Dim result As New List(Of Netstat)
        Dim mainPort As String = If(String.IsNullOrWhiteSpace(_Settings.KServerURL), "", New Uri(_Settings.KServerURL).Port.ToString)
        Dim output As String
        ' ss -ltnpH lists listening TCP sockets with numeric ports and owning processes, without a
        ' header line. The output is read fully before WaitForExit so the pipe cannot fill and
        ' block.
        Using proc As Process = Process.Start(New ProcessStartInfo("ss", "-ltnpH") With {.RedirectStandardOutput = True, .UseShellExecute = False})
            output = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
        End Using
        For Each m As Match In Regex.Matches(output, "^\S+\s+\d+\s+\d+\s+\S*:(\d+)\s+\S+\s+users:\(\(""kserver"",pid=(\d+)", RegexOptions.Multiline)
            Dim port As String = m.Groups(1).Value
            ' A port listened on for both IPv4 and IPv6 appears twice in ss output but is kept
            ' once.
            If (exceptMain AndAlso port = mainPort) OrElse result.Exists(Function(n) n.Port = port) Then Continue For
            result.Add(New Netstat With {.Port = port, .ProcessId = m.Groups(2).Value})
        Next
        Return result
    End Function

    Friend Function CombineUri(baseUri As String, relativeUri As String) As String
        Return baseUri.TrimEnd("/"c) & "/" & relativeUri.TrimStart("/"c)
    End Function

    Friend Function ParseUri(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        value = value.Trim
        If Not value.Contains("://") Then value = "http://" & value
        Return value.TrimEnd("/"c)
    End Function

    Friend Function DotToEnd(text As String) As String
        Return If(text.EndsWith("."), text, text & ".")
    End Function

    ''' <summary>
    ''' The timeout applies to the connection and to each read or write. A positive from adds a
    ''' Range header "bytes=from-" to resume a download, while 0 requests the whole file. With
    ''' useProxy False, Proxy is set to Nothing, which bypasses the system proxy as well.
    ''' </summary>
    Friend Function NewRequest(url As String, from As Long, userName As String, password As String, useProxy As Boolean, timeout As Integer) As HttpWebRequest
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
        request.Timeout = timeout
        request.ReadWriteTimeout = timeout
        If from > 0 Then request.AddRange(from)
        If Not String.IsNullOrEmpty(userName) Then request.Credentials = New NetworkCredential(userName, password)
        request.Proxy = If(useProxy, _proxy, Nothing)
        Return request
    End Function

    Friend Function JSON_DeserializeToObject(json As String, type As Type) As Object
        ' Returns Nothing for the JSON literal null and throws JsonException for malformed text.
        Return JsonSerializer.Deserialize(json, type, _jsonOptions)
    End Function

    Friend Function JSON_SerializeToJson(obj As Object) As String
        ' Serialisation uses the runtime type, so properties of a derived type are written. A
        ' Nothing argument throws at obj.GetType.
        Return JsonSerializer.Serialize(obj, obj.GetType, _jsonOptions)
    End Function

    ''' <summary>
    ''' Номер обновления из заголовка тома: байт 34 * 256 + байт 33; "" для файла, который не начинается с "DB".
    ''' </summary>
    Friend Function GetUpdateNumber(path As String) As String
        Dim header As Byte()
        ' FileShare.ReadWrite lets the header be read while another process has the volume open
        ' for writing.
        Using reader As New BinaryReader(New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            header = reader.ReadBytes(35)
        End Using
        If header.Length < 35 OrElse Encoding.ASCII.GetString(header, 0, 2) <> "DB" Then Return ""
        ' Bytes 33 and 34 form a little-endian 16-bit number. For example, 0x10 at 33 and 0x02 at
        ' 34 give 2 * 256 + 16 = 528. The multiplication widens to Integer, so the maximum 65535
        ' does not overflow.
        Return CStr(header(34) * 256 + header(33))
    End Function

    Friend Function GetMD5(path As String) As String
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ' The hash is 32 upper-case hexadecimal characters.
            Return Convert.ToHexString(MD5.HashData(stream))
        End Using
    End Function

    Friend Function GetAttachFileName(contentDisposition As String) As String
        Dim header As ContentDispositionHeaderValue = Nothing
        ' FileNameStar, the decoded filename* parameter, is preferred over filename. Quotes and
        ' the extension are dropped, so attachment; filename="update.reg" gives "update". An
        ' unparsable header or one without a name gives "".
        If Not ContentDispositionHeaderValue.TryParse(contentDisposition, header) Then Return ""
        Dim name As String = If(header.FileNameStar, header.FileName)
        If String.IsNullOrWhiteSpace(name) Then Return ""
        Return Path.GetFileNameWithoutExtension(name.Trim(""""c))
    End Function

    Friend Function GetExcludeList() As List(Of String)
        Dim pathToList As String = Path.Combine(_appDirectory, "exclude.txt")
        If Not File.Exists(pathToList) Then Return New List(Of String)
        ' exclude.txt is read from the application folder. Lines are trimmed, blank ones dropped
        ' and duplicates kept; a missing file gives an empty list.
        Return File.ReadAllLines(pathToList).Select(Function(l) l.Trim).Where(Function(l) l <> "").ToList
    End Function

    ''' <summary>
    ''' Запись состава комплекта (заголовок products) в compound.json в папке ПК.
    ''' </summary>
    Friend Sub Add_compound(productsJSON As String)
        Try
            ' Blank, null or empty input leaves an existing compound.json untouched. Any failure,
            ' including malformed JSON, is only logged as a warning.
            If String.IsNullOrWhiteSpace(productsJSON) Then Exit Sub
            Dim products As List(Of Product) = JSON_DeserializeToObject(productsJSON, GetType(List(Of Product)))
            If IsNothing(products) OrElse products.Count < 1 Then Exit Sub
            ' The file holds the Product objects re-serialised, so it contains only the properties
            ' Product declares, not the raw header text.
            File.WriteAllText(Path.Combine(_Settings.PathToPK, "compound.json"), JSON_SerializeToJson(products))
            AddToLog($"Состав комплекта записан в compound.json: {String.Join(", ", products.Select(Function(p) p.Name))}.", True, True, True)
        Catch ex As Exception
            AddToLog("ВНИМАНИЕ! Не удалось записать состав комплекта. " & ex.Message, True, True, True)
        End Try
    End Sub

    Friend Sub CheckWarnings(pkState As PKState)
        Dim warnings As New List(Of String)
        Dim dt As Date
        ' Dates must match d.MM.yyyy, with one or two day digits and two month digits; text that
        ' does not parse adds no warning. A trial date in the past reads "истёк", one up to and
        ' including 30 days ahead reads "истекает", and one 31 days ahead gives nothing.
        If Date.TryParseExact(pkState.TrialDate, "d.MM.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, dt) AndAlso dt <= Date.Today.AddDays(30) Then
            warnings.Add(If(dt < Date.Today, $"Срок действия системы истёк {pkState.TrialDate}", $"Срок действия системы истекает {pkState.TrialDate}"))
        End If
        ' The operative-update warning needs a date strictly more than 30 days ago; exactly 30
        ' days ago gives no warning.
        If Date.TryParseExact(pkState.OperDate, "d.MM.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, dt) AndAlso dt < Date.Today.AddDays(-30) Then
            warnings.Add($"Оперативные обновления не устанавливались с {pkState.OperDate}")
        End If
        ' Without warnings, any earlier value of pkState.Warnings is kept rather than cleared.
        If warnings.Count > 0 Then pkState.Warnings = String.Join("; ", warnings)
    End Sub

    ''' <summary>
    ''' Отчёт в АСРП отправляется не чаще раза в день и только после успешного обновления или без него.
    ''' </summary>
    Friend Function IsAllowedSI(resultCode As Byte) As Boolean
        ' Only NoUpd (0) and Succsess (2) qualify; Successful (3) and the failure codes do not.
        ' The check also requires that SiDate is not today.
        Return (resultCode = UpdateResult.NoUpd OrElse resultCode = UpdateResult.Succsess) AndAlso _Settings.SiDate.Date <> Date.Today
    End Function

    ''' <summary>
    ''' Запрос раздающего сервера у балансировщика нагрузки. Ошибки сети передаются вызывающему.
    ''' </summary>
    Friend Function GetFileServer(isNext As Boolean, isChange As Boolean) As Boolean
        Using wc As New WebClient With {.Proxy = _proxy, .Encoding = Encoding.UTF8}
            wc.QueryString.Add("id", _Settings.RegNumber)
            wc.QueryString.Add("client", _strGUID)
            ' The Boolean arguments are converted to the strings "True" and "False" in the query.
            ' With isChange, the current _URIBase is also sent as failed.
            wc.QueryString.Add("next", isNext)
            wc.QueryString.Add("change", isChange)
            If isChange Then wc.QueryString.Add("failed", _URIBase)
            ' Network errors propagate as WebException. An empty answer returns False and leaves
            ' _URIBase and the credentials unchanged.
            Dim server As String = wc.DownloadString(New Uri(_Settings.URL & "/Client/GetFileServer")).Trim
            If server = "" Then Return False
            _URIBase = server.TrimEnd("/"c) & "/db/"
            _UserNameToBase = wc.ResponseHeaders("fsu")
            _PasswordToBase = wc.ResponseHeaders("fsp")
            AddToLog($"Сервер для скачивания: {server}.", True, True, True)
            Return True
        End Using
    End Function

    Friend Sub SendNotify(code As UpdateResult, urlSettingsLogs As String, isFinal As Boolean)
        Try
            Using wc As New WebClient With {.Proxy = _proxy, .Encoding = Encoding.UTF8}
                ' code is sent as its byte value and final as "True" or "False". A failure is
                ' logged to the file and console but not to _logSrv.
                wc.UploadValues(New Uri(_Settings.URL & "/Client/Notify"), New NameValueCollection From {
                    {"id", _Settings.RegNumber}, {"client", _strGUID}, {"code", CByte(code)}, {"report", urlSettingsLogs}, {"final", isFinal}})
            End Using
        Catch ex As Exception
            AddToLog("Не удалось отправить уведомление сервису. " & ex.Message, True, True, False)
        End Try
    End Sub

    Friend Sub SendDetail()
        Try
            Using wc As New WebClient With {.Proxy = _proxy, .Encoding = Encoding.UTF8}
                ' The whole accumulated _logSrv is posted and not cleared, so a second call sends
                ' every earlier line again.
                wc.UploadValues(New Uri(_Settings.URL & "/Client/Detail"), New NameValueCollection From {{"id", _Settings.RegNumber}, {"detail", _logSrv}})
            End Using
        Catch ex As Exception
            AddToLog("Не удалось отправить журнал сервису. " & ex.Message, True, True, False)
        End Try
    End Sub

End Module
