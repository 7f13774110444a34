Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A copy of stubs/example in a temporary folder, the stand-ins from stubs/ started on free loopback ports
''' over it, and BranoMex's Sub Main run against them.
''' </summary>
Friend Class Stands
    Implements IDisposable

    Friend ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "branomex-" & Guid.NewGuid.ToString("N"))
    Friend ReadOnly ServiceUrl As String
    Friend ReadOnly KServerUrl As String
    Friend ReadOnly Settings As New Dictionary(Of String, String)
    Friend SrvData As String = $"useDate = {vbLf}useCount = {vbLf}siDate = {Date.Today:dd.MM.yyyy}"
    Friend Log As String
    Private ReadOnly _output As New StringBuilder
    Private ReadOnly _processes As New List(Of Process)
    Private ReadOnly _listeners As New List(Of HttpListener)

    Sub New(Optional withKServer As Boolean = True)
        Dim example As String = AppContext.BaseDirectory
        ' Climbs from the output folder one parent at a time until a folder holding stubs/example
        ' is found. Trimming a trailing "/" makes GetDirectoryName return the parent rather than
        ' the same path.
        Do Until Directory.Exists(Path.Combine(example, "stubs", "example"))
            example = Path.GetDirectoryName(example.TrimEnd("/"c))
        Loop
        ' Copies every file under stubs/example into Root, keeping relative paths and creating
        ' subfolders first. File.Copy here does not overwrite, which a fresh Guid-named Root
        ' allows.
        For Each f As String In Directory.GetFiles(Path.Combine(example, "stubs", "example"), "*", SearchOption.AllDirectories)
            Dim target As String = Path.Combine(Root, Path.GetRelativePath(Path.Combine(example, "stubs", "example"), f))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        Directory.CreateDirectory(Path.Combine(Root, "Temp"))
        ' Order matters: the service is started over the copied service folder, and both URLs must
        ' exist before client.ini, Settings and Reset use them.
        ServiceUrl = Start("UpdateService", Path.Combine(Root, "service"))
        ' Without kserver, the URL still names a free loopback port, but no process is started on
        ' it.
        KServerUrl = If(withKServer, Start("kserver", "secret"), $"http://127.0.0.1:{FreePort()}")
        ' The port is parsed back from the URL, so client.ini matches whichever branch chose it.
        ' This overwrites the copied client.ini.
        File.WriteAllText(Path.Combine(Root, "PK", "Client", "client.ini"), $"host = 127.0.0.1{vbLf}port = {New Uri(KServerUrl).Port}")
        ' Each line is split at its first "="; the trimmed text after it becomes the value, with
        ' EXAMPLE replaced by Root. For example, "base = EXAMPLE/Base" gives key "base" and value
        ' Root & "/Base". A later duplicate key overwrites an earlier one.
        For Each line As String In File.ReadAllLines(Path.Combine(Root, "settings.ini"))
            Settings(line.Split("="c)(0).Trim) = line.Substring(line.IndexOf("="c) + 1).Trim.Replace("EXAMPLE", Root)
        Next
        ' The url from the file is always replaced by the started service's address.
        Settings("url") = ServiceUrl
        ' Overwrites any exclude.txt left beside the program by an earlier instance.
        File.Copy(Path.Combine(Root, "exclude.txt"), Path.Combine(AppContext.BaseDirectory, "exclude.txt"), True)
        ' Prepares the module state so tests can call module code without Run.
        Reset()
    End Sub

    ''' <summary>
    ''' Binding port 0 lets the system pick a free loopback port, which is then released. It is free
    ''' only at that moment, so another socket may take it before the caller binds.
    ''' </summary>
    Friend Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>Starts a stand-in's program from the test's folder and waits until its port answers.</summary>
    Friend Function Start(program As String, argument As String) As String
        Dim port As Integer = FreePort()
        Dim proc As Process = Process.Start(New ProcessStartInfo(Path.Combine(AppContext.BaseDirectory, program), $"{port} {argument}") With {
            .RedirectStandardOutput = True, .UseShellExecute = False})
        ' The handler runs off the test thread and output from every started process shares one
        ' buffer, so appends are locked.
        AddHandler proc.OutputDataReceived, Sub(sender, e)
                                                SyncLock _output
                                                    _output.AppendLine(e.Data)
                                                End SyncLock
                                            End Sub
        proc.BeginOutputReadLine()
        _processes.Add(proc)
        ' Tries a TCP connect up to 100 times, 100 ms apart (about 10 s). If the port never
        ' answers, the URL is still returned with no error.
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Return $"http://127.0.0.1:{port}"
    End Function

    ''' <summary>A listener whose answer the test writes, for what the stand-ins never send.</summary>
    Friend Function Fake(answer As Func(Of HttpListenerContext, String)) As String
        Dim url As String = $"http://127.0.0.1:{FreePort()}"
        Dim listener As New HttpListener
        listener.Prefixes.Add(url & "/")
        listener.Start()
        _listeners.Add(listener)
        ' Serves requests one at a time, writing answer's string as UTF-8. When Dispose closes the
        ' listener, GetContext throws, and the catch ends the thread quietly.
        Dim serve As New Thread(Sub()
                                    Try
                                        Do
                                            Dim context As HttpListenerContext = listener.GetContext()
                                            context.Response.OutputStream.Write(Encoding.UTF8.GetBytes(answer(context)))
                                            context.Response.Close()
                                        Loop
                                    Catch ex As Exception
                                    End Try
                                End Sub) With {.IsBackground = True}
        serve.Start()
        Return url
    End Function

    Friend ReadOnly Property StandsOutput As String
        Get
            SyncLock _output
                Return _output.ToString
            End SyncLock
        End Get
    End Property

    ''' <summary>Whether the stand-ins printed the text; their output arrives a moment after the request.</summary>
    Friend Function Printed(text As String) As Boolean
        ' Polls the collected output for up to 5000 ms and returns False on timeout.
        Return SpinWait.SpinUntil(Function() StandsOutput.Contains(text), 5000)
    End Function

    Friend Function Received(name As String) As String
        Dim f As String = Path.Combine(Root, "service", "received", name)
        ' A file the service never received reads as an empty string.
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    Friend Function State(url As String) As String
        Using wc As New WebClient
            ' Returns the body of a GET to the given base URL plus /serverstatus.
            Return wc.DownloadString(url & "/serverstatus")
        End Using
    End Function

    ''' <summary>The module state that one run of the program starts with, for calls made without Sub Main.</summary>
    Friend Sub Reset()
        ' Sets the module fields Main would set, each back to a start value, so one test's
        ' leftovers cannot reach the next.
        _defaultCulture = CultureInfo.CurrentCulture
        _appDirectory = AppContext.BaseDirectory
        _logFile = Path.Combine(_appDirectory, "BranoMex.log")
        _pathSrvData = Path.Combine(_appDirectory, "srvdata.ini")
        ' SrvData is rewritten and the old log deleted, so Log after Run holds only that run's
        ' output.
        File.WriteAllText(_pathSrvData, SrvData)
        File.Delete(_logFile)
        _token = New CancellationTokenSource
        _Settings = New Setting With {.URL = ServiceUrl, .RegNumber = "123456", .KServerURL = KServerUrl,
            .PathToPK = Path.Combine(Root, "PK"), .PathToBase = Path.Combine(Root, "Base"), .SiDate = Date.Today}
        _KServerPass = "secret"
        _proxy = New WebProxy
        _connCtrl = New ConnectControl
        _hasError = False
        _resultMsg = ""
        _logSrv = ""
        _strGUID = ""
        _totalBytes = 0
        _totalDownloaded = 0
        _isReportedSpeed = False
    End Sub

    ''' <summary>Writes settings.ini and srvdata.ini beside the program and runs Sub Main; gives the exit code.</summary>
    Friend Function Run(ParamArray args As String()) As Integer
        ' Settings is written as "key = value" lines before every run, so changes a test makes to
        ' Settings between runs take effect.
        File.WriteAllLines(Path.Combine(AppContext.BaseDirectory, "settings.ini"), Settings.Select(Function(kv) $"{kv.Key} = {kv.Value}"))
        Reset()
        ' Main may change the thread culture, so the current one is kept and restored in Finally.
        Dim culture As CultureInfo = CultureInfo.CurrentCulture
        Try
            Program.Main(args)
            ' The exit code is read before Finally resets it to 0 for the next run.
            Return Environment.ExitCode
        Finally
            Environment.ExitCode = 0
            Thread.CurrentThread.CurrentCulture = culture
            Thread.CurrentThread.CurrentUICulture = culture
            Log = If(File.Exists(_logFile), File.ReadAllText(_logFile), "")
        End Try
    End Function

    Friend Function Volume(name As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(Root, "service", "volumes", name))
    End Function

    Friend Function BaseFile(name As String) As String
        Return Path.Combine(Root, "Base", name)
    End Function

    Friend Sub SetService(key As String, value As String)
        Dim ini As String = Path.Combine(Root, "service", "service.ini")
        ' Replaces each line beginning with exactly key followed by " =". For example,
        ' SetService("size", "9") turns "size = 4" into "size = 9". If no line matches, the file
        ' is rewritten unchanged.
        File.WriteAllLines(ini, File.ReadAllLines(ini).Select(Function(l) If(l.StartsWith(key & " ="), $"{key} = {value}", l)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Processes are killed and awaited before Root is deleted.
        For Each proc As Process In _processes
            proc.Kill()
            proc.WaitForExit()
        Next
        For Each listener As HttpListener In _listeners
            listener.Close()
        Next
        Directory.Delete(Root, True)
    End Sub

End Class
