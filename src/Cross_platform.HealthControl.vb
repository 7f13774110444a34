' Collects the health state of the system served at _Settings.KServerURL and reports it to several
' remote endpoints. HealthControl drives the run. It fills a PKState with the server state and
' free disk space, then fetches the sysinfo XML through GetSysInfoXML with timed retries. It
' parses that XML in ReadSysInfoXML and posts the result as JSON through HealthReport. When
' credentials are given, it also fetches a zipped report through GetSysInfoZip and passes that one
' MemoryStream to UploadToORS and UploadToASRP, while GetReportAuth separately fetches those
' credentials from the service at _Settings.URL. Every error return in HealthControl comes after
' the partly filled PKState has been posted.
Imports System
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Globalization
Imports System.Text.Json


Partial Module Cross_platform
#Region "General_setting"

#End Region

#Region "PKReport"

    ''' <summary>
    ''' Fills pkState from sysinfo XML whose root must be a report element. Each section is a block
    ''' element picked by its name attribute, and a missing block leaves its fields untouched.
    ''' XDocument.Parse throws on malformed text, which HealthControl catches and reports as an
    ''' unparsed report.
    ''' </summary>
    Private Sub ReadSysInfoXML(ByRef pkState As PKState, ByVal resultXML As String)
        Dim xmlReport = XDocument.Parse(resultXML).Element("report")
        Dim xblock As XElement

        'Version
        xblock = (From x In xmlReport.Elements("block") Where x.Attribute("name") = "about").FirstOrDefault
        If Not IsNothing(xblock) Then
            ' Casting a missing XElement to String yields Nothing rather than throwing, so an
            ' absent version or application leaves these fields as Nothing.
            pkState.Ver = xblock.Element("version")
            pkState.App = xblock.Element("application")
            ' Reduces the application path to a bare server name. A value containing kserver.exe,
            ' such as a full path ending in it, becomes kserver, and one containing kodwebd
            ' becomes kodwebd. Any other non-blank value becomes an empty string, while a blank or
            ' Nothing value is kept as is.
            If Not String.IsNullOrWhiteSpace(pkState.App) Then
                If pkState.App.Contains("kserver.exe") Then
                    pkState.App = "kserver"
                Else
                    If pkState.App.Contains("kodwebd") Then
                        pkState.App = "kodwebd"
                    Else
                        pkState.App = ""
                    End If
                End If
            End If
        End If

        'TrialDate, ProtectState
        xblock = (From x In xmlReport.Elements("block") Where x.Attribute("name") = "registration").FirstOrDefault
        If Not IsNothing(xblock) Then
            pkState.TrialDate = xblock.Element("trialdate")
            ' Only when the registration block has no trialdate, the end date comes from the
            ' license with volume attribute 100001 found anywhere under the licenses block.
            If IsNothing(pkState.TrialDate) Then
                Dim licensesBlock As XElement = (From x In xmlReport.Elements("block") Where x.Attribute("name") = "licenses").FirstOrDefault
                If Not IsNothing(licensesBlock) Then
                    Dim internetLicense As XElement = (From x In licensesBlock.Descendants("license") Where x.Attribute("volume") = "100001").FirstOrDefault
                    If Not IsNothing(internetLicense) Then
                        Dim tmpdt As Date
                        ' The end attribute is parsed with the short date pattern of
                        ' _defaultCulture, the same pattern HealthControl sends as ExtInfo. It is
                        ' rewritten as d.MM.yyyy, so the day loses a leading zero while the month
                        ' keeps two digits. An unparseable value leaves TrialDate as Nothing.
                        If Date.TryParseExact(internetLicense.Attribute("end").Value, _defaultCulture.DateTimeFormat.ShortDatePattern, CultureInfo.InvariantCulture, DateTimeStyles.None, tmpdt) Then
                            pkState.TrialDate = tmpdt.ToString("d.MM.yyyy")
                        End If
                    End If
                End If
            End If
            pkState.ProtectState = xblock.Element("protect")?.Element("state")
            ' The null-conditional Trim keeps a missing state as Nothing. TrimEnd then drops every
            ' trailing dot, so a text ending in two dots loses both.
            pkState.ProtectState = pkState.ProtectState?.Trim
            If Not String.IsNullOrWhiteSpace(pkState.ProtectState) Then
                If pkState.ProtectState.EndsWith(".") Then
                    pkState.ProtectState = pkState.ProtectState.TrimEnd("."c)
                End If
            End If
        End If

        'OperDate
        xblock = (From x In xmlReport.Elements("block") Where x.Attribute("name") = "operupdates").FirstOrDefault
        If Not IsNothing(xblock) Then
            Dim maxOperDate As Date?
            ' Only the catalog named /docs under catalogs is inspected, and only the packet
            ' elements of its operuppackets child.
            Dim docsCatalog As XElement = xblock.Element("catalogs")?.Descendants("catalog").Where(Function(x) x.Attribute("name") = "/docs").FirstOrDefault
            If Not IsNothing(docsCatalog) Then
                Dim packets As IEnumerable(Of XElement) = docsCatalog.Element("operuppackets")?.Elements("packet")
                If Not IsNothing(packets) Then
                    For Each pk In packets
                        ' For each packet whose name starts with the fixed prefix, the latest
                        ' parseable update date is kept. maxOperDate is reset per packet, so when
                        ' several packets match, OperDate comes from the last one with a valid
                        ' date, not the latest date overall.
                        If pk.Elements("name").Value.StartsWith("Информация для пользователя") Then
                            maxOperDate = Nothing
                            For Each upd In pk.Element("updatedates").Descendants("update")
                                Dim tmpdt As Date
                                ' Dates that do not match the short date pattern are skipped. For
                                ' example, updates holding an unparseable text, then date A, then
                                ' a later date B leave B as the maximum.
                                If Date.TryParseExact(upd.Element("date"), _defaultCulture.DateTimeFormat.ShortDatePattern, CultureInfo.InvariantCulture, DateTimeStyles.None, tmpdt) Then
                                    If IsNothing(maxOperDate) OrElse tmpdt > maxOperDate Then
                                        maxOperDate = tmpdt
                                    End If
                                End If
                            Next
                            If Not IsNothing(maxOperDate) Then
                                pkState.OperDate = maxOperDate.Value.ToString("d.MM.yyyy")
                            End If
                        End If
                    Next
                End If
            End If
        End If

        'Products
        xblock = (From x In xmlReport.Elements("block") Where x.Attribute("name") = "products").FirstOrDefault
        Dim products As IEnumerable(Of XElement)
        If Not IsNothing(xblock) Then
            products = xblock.Descendants("product")
            For Each product As XElement In products
                ' Each product element anywhere under the block appends one entry with its code
                ' and name attributes. Nothing is cleared first, so reading a second report into
                ' the same PKState repeats the products.
                pkState.Products.Add(New Product With {.Id = product.Attribute("code").Value, .Name = product.Attribute("name").Value})
            Next
        End If
    End Sub

    ''' <summary>Получить имя пользователя и пароль АСРП и реквизиты для доступа к ОРС</summary>
    ''' <param name="asru">Имя пользователя АСРП</param>
    ''' <param name="asrp">Пароль к АСРП</param>
    ''' <param name="orsh">Адрес ОРС</param>
    ''' <param name="orsu">Имя пользователя ОРС</param>
    ''' <param name="orsp">Пароль к ОРС</param>
    Friend Sub GetReportAuth(ByRef asru As String, ByRef asrp As String, ByRef orsh As String, ByRef orsu As String, ByRef orsp As String)
        ' Asks the service at _Settings.URL for report credentials, passing the registration
        ' number as the regNumber query parameter. The values come back in response headers, not
        ' in the body.
        Dim WC As New WebClient With {.Proxy = _proxy, .Encoding = Encoding.UTF8}
        Using WC
            Dim QueryValues As New NameValueCollection
            QueryValues.Add("regNumber", _Settings.RegNumber)
            WC.QueryString.Add(QueryValues)
            Dim res = WC.DownloadString(New Uri($"{_Settings.URL}/Client/GetReportAuth"))
            ' An errMsg header marks a refusal, and the response body then becomes the message of
            ' the thrown OperationCanceledException.
            If Not IsNothing(WC.ResponseHeaders("errMsg")) Then Throw New OperationCanceledException(res)
            ' Each ByRef output is overwritten only when its header is present, so the caller's
            ' earlier value survives a missing header.
            If Not IsNothing(WC.ResponseHeaders("asru")) Then asru = WC.ResponseHeaders("asru")
            If Not IsNothing(WC.ResponseHeaders("asrp")) Then asrp = WC.ResponseHeaders("asrp")
            ' The check runs after both values have been assigned, so it also covers values the
            ' caller passed in and no header replaced.
            If String.IsNullOrWhiteSpace(asru) OrElse String.IsNullOrWhiteSpace(asrp) Then AddToLog($"ВНИМАНИЕ! Не удалось получить учётные данные АСРП.", True, True, True)
            If Not IsNothing(WC.ResponseHeaders("orsh")) Then orsh = WC.ResponseHeaders("orsh")
            If Not IsNothing(WC.ResponseHeaders("orsu")) Then orsu = WC.ResponseHeaders("orsu")
            If Not IsNothing(WC.ResponseHeaders("orsp")) Then orsp = WC.ResponseHeaders("orsp")
        End Using
    End Sub

    ''' <summary>
    ''' Posts pkState as JSON to Client/HealthControl on _Settings.URL. Any failure is logged and
    ''' swallowed, so HealthControl can call this on each error path and still return its own error
    ''' text.
    ''' </summary>
    Friend Sub HealthReport(ByRef pkState As PKState)
        Try
            Using wc As New WebClient With {.Proxy = _proxy, .Encoding = Encoding.UTF8}
                wc.Headers.Add(HttpRequestHeader.ContentType, "application/json")
                wc.UploadString(CombineUri(_Settings.URL, "Client/HealthControl"), JSON_SerializeToJson(pkState))
            End Using
        Catch ex As Exception
            AddToLog($"Не удалось отправить отчёт о состоянии ПК. {ex.Message}", True, True, True)
        End Try
    End Sub

    ''' <summary>Формирование и отправка отчёта о работоспособности системы Кодекс|Техэксперт</summary>
    ''' <param name="asru">Имя пользователя АСРП</param>
    ''' <param name="asrp">Пароль к АСРП</param>
    ''' <param name="resultCode">Код выполнения основной программы</param>
    ''' <param name="orsh">Адрес ОРС</param>
    ''' <param name="orsu">Имя пользователя ОРС</param>
    ''' <param name="orsp">Пароль к ОРС</param>
    ''' <returns>Код ошибки при работе функции, строка "" - выполнение без ошибок</returns>
    Public Function HealthControl(ByVal asru As String, ByVal asrp As String, ByVal resultCode As Byte, Optional ByVal orsh As String = "", Optional ByVal orsu As String = "", Optional ByVal orsp As String = "") As String

        'отправка сообщения, что начали обрабатывать
        AddToLog($"Проверка работоспособности системы Кодекс/Техэксперт.", True, True, True)
        GUIUpdate(New ProgressData With {.ProgressState = $"Проверка работоспособности системы Кодекс/Техэксперт"})

        Dim sysInfoXml As String = ""
        ' ExtInfo carries the short date pattern that ReadSysInfoXML uses to parse report dates,
        ' so the receiver sees which date format applied.
        Dim pkState As New PKState With {
            .State = KServerGetSimpleState(_Settings.KServerURL),
            .RegNumber = _Settings.RegNumber,
            .DeviceId = _distrID,
            .ExtInfo = _defaultCulture.DateTimeFormat.ShortDatePattern,
            .PKSpace = GetAvailableSpace(_Settings.PathToPK),
            .BaseSpace = GetAvailableSpace(_Settings.PathToBase),
            .OperupSpace = GetAvailableSpace(_Settings.PathToOperup),
            .UpdateSpace = GetAvailableSpace(_Settings.PathToUpdate),
            .TempSpace = GetAvailableSpace(_Settings.PathToTemp),
            .IsTemp = _Settings.IsTemp}

        ' Only the simple state 3 lets the run continue. Any other value is posted as is, and the
        ' run stops before the sysinfo report is requested.
        If pkState.State <> "3" Then
            HealthReport(pkState)
            AddToLog($"ВНИМАНИЕ! Не удалось проверить работоспособность системы Кодекс|Техэксперт - невозможно соединиться с Кодекс-Сервером. Обратитесь в тех. поддержку.",
                                  True, True, True)
            Return "Не удалось сформировать (ИС недоступна)"
        End If

        'Запуск генерации отчёта
        Try
            ' GetSysInfoXML fills sysInfoXml and returns an error text that is empty on success.
            ' An exception instead ends the run, posting the state and returning the exception
            ' message.
            pkState.SInfoErr = GetSysInfoXML(sysInfoXml, "", "")
        Catch ex As Exception
            HealthReport(pkState)
            Return ex.Message
        End Try
        ' Up to three retries follow, each only while the previous attempt left an error text, for
        ' four attempts in all. The pauses grow from Sleep(60) to Sleep(120) to Sleep(180).
        If pkState.SInfoErr <> "" Then
            AddToLog($"При обращении к системе Кодекс/Техэксперт возникла ошибка: {DotToEnd(pkState.SInfoErr)} Повторная попытка через 1 минуту.", True, True, True)
            Try
                'Ждём минуту
                Sleep(60)

                pkState.SInfoErr = GetSysInfoXML(sysInfoXml, "", "")
                If pkState.SInfoErr = "" Then
                    AddToLog("Повторный запрос к системе выполнен успешно.", True, True, True)
                End If
            Catch ex As Exception
                HealthReport(pkState)
                Return ex.Message
            End Try
        End If

        If pkState.SInfoErr <> "" Then
            AddToLog($"При обращении к системе Кодекс/Техэксперт возникла ошибка: {DotToEnd(pkState.SInfoErr)} Следующая попытка через 2 минуты.", True, True, True)
            Try
                'Ждём две минуты
                Sleep(120)

                pkState.SInfoErr = GetSysInfoXML(sysInfoXml, "", "")
                If pkState.SInfoErr = "" Then
                    AddToLog("Повторный запрос к системе выполнен успешно.", True, True, True)
                End If
            Catch ex As Exception
                HealthReport(pkState)
                Return ex.Message
            End Try
        End If

        If pkState.SInfoErr <> "" Then
            AddToLog($"При обращении к системе Кодекс/Техэксперт возникла ошибка: {DotToEnd(pkState.SInfoErr)} Последняя попытка через 3 минуты.", True, True, True)
            Try
                'Ждём три минуты. Итого: Отчёт не сгенерировался на на 6 минут!!!
                Sleep(180)

                pkState.SInfoErr = GetSysInfoXML(sysInfoXml, "", "")
                If pkState.SInfoErr = "" Then
                    AddToLog("Повторный запрос к системе выполнен успешно.", True, True, True)
                End If
            Catch ex As Exception
                HealthReport(pkState)
                Return ex.Message
            End Try
        End If

        ' An error text left after the last attempt ends the run. An empty error with blank XML
        ' also counts as failure and is recorded in SInfoErr before posting.
        If pkState.SInfoErr <> "" Then
            HealthReport(pkState)
            AddToLog($"ВНИМАНИЕ! Не удалось проверить работоспособность системы Кодекс/Техэксперт - {DotToEnd(pkState.SInfoErr).ToLower} Обратитесь в тех. поддержку.",
                                  True, True, True)
            Return "Не удалось сформировать"
        ElseIf String.IsNullOrWhiteSpace(sysInfoXml) Then
            pkState.SInfoErr = "Получен пустой отчёт"
            HealthReport(pkState)
            AddToLog($"ВНИМАНИЕ! Не удалось проверить работоспособность системы Кодекс/Техэксперт - {DotToEnd(pkState.SInfoErr).ToLower} Обратитесь в тех. поддержку.",
                                  True, True, True)
            Return "Не удалось сформировать"
        End If

        'Анализ отчёта
        Try
            ' A parse failure is posted as a fixed SInfoErr text, while the exception message
            ' itself goes only to the log.
            ReadSysInfoXML(pkState, sysInfoXml)
        Catch ex As Exception
            pkState.SInfoErr = "Отчёт не разобран"
            HealthReport(pkState)
            AddToLog(ex.Message, True, True, True)
            AddToLog($"ВНИМАНИЕ! Не удалось проверить работоспособность системы Кодекс/Техэксперт - {DotToEnd(pkState.SInfoErr).ToLower} Обратитесь в тех. поддержку.",
                                  True, True, True)
            Return "Не удалось сформировать"
        End Try

        'Создание отчёта в текстовом и Html-формате
        GetSysInfoHTML(pkState, "", "")

        Try
            ' Warning checks are best effort: an exception here is only logged, and the parsed
            ' state is still posted below.
            CheckWarnings(pkState)
        Catch ex As Exception
            AddToLog($"Во время анализа отчёта возникла ошибка. {ex.Message}", True, True, True)
        End Try

        'Отправка отчёта о работоспособности системы Кодекс|Техэксперт в кодекс
        HealthReport(pkState)

        'Отправка отчёта о работоспособности системы Кодекс|Техэксперт в ОРС
        Dim pkZip As MemoryStream = Nothing
        ' The alternative upload runs only when all three ORS values are non-blank. A failure to
        ' build the zip returns at once, which also skips the ASRP upload below. An upload failure
        ' is only logged.
        If (Not String.IsNullOrWhiteSpace(orsh)) AndAlso (Not String.IsNullOrWhiteSpace(orsu)) AndAlso (Not String.IsNullOrWhiteSpace(orsp)) Then
            Dim rz As String
            Try
                pkZip = New MemoryStream
                rz = GetSysInfoZip(pkZip, "", "")
                If rz <> "" Then
                    AddToLog($"ВНИМАНИЕ! Не удалось проверить работоспособность системы Кодекс|Техэксперт - {DotToEnd(rz).ToLower} Обратитесь в тех. поддержку.", True, True, True)
                    Return "Не удалось сформировать"
                End If
            Catch ex As Exception
                Return ex.Message
            End Try
            Try
                UploadToORS(pkZip, orsh, orsu, orsp, _Settings.RegNumber)
            Catch ex As Exception
                AddToLog($"Ошибка взаимодействия с альтернативной системой контроля работоспособности. {ex.Message}", True, True, True)
            End Try
        End If

        'Отправка отчёта о работоспособности системы Кодекс|Техэксперт в АСРП
        If String.IsNullOrWhiteSpace(asru) OrElse String.IsNullOrWhiteSpace(asrp) Then
            'Сюда попадать не должно
            Return ""
        ElseIf Not IsAllowedSI(resultCode) Then
            'Проверка на допустимый код возврата (перед созданием отчета)
            'Дополнительный отчет о состоянии ПК УС
            Return ""
        Else
            ' The zip built for the ORS step is reused, so it is built here only when that step
            ' did not run.
            If IsNothing(pkZip) Then
                Dim rz As String
                Try
                    pkZip = New MemoryStream
                    rz = GetSysInfoZip(pkZip, "", "")
                    If rz <> "" Then
                        AddToLog($"ВНИМАНИЕ! Не удалось проверить работоспособность системы Кодекс|Техэксперт - {DotToEnd(rz).ToLower} Обратитесь в тех. поддержку.", True, True, True)
                        Return "Не удалось сформировать"
                    End If
                Catch ex As Exception
                    Return ex.Message
                End Try
            End If

            Dim url As String
            Try
                ' On success the text returned by UploadToASRP becomes the result of
                ' HealthControl. A successful run can therefore return a non-empty string, not
                ' only the empty one.
                url = UploadToASRP(pkZip, asru, asrp)

                Try
                    Dim d As New Dictionary(Of String, String)
                    ' siDate is stored only after a successful upload. Date.Now.Date is converted
                    ' to text implicitly, and a failed ini write is logged without failing the
                    ' run.
                    d.Add("siDate", Date.Now.Date)
                    IniUpdate(_pathSrvData, d)
                Catch ex As Exception
                    AddToLog(ex.Message, True, True, True)
                End Try

            Catch ex As Exception
                AddToLog($"{DotToEnd(ex.Message)}{Environment.NewLine}ВНИМАНИЕ! Не удалось проверить работоспособность системы. Пожалуйста, убедитесь, что из Вашей сети не блокируется адрес https://asrp.cntd.ru - это сервис, который проверяет установленную у Вас систему Кодекс/Техэксперт на отсутствие ошибок.", True, True, True)
                Return "Не удалось отправить"
            End Try

            Return url
        End If

    End Function

    ''' <summary>Получение архива отчёта о состоянии системы с Кодекс-Сервера</summary>
    ''' <param name="ms">Поток, в который записывается архив</param>
    ''' <param name="userName">Имя пользователя Кодекс-Сервера</param>
    ''' <param name="password">Пароль пользователя Кодекс-Сервера</param>
    ''' <returns>Текст ошибки, строка "" - выполнение без ошибок</returns>
    Private Function GetSysInfoZip(ByRef ms As MemoryStream, Optional ByVal userName As String = "", Optional ByVal password As String = "") As String
        Try
            ' Requests the zipped report from sysinfo/si_save_request on the server at
            ' _Settings.KServerURL. The whole response body is copied into ms.
            Dim request As HttpWebRequest = NewRequest(CombineUri(_Settings.KServerURL, "sysinfo/si_save_request"), 0L, userName, password, False, 1800000)
            ' Sharing _cookiesKS lets cookies set by the Cyledex server be reused by later
            ' requests that use the same container.
            request.CookieContainer = _cookiesKS
            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                response.GetResponseStream().CopyTo(ms)
            End Using
        Catch ex As WebException
            ' A connection failure is thrown rather than returned. An exception thrown inside this
            ' Catch is not caught by the sibling Catch below, so it reaches HealthControl, which
            ' returns its message.
            If ex.Status = WebExceptionStatus.ConnectFailure Then
                AddToLog("ВНИМАНИЕ! Не удалось проверить работоспособность системы Кодекс|Техэксперт - невозможно соединиться с Кодекс-Сервером. Обратитесь в тех. поддержку.", True, True, True)
                Throw New Exception("Не удалось сформировать (ИС недоступна)")
            End If
            If ex.Status = WebExceptionStatus.ProtocolError Then
                ' ex.Response is cast to HttpWebResponse to read the status code. Only 401 and 403
                ' get special handling.
                If DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Unauthorized OrElse DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Forbidden Then
                    ' On 401 or 403 without credentials, the request is retried once with the
                    ' sysinfo account from the settings, when one is set. The retry has a non-empty
                    ' userName, so a second refusal logs the instructions and throws instead of
                    ' recursing again.
                    If userName = "" AndAlso _SysInfoUser <> "" Then
                        Return GetSysInfoZip(ms, _SysInfoUser, _SysInfoPassword)
                    End If
                    AddToLog("ВНИМАНИЕ! Не удалось проверить работоспособность системы Кодекс|Техэксперт из-за установленной авторизации на виртуальном каталоге sysinfo. Для того чтобы эта ошибка не повторялась, проделайте следующие действия:" & vbCrLf &
                             "- зайдите на страницу администрирования системы: " & _Settings.KServerURL & "/admin;" & vbCrLf &
                             "- перейдите по ссылке «Каталоги»;" & vbCrLf &
                             "- выберите каталог /sysinfo/;" & vbCrLf &
                             "- нажмите кнопку «Ограничения по IP»;" & vbCrLf &
                             "- нажмите кнопку «Добавить»;" & vbCrLf &
                             "- в поле «IP» введите: 127.0.0.1 (если утилита запускается на компьютере с Кодекс-Сервером), либо укажите ip-адрес того компьютера, на котором запускается утилита;" & vbCrLf &
                             "- в поле «Доступ» выберите «Не требуется пароль»;" & vbCrLf &
                             "- завершив ввод, нажмите кнопку «Установить».", True, True, True)
                    Throw New Exception("Не удалось сформировать (авторизация)")
                End If
            End If
            ' Other web errors, including other HTTP statuses, come back as the error text instead
            ' of an exception.
            Return ex.Message
        Catch ex As Exception
            ' Non-web failures, such as an error while copying the body into ms, are also returned
            ' as text.
            Return ex.Message
        End Try
        ' An empty string tells HealthControl that ms now holds the archive.
        Return ""
    End Function

#End Region

End Module
