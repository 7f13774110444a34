Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports Xunit

''' <summary>One test a job of the program, run through Sub Main against the stand-ins.</summary>
Public Class JobTests

    ''' <summary>
    ''' Runs update twice on one set of stands. The first run must make each volume byte-equal to
    ''' the service's copy, remove OLD00001.DAT, keep readme.txt and report to the service. The
    ''' second run, with no job argument, must find nothing to do.
    ''' </summary>
    <Fact>
    Public Sub UpdateDownloadsEveryVolumeThenFindsThemCurrent()
        Using s As New Stands
            Assert.Equal(0, s.Run("update"))
            For Each name As String In {"ANNUAL01.DAT", "DOCS0001.DAT", "DOCS0002.DAT"}
                Assert.Equal(s.Volume(name), File.ReadAllBytes(s.BaseFile(name)))
            Next
            Assert.Contains("Результат: Обновление завершено успешно.", s.Log)
            Assert.Contains("Удален лишний файл из папки с БД: OLD00001.DAT.", s.Log)
            Assert.True(File.Exists(s.BaseFile("readme.txt")))
            Assert.Contains("code=3; report=; final=True", s.Received("notify.txt"))
            ' health.json carries the products read from the kserver program's report, whose first
            ' product code is 100.
            Assert.Contains("""Products"":[{""Id"":""100""", s.Received("health.json"))

            Assert.Equal(0, s.Run())
            Assert.Contains("Результат: Все тома актуальны, обновление не требуется.", s.Log)
        End Using
    End Sub

    ''' <summary>
    ''' The two volumes are written straight into the base, so check passes first. Then one byte of
    ''' DOCS0001.DAT is flipped and the run must exit 1, naming that volume.
    ''' </summary>
    <Fact>
    Public Sub CheckFindsTheChangedVolume()
        Using s As New Stands(False)
            For Each name As String In {"ANNUAL01.DAT", "DOCS0001.DAT"}
                File.WriteAllBytes(s.BaseFile(name), s.Volume(name))
            Next
            Assert.Equal(0, s.Run("check"))
            Assert.Contains("Результат: Целостность файлов в порядке.", s.Log)

            Dim changed As Byte() = s.Volume("DOCS0001.DAT")
            ' Byte 100 changes but the length does not, so only the content comparison can catch
            ' it. Byte 33, in RuleTests, changes the update number instead.
            changed(100) = AscW("X"c)
            File.WriteAllBytes(s.BaseFile("DOCS0001.DAT"), changed)
            Assert.Equal(1, s.Run("check"))
            Assert.Contains("DOCS0001.DAT > содержимое не соответствует эталону!", s.Log)
        End Using
    End Sub

    ''' <summary>
    ''' The first half takes the report as the kserver program serves it. The second half puts
    ''' sysinfo behind a Basic challenge and records the Authorization header of each request.
    ''' </summary>
    <Fact>
    Public Sub ReportSendsHealthAndOrsArchiveAndTheSysinfoAccountOnlyFromTheSettings()
        Using s As New Stands
            s.SrvData = "siDate = 01.01.2020"
            Assert.Equal(0, s.Run("report"))
            Dim health As String = s.Received("health.json")
            ' The kserver program writes the licence end 20 days ahead in the machine's short date
            ' pattern, and health.json must carry it as d.MM.yyyy.
            Assert.Contains($"""TrialDate"":""{Date.Today.AddDays(20):d.MM.yyyy}""", health)
            ' The report lists updates 50 and 40 days back, and OperDate must be the later one, 40
            ' days back.
            Assert.Contains($"""OperDate"":""{Date.Today.AddDays(-40):d.MM.yyyy}""", health)
            Assert.Contains("""Warnings"":""", health)
            ' Without a type argument the kserver program answers a zip with report.xml as its
            ' single entry, which must reach the service as ors.zip.
            Using zip As ZipArchive = ZipFile.OpenRead(Path.Combine(s.Root, "service", "received", "ors.zip"))
                Assert.Equal("report.xml", zip.Entries.Single.Name)
            End Using
            Assert.Contains("ВНИМАНИЕ! Не удалось проверить работоспособность системы.", s.Log)
            ' The siDate line set before the run is still in the service data file, so this job
            ' leaves it as it was.
            Assert.Contains("siDate = 01.01.2020", File.ReadAllText(_pathSrvData))

            Dim sent As New List(Of String)
            ' This local server answers 3 to /serverstatus. Every other request gets 401 with a
            ' Basic challenge, and its Authorization header is recorded, Nothing when absent.
            s.Settings("kServerURL") = s.Fake(Function(c)
                                                  If c.Request.Url.AbsolutePath = "/serverstatus" Then Return "3"
                                                  sent.Add(c.Request.Headers("Authorization"))
                                                  c.Response.StatusCode = 401
                                                  c.Response.AddHeader("WWW-Authenticate", "Basic")
                                                  Return ""
                                              End Function)
            s.Run("report")
            Assert.Contains("из-за установленной авторизации на виртуальном каталоге sysinfo", s.Log)
            ' With no sysinfo account in the settings, exactly one request goes out, without a
            ' header, and the 401 brings no retry.
            Assert.Equal({Nothing}, sent.ToArray)
            s.Settings("sysinfoUser") = "admin"
            s.Settings("sysinfoPassword") = "pw"
            s.Run("report")
            ' Once both settings exist, the last request carries a Basic header built from admin
            ' and pw.
            Assert.Equal("Basic YWRtaW46cHc=", sent.Last)
        End Using
    End Sub

    ''' <summary>
    ''' A second kserver program with password secret runs beside the stands' own server; with
    ''' stopAllServers set, both must be handled.
    ''' </summary>
    <Fact>
    Public Sub StopAllServersPutsTheOtherKServerIntoMaintenance()
        Using s As New Stands
            Dim other As String = s.Start("kserver", "secret")
            s.Settings("stopAllServers") = "True"
            Assert.Equal(0, s.Run())
            Assert.Contains($"Состояние Кодекс-Сервера {s.KServerUrl} > тех. обслуживание.", s.Log)
            ' The kserver program answers 403 and keeps its state when pass differs, so 0 here
            ' means the stop reached it with password secret. Its stop shows 2 for one second,
            ' then 0.
            Assert.Equal("0", s.State(other))
            ' The own server is stopped and started again, and a start passes through 1 for one
            ' second before 3.
            Assert.Equal("3", s.State(s.KServerUrl))
        End Using
    End Sub

    <Fact>
    Public Sub LogsTaskUploadsTheFilesChangedSinceItsDate()
        Using s As New Stands(False)
            ' The task file holds yesterday's date, and log files written since then are to be
            ' uploaded.
            File.WriteAllText(Path.Combine(s.Root, "service", "tasks", "kslog.txt"), Date.Today.AddDays(-1).ToString("yyyy-MM-dd"))
            File.WriteAllText(Path.Combine(s.Root, "PK", "logs", "old.log"), "old")
            ' old.log was last written ten days back, before the task date, so it must stay out of
            ' the archive, leaving kserver.log alone.
            File.SetLastWriteTime(Path.Combine(s.Root, "PK", "logs", "old.log"), Date.Today.AddDays(-10))
            s.Run()
            Using zip As ZipArchive = ZipFile.OpenRead(Path.Combine(s.Root, "service", "received", "kslog.zip"))
                Assert.Equal({"kserver.log"}, zip.Entries.Select(Function(e) e.Name).ToArray)
            End Using
            Assert.Contains("1", s.Received("closed.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub RegistrationTaskReplacesTheRegFile()
        Using s As New Stands(False)
            File.WriteAllText(Path.Combine(s.Root, "service", "tasks", "654321.reg"), "new registration")
            s.Run()
            Assert.Contains("Обновлён регистрационный файл.", s.Log)
            ' Exactly one .reg file remains in PK, so the earlier registration file is removed
            ' rather than kept beside the new one.
            Assert.Equal({"654321.reg"}, Directory.GetFiles(Path.Combine(s.Root, "PK"), "*.reg").Select(Function(f) Path.GetFileName(f)).ToArray)
            Assert.Equal("new registration", File.ReadAllText(Path.Combine(s.Root, "PK", "654321.reg")))
            Assert.Contains("2", s.Received("closed.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub TheHundredAndFirstRunOfTheDayIsRefused()
        Using s As New Stands(False)
            ' The counter already stands at 100 for today, so this run would be the 101st and must
            ' exit 1.
            s.SrvData = $"useDate = {Date.Today:dd.MM.yyyy}{vbLf}useCount = 100"
            Assert.Equal(1, s.Run("check"))
            Assert.Contains("Превышено максимально допустимое количество (100) запусков утилиты в день.", s.Log)

            ' The count is the same, but useDate is an older day, so the counter restarts instead
            ' of refusing the run.
            s.SrvData = $"useDate = 01.01.2020{vbLf}useCount = 100"
            s.Run("check")
            ' The file may start with a byte order mark and use either line ending, so both are
            ' stripped before comparing.
            Assert.Equal($"useDate = {Date.Today:dd.MM.yyyy}{vbLf}useCount = 1", File.ReadAllText(_pathSrvData).Trim(ChrW(&HFEFF)).ReplaceLineEndings(vbLf).Trim)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsRequireTheirKeysFindTheKServerAndUseTheProxy()
        Using s As New Stands(False)
            s.Settings.Remove("regNumber")
            Assert.Equal(1, s.Run("check"))
            Assert.Contains("regNumber: Обязательное поле", s.Log)

            s.Settings("regNumber") = "123456"
            ' Nothing listens on this free port, so the report request can only arrive through
            ' proxyServer, and the service prints the absolute URL a proxy receives.
            s.Settings("url") = $"http://127.0.0.1:{Stands.FreePort()}"
            s.Settings("proxyServer") = s.ServiceUrl
            s.Run("report")
            Assert.Equal(s.KServerUrl, _Settings.KServerURL)
            Assert.True(s.Printed($"GET {s.Settings("url")}/Client/GetReportAuth"), s.StandsOutput)
        End Using
    End Sub

    <Fact>
    Public Sub CancelledDownloadKeepsThePartialVolumeAndTheNextRunResumesIt()
        Using s As New Stands(False)
            ' The throttle slows the service enough for the watcher thread below to cancel the
            ' download mid-file.
            s.SetService("throttle", "40")
            Dim resumed As String = s.BaseFile("DOCS0001.DAT")
            ' Waits until the base file has at least one byte, then cancels the module's shared
            ' _token, which the running job observes.
            Dim cancel As New Thread(Sub()
                                         Do Until File.Exists(resumed) AndAlso New FileInfo(resumed).Length > 0
                                             Thread.Sleep(20)
                                         Loop
                                         _token.Cancel()
                                     End Sub)
            cancel.Start()
            Assert.Equal(1, s.Run())
            ' The cancelled volume is kept partial: at least one byte, and at least one byte short
            ' of the full volume.
            Assert.InRange(New FileInfo(resumed).Length, 1, s.Volume("DOCS0001.DAT").Length - 1)

            s.SetService("throttle", "0")
            Assert.Equal(0, s.Run())
            Assert.Contains("DOCS0001.DAT > загружен новый (докачано", s.Log)
            Assert.Equal(s.Volume("DOCS0001.DAT"), File.ReadAllBytes(resumed))
        End Using
    End Sub

    <Fact>
    Public Sub LogGoesToTheFileAndItsTextToTheService()
        Using s As New Stands(False)
            s.Run()
            ' Each log line starts with a dd.MM.yyyy HH:mm:ss timestamp, and the first line is the
            ' task check.
            Assert.Matches("^\d\d\.\d\d\.\d{4} \d\d:\d\d:\d\d Проверка задач\.", s.Log)
            Assert.Contains("Получена информация об обновлении № 8514 от 01.12.2026.", s.Received("detail.txt"))
        End Using
    End Sub

End Class
