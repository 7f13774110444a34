Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RuleTests

    ''' <summary>
    ''' With isTemp set, copies already in Temp are judged by size and update number. A shorter copy
    ''' is resumed, a longer one is fetched anew, and one with another number is fetched again.
    ''' </summary>
    <Fact>
    Public Sub AnalysisDB_AppendsToSmallerDeletesLargerAndOtherNumberInTemp()
        Using s As New Stands(False)
            s.Settings("isTemp") = "True"
            Dim temp As String = Path.Combine(s.Root, "Temp")
            ' 5000 bytes are already present, so the log must show 12 of 17 KB resumed, the 17 KB
            ' volume less the roughly 5 KB on disk.
            File.WriteAllBytes(Path.Combine(temp, "DOCS0001.DAT"), s.Volume("DOCS0001.DAT").Take(5000).ToArray)
            ' Two extra bytes make this copy longer than the volume, so it cannot be a prefix and
            ' is downloaded again in full (7 KB).
            File.WriteAllBytes(Path.Combine(temp, "DOCS0002.DAT"), s.Volume("DOCS0002.DAT").Concat({65, 66}).ToArray)
            Dim otherNumber As Byte() = s.Volume("ANNUAL01.DAT")
            ' Byte 33 lies in the update number, as CheckDB_NamesEachKindOfMismatch shows with
            ' 8515, so the size matches but the copy belongs to another update.
            otherNumber(33) = 67
            File.WriteAllBytes(Path.Combine(temp, "ANNUAL01.DAT"), otherNumber)
            File.WriteAllText(Path.Combine(temp, "junk.tmp"), "junk")
            Assert.Equal(0, s.Run())
            Assert.Contains("DOCS0001.DAT > загружен новый (докачано 12 КБ из 17 КБ)", s.Log)
            ' The resume request asks for the range from byte 5000, the length of the partial
            ' copy.
            Assert.True(s.Printed("/db/DOCS0001.DAT bytes=5000-"), s.StandsOutput)
            Assert.Contains("DOCS0002.DAT > загружен новый (7 КБ)", s.Log)
            Assert.Contains("ANNUAL01.DAT > загружен новый (2 КБ)", s.Log)
            ' Temp ends empty: finished volumes leave it and junk.tmp is removed as well.
            Assert.Empty(Directory.GetFiles(temp))
            For Each name As String In {"ANNUAL01.DAT", "DOCS0001.DAT", "DOCS0002.DAT"}
                Assert.Equal(s.Volume(name), File.ReadAllBytes(s.BaseFile(name)))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Each service answer that must stop an update: an unknown registration number, a start day
    ''' not reached, a missing annual or distributor number, and a volume name leaving the base
    ''' folder.
    ''' </summary>
    <Fact>
    Public Sub UpdateDB_RefusesBadAnswersOfTheService()
        Using s As New Stands(False)
            s.Settings("ignoreAnnualUpd") = "True"
            s.Settings("regNumber") = "999"
            Assert.Equal(1, s.Run())
            Assert.Contains("Регистрационный номер не найден.", s.Log)
            s.Settings("regNumber") = "123456"

            ' With day=20 the service announces automatic updates from the 20th, and this counts
            ' as a normal result with exit code 0.
            s.SetService("day", "20")
            Assert.Equal(0, s.Run())
            Assert.Contains("Результат: Получение обновлений в автоматическом режиме будет доступно с 20 числа.", s.Log)
            ' Service settings persist across runs, so each case clears the one it changed before
            ' the next.
            s.SetService("day", "")

            s.SetService("annN", "")
            Assert.Equal(1, s.Run())
            Assert.Contains("Не определен № ежегодного обновления.", s.Log)

            s.SetService("did", "")
            Assert.Equal(1, s.Run())
            Assert.Contains("Информация о дистрибьюторе не получена", s.Log)

            ' This local server sends valid did, updN and annN headers on every answer, and for
            ' /api/Values a one-volume list whose FileName holds a parent-directory step.
            s.Settings("url") = s.Fake(Function(c)
                                           c.Response.AddHeader("did", "77")
                                           c.Response.AddHeader("updN", "8514")
                                           c.Response.AddHeader("annN", "8513")
                                           Return If(c.Request.Url.AbsolutePath = "/api/Values", "[{""FileName"":""../DOCS0001.DAT"",""UpdateName"":""8514""}]", "")
                                       End Function)
            Assert.Equal(1, s.Run())
            Assert.Contains("ВНИМАНИЕ! Получено недопустимое имя тома: ../DOCS0001.DAT", s.Log)
            Assert.False(File.Exists(Path.Combine(s.Root, "DOCS0001.DAT")))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateDB_WithoutVolumesHasNoUpdateNumber()
        Using s As New Stands(False)
            ' With the service's volume folder emptied, no volume is left to read an update number
            ' from, so the run exits 1.
            For Each f As String In Directory.GetFiles(Path.Combine(s.Root, "service", "volumes"))
                File.Delete(f)
            Next
            Assert.Equal(1, s.Run())
            Assert.Contains("Не определен текущий № обновления.", s.Log)
        End Using
    End Sub

    ''' <summary>
    ''' Builds one base volume of each mismatch kind; each is named with its own message, and check
    ''' exits 1.
    ''' </summary>
    <Fact>
    Public Sub CheckDB_NamesEachKindOfMismatch()
        Using s As New Stands(False)
            File.WriteAllBytes(s.BaseFile("DOCS0002.DAT"), s.Volume("DOCS0002.DAT"))
            Dim otherNumber As Byte() = s.Volume("DOCS0001.DAT")
            otherNumber(33) = 67
            File.WriteAllBytes(s.BaseFile("DOCS0001.DAT"), otherNumber)
            ' The first 2000 bytes still hold a readable update number, so this volume fails on
            ' size instead.
            File.WriteAllBytes(s.BaseFile("ANNUAL01.DAT"), s.Volume("ANNUAL01.DAT").Take(2000).ToArray)
            Assert.Equal(1, s.Run("check"))
            Assert.Contains("DOCS0002.DAT > соответствует эталону.", s.Log)
            Assert.Contains("DOCS0001.DAT > номер обновления (8515) не соответствует актуальному (8514)!", s.Log)
            Assert.Contains("ANNUAL01.DAT > размер не соответствует эталону!", s.Log)
            ' OLD00001.DAT sits in the base folder but is missing from the current volume list.
            Assert.Contains("OLD00001.DAT > отсутствует в списке томов текущего обновления.", s.Log)

            ' Plain text in place of a volume yields no update number, and the result line then
            ' reports warnings.
            File.WriteAllText(s.BaseFile("DOCS0001.DAT"), "not a volume")
            s.Run("check")
            Assert.Contains("DOCS0001.DAT > не удалось прочитать номер обновления!", s.Log)
            Assert.Contains("Результат: В ходе проверки возникли предупреждения, см. подробности!", s.Log)
        End Using
    End Sub

    ''' <summary>
    ''' Download is called directly, so the module fields it shares (_URIBase, _connCtrl, _hasError,
    ''' _logFile) are set by hand before each case.
    ''' </summary>
    <Fact>
    Public Sub Download_ChecksTheHeaderSwitchesTheFileServerAndRestartsWhenTheRangeIsIgnored()
        Using s As New Stands(False)
            Dim target As String = s.BaseFile("DOCS0001.DAT")
            Dim tom As New DatabaseVolume With {.FileName = "DOCS0001.DAT", .UpdateName = "8513", .FileSource = "17136", .DownloadMirror = "2026-12-01"}
            Assert.True(GetFileServer(False, False))
            ' The volume asks for update 8513 while the served file carries 8514. The header check
            ' fails before anything is written, so _hasError is set and no target exists.
            Download(tom, target, True)
            Assert.True(_hasError)
            Assert.Contains("DOCS0001.DAT > файл на сервере (обн. № 8514) не соответствует требуемому (обн. № 8513).", File.ReadAllText(_logFile))
            Assert.False(File.Exists(target))

            Dim unavailable As String = s.Fake(Function(c)
                                                   c.Response.StatusCode = 503
                                                   Return ""
                                               End Function)
            ' Every request to this server gets 503, so with a new ConnectControl, Download must
            ' log the lost connection and fetch the volume from another server.
            _URIBase = unavailable & "/db/"
            _connCtrl = New ConnectControl
            tom.UpdateName = "8514"
            Download(tom, target, True)
            Assert.Contains($"Нет связи с сервером {unavailable}, пробуем подключиться к другому.", File.ReadAllText(_logFile))
            Assert.Equal(s.Volume("DOCS0001.DAT"), File.ReadAllBytes(target))

            File.WriteAllText(Path.Combine(s.Root, "service", "volumes", "NOTDB.DAT"), "plain text, not a volume")
            _connCtrl = New ConnectControl
            ' A plain-text NOTDB.DAT fails the content check on every server, so Download throws
            ' OperationCanceledException with this message and leaves no file behind.
            Dim ex As OperationCanceledException = Assert.Throws(Of OperationCanceledException)(Sub() Download(New DatabaseVolume With {.FileName = "NOTDB.DAT", .UpdateName = "8514", .FileSource = "24"}, s.BaseFile("NOTDB.DAT"), True))
            Assert.Equal("Нет связи ни с одним из раздающих обновление серверов.", ex.Message)
            Assert.Contains("При запросе файла NOTDB.DAT получено несоответствующее содержимое", File.ReadAllText(_logFile))
            Assert.False(File.Exists(s.BaseFile("NOTDB.DAT")))

            File.WriteAllBytes(target, s.Volume("DOCS0001.DAT").Take(5000).ToArray)
            ' The target holds a 5000-byte prefix, and this server ignores the Range header,
            ' sending the whole volume every time.
            _URIBase = s.Fake(Function(c) Text.Encoding.UTF8.GetString(s.Volume("DOCS0001.DAT"))) & "/db/"
            _connCtrl = New ConnectControl
            Download(tom, target, True)
            ' The target equals the volume, not 5000 bytes plus the volume, so the download
            ' started over from zero when the range was ignored.
            Assert.Equal(s.Volume("DOCS0001.DAT"), File.ReadAllBytes(target))
        End Using
    End Sub

    <Fact>
    Public Sub HealthControl_EndsOutsideState3RejectsAReportWithoutRootAndReadsOneWithoutProtect()
        Using s As New Stands
            ' The stop shows 2 for one second and then 0, so the 1500 ms wait lets the server
            ' reach 0 before HealthControl looks.
            KServerStop(s.KServerUrl)
            Thread.Sleep(1500)
            ' Outside state 3, HealthControl returns the unavailable text and still sends
            ' health.json with State 0.
            Assert.Equal("Не удалось сформировать (ИС недоступна)", HealthControl("", "", 0))
            Assert.Contains("""State"":""0""", s.Received("health.json"))

            ' The server reports state 3 but answers sysinfo with XML that has no report root, so
            ' SInfoErr must carry the not-parsed text, JSON-escaped.
            _Settings.KServerURL = s.Fake(Function(c) If(c.Request.Url.AbsolutePath = "/serverstatus", "3", "<other/>"))
            Assert.Equal("Не удалось сформировать", HealthControl("", "", 0))
            Assert.Contains("""SInfoErr"":""\u041E\u0442\u0447\u0451\u0442 \u043D\u0435 \u0440\u0430\u0437\u043E\u0431\u0440\u0430\u043D""", s.Received("health.json"))

            ' The registration block has no protect element, yet the report must parse, with an
            ' empty SInfoErr and product 100 listed.
            _Settings.KServerURL = s.Fake(Function(c) If(c.Request.Url.AbsolutePath = "/serverstatus", "3",
                "<report><block name=""registration""/><block name=""products""><product code=""100"" name=""Docs""/></block></report>"))
            HealthControl("", "", 0)
            Assert.Contains("""SInfoErr"":"""",", s.Received("health.json"))
            Assert.Contains("""Products"":[{""Id"":""100""", s.Received("health.json"))
        End Using
    End Sub

    <Fact>
    Public Sub IsAllowedSI_OnlyForNoUpdOrSuccessOncePerDay()
        ' With SiDate yesterday, the report is allowed after NoUpd and Succsess but not after
        ' Moving. With SiDate today, even NoUpd is refused.
        _Settings.SiDate = Date.Today.AddDays(-1)
        Assert.True(IsAllowedSI(UpdateResult.NoUpd))
        Assert.True(IsAllowedSI(UpdateResult.Succsess))
        Assert.False(IsAllowedSI(UpdateResult.Moving))
        _Settings.SiDate = Date.Today
        Assert.False(IsAllowedSI(UpdateResult.NoUpd))
    End Sub

    ''' <summary>
    ''' The kserver program's stop shows 2 and then 0, and its start 1 and then 3, each switch after
    ''' one second, so the order and waits below matter.
    ''' </summary>
    <Fact>
    Public Sub KServerCheckAndStopStart_FromEachState()
        Using s As New Stands
            Dim url As String = s.KServerUrl
            KServerCheckAndStart(url)
            Assert.Contains($"Состояние Кодекс-Сервера {url} > запущен.", File.ReadAllText(_logFile))
            ' The start leaves 1 for one second, so CheckAndStop, 200 ms later, finds the server
            ' starting, waits, then stops it to 0.
            KServerStart(url)
            Thread.Sleep(200)
            KServerCheckAndStop(url)
            Assert.Contains("> запускается. Ждём", File.ReadAllText(_logFile))
            Assert.Equal("0", s.State(url))
            KServerCheckAndStop(url)
            Assert.Equal("0", s.State(url))
            KServerCheckAndStart(url)
            Assert.Equal("3", s.State(url))
            ' The stop leaves state 2, so CheckAndStart must wait for the stop to finish and then
            ' start the server, ending at 3.
            KServerStop(url)
            KServerCheckAndStart(url)
            Assert.Contains("> остановка. Ждём, когда он остановится", File.ReadAllText(_logFile))
            Assert.Equal("3", s.State(url))

            ' A wrong _KServerPass gets 403 from the kserver program, which keeps state 3, and the
            ' failed switch to maintenance must be logged.
            _KServerPass = "wrong"
            KServerCheckAndStop(url)
            Assert.Contains($"ВНИМАНИЕ! Не удалось перевести Кодекс-Сервер {url} в режим тех. обслуживания.", File.ReadAllText(_logFile))
            Assert.Equal("3", s.State(url))
            ' Nothing listens on a free port, so the start fails and is logged.
            Dim closed As String = $"http://127.0.0.1:{Stands.FreePort()}"
            KServerCheckAndStart(closed)
            Assert.Contains($"ВНИМАНИЕ! Не удалось запустить Кодекс-Сервер {closed}.", File.ReadAllText(_logFile))
        End Using
    End Sub

    <Fact>
    Public Sub GetKServerURL_TakesHttpsPortOrClientPort()
        Dim pk As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(pk, "Client"))
        Try
            ' Without client.ini the result is an empty string.
            Assert.Equal("", GetKServerURL(pk))
            File.WriteAllText(Path.Combine(pk, "Client", "client.ini"), $"[Client]{vbLf}host = KS.Local{vbLf}port = 8080")
            ' host is lowercased and joined with port, with no scheme: KS.Local and 8080 give
            ' ks.local:8080.
            Assert.Equal("ks.local:8080", GetKServerURL(pk))
            File.WriteAllText(Path.Combine(pk, "monitor.ini"), "httpsPort = 8443")
            Assert.Equal("https://ks.local:8443", GetKServerURL(pk))
        Finally
            Directory.Delete(pk, True)
        End Try
    End Sub

    <Fact>
    Public Sub Ini_CommentedKeyRewrittenMissingKeyLeftFirstDuplicateKeptAddMatchesTheWholeKey()
        Using s As New Stands(False)
            ' useDate exists only as a commented line, next to an empty siDate.
            File.WriteAllText(_pathSrvData, $"#useDate = 01.01.2020{vbLf}siDate = ")
            _Settings.UseDate = Date.Today.AddDays(-1)
            ' With a UseDate before today, LoopProtection writes useDate as today's date. It
            ' rewrites the commented line in place rather than appending one, and siDate keeps its
            ' empty value.
            LoopProtection()
            Assert.Equal({$"useDate = {CStr(Date.Today)}", "siDate = "}, File.ReadAllLines(_pathSrvData).Select(Function(l) l.Trim(ChrW(&HFEFF))).ToArray)

            ' For duplicate keys the first value, 5, wins, and useDate with an empty value is
            ' absent from the dictionary.
            File.WriteAllText(_pathSrvData, $"useCount = 5{vbLf}useCount = 7{vbLf}useDate = ")
            Assert.Equal("5", GetIniDictionary(_pathSrvData)("useCount"))
            Assert.False(GetIniDictionary(_pathSrvData).ContainsKey("useDate"))

            ' useCounter only shares a prefix with useCount, so IniAdd must not match it and adds
            ' useCount = 1 instead.
            File.WriteAllText(_pathSrvData, "useCounter = 5")
            IniAdd(_pathSrvData, "useCount", "1")
            Assert.Equal("1", GetIniDictionary(_pathSrvData)("useCount"))
        End Using
    End Sub

    <Fact>
    Public Sub ToDoUpdReg_FallsBackToTheRegNumberWithoutAFileName()
        Using s As New Stands(False)
            ' A task file named only .reg yields no file name, so the registration is saved under
            ' the regNumber setting, 123456.
            File.WriteAllText(Path.Combine(s.Root, "service", "tasks", ".reg"), "new registration")
            s.Run()
            Assert.Contains("Не удалось извлечь имя файла из заголовка Content-Disposition", s.Log)
            Assert.Equal("new registration", File.ReadAllText(Path.Combine(s.Root, "PK", "123456.reg")))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectControl_ListsOnlyCountedReasonsInOrder()
        Dim control As New ConnectControl
        ' Unknown is left out of the list, and NullData with 2 comes before Timeout with 1.
        For Each reason As String In {"Timeout", "NullData", "Unknown", "NullData"}
            control.AddDisconnect(reason)
        Next
        Assert.Equal("NullData - 2, Timeout - 1", control.GetDisconnects())
    End Sub

End Class
