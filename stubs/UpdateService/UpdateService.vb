' Stand-in (stubs/) for the vendor's update service, its load balancer, file server and ORS receiver.
' Run: UpdateService <port> <data folder>. It listens on 127.0.0.1:<port>, reads its account data and
' headers from <data>/service.ini, computes the volume list from the files in <data>/volumes, hands out
' the tasks that a tester puts into <data>/tasks (kslog.txt with a date, a *.reg file) and writes what it
' receives into <data>/received.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web

''' <summary>
''' Each request is handled on a thread-pool worker, and service.ini and the volume list are read
''' again for every request, so edits to the data folder take effect without a restart. Paths under
''' /db/ go to SendVolume before any other route is matched. Appends to the received logs go through
''' Save, which shares one lock across workers.
''' </summary>
Module UpdateService
    Private _self, _data As String
    Private ReadOnly _lock As New Object

    Sub Main(args As String())
        _self = $"http://127.0.0.1:{args(0)}"
        _data = Path.GetFullPath(args(1))
        Directory.CreateDirectory(Path.Combine(_data, "received"))
        Directory.CreateDirectory(Path.Combine(_data, "tasks"))
        Dim listener As New HttpListener
        listener.Prefixes.Add(_self & "/")
        listener.Start()
        Console.WriteLine($"Сервис обновлений: {_self}, данные: {_data}")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub()
                                             Try
                                                 Handle(context)
                                             Catch ex As Exception
                                                 Console.WriteLine(ex.Message)
                                             End Try
                                         End Sub)
        Loop
    End Sub

    Private Function Settings() As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line As String In File.ReadAllLines(Path.Combine(_data, "service.ini"))
            Dim eq As Integer = line.IndexOf("="c)
            If eq > 0 AndAlso Not line.TrimStart.StartsWith("#") Then d(line.Substring(0, eq).Trim) = line.Substring(eq + 1).Trim
        Next
        Return d
    End Function

    Private Function Volumes() As List(Of Dictionary(Of String, String))
        Dim list As New List(Of Dictionary(Of String, String))
        For Each f As String In Directory.GetFiles(Path.Combine(_data, "volumes")).Order
            Dim b As Byte() = File.ReadAllBytes(f)
            If b.Length < 35 OrElse Encoding.ASCII.GetString(b, 0, 2) <> "DB" Then Continue For
            list.Add(New Dictionary(Of String, String) From {
                {"FileName", Path.GetFileName(f)}, {"UpdateName", CStr(b(34) * 256 + b(33))}, {"FileSource", CStr(b.Length)},
                {"DownloadMirror", File.GetLastWriteTime(f).ToString("yyyy-MM-dd HH:mm:ss")}, {"FileHash", Convert.ToHexString(MD5.HashData(b)).ToLower}})
        Next
        Return list
    End Function

    Private Sub Save(name As String, text As String)
        SyncLock _lock
            File.AppendAllText(Path.Combine(_data, "received", name), text & Environment.NewLine)
        End SyncLock
    End Sub

    ''' <summary>The file part of a multipart body; the lines may end in LF or CRLF.</summary>
    Private Function UploadedFile(body As Byte(), contentType As String) As Byte()
        Dim boundary As String = vbLf & "--" & contentType.Substring(contentType.IndexOf("boundary=") + 9)
        For Each part As String In (vbLf & Encoding.Latin1.GetString(body)).Split(boundary)
            Dim headerEnd As Match = Regex.Match(part, "\r?\n\r?\n")
            If headerEnd.Success AndAlso part.Substring(0, headerEnd.Index).Contains("filename=") Then
                Return Encoding.Latin1.GetBytes(part.Substring(headerEnd.Index + headerEnd.Length).TrimEnd(vbCr))
            End If
        Next
        Return Array.Empty(Of Byte)()
    End Function

    Private Function Authorized(request As HttpListenerRequest, user As String, password As String) As Boolean
        Return request.Headers("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes($"{user}:{password}"))
    End Function

    Private Sub Handle(context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request, response As HttpListenerResponse = context.Response
        Console.WriteLine($"{request.HttpMethod} {request.RawUrl} {request.Headers("Range")}")
        Try
            Dim cfg As Dictionary(Of String, String) = Settings()
            Dim q As Specialized.NameValueCollection = request.QueryString
            Dim body As Byte()
            Using ms As New MemoryStream
                request.InputStream.CopyTo(ms)
                body = ms.ToArray
            End Using
            Dim form As Specialized.NameValueCollection = HttpUtility.ParseQueryString(Encoding.UTF8.GetString(body))
            Dim known As Boolean = cfg("regNumbers").Split(","c).Contains(If(q("id"), q("regNumber")))
            Dim answer As String = ""
            Dim route As String = request.Url.AbsolutePath.ToLower
            If route.StartsWith("/db/") Then
                SendVolume(request, response, cfg, Path.Combine(_data, "volumes", Path.GetFileName(request.Url.AbsolutePath)))
                Return
            End If
            Select Case route
                Case "/api/values", "/client/getreportauth"
                    If Not known Then
                        response.AddHeader("errMsg", "1")
                        answer = "Регистрационный номер не найден."
                        Exit Select
                    End If
                    For Each key As String In {"asru", "asrp", "orsu", "orsp", "did", "annN", "dateOfPrice", "day", "products"}
                        If cfg.ContainsKey(key) AndAlso cfg(key) <> "" Then response.AddHeader(key, cfg(key))
                    Next
                    response.AddHeader("orsh", _self & "/ors")
                    If route = "/api/values" Then
                        Dim list As List(Of Dictionary(Of String, String)) = Volumes()
                        If list.Count > 0 Then response.AddHeader("updN", list.Max(Function(v) CInt(v("UpdateName"))).ToString)
                        answer = JsonSerializer.Serialize(list)
                    End If
                Case "/client/getfileserver"
                    Dim servers As String() = If(cfg.ContainsKey("fileServers") AndAlso cfg("fileServers") <> "", cfg("fileServers").Split(","c), {_self})
                    answer = servers.FirstOrDefault(Function(s) q("change") <> "True" OrElse s.TrimEnd("/"c) & "/db/" <> q("failed"), "")
                    response.AddHeader("fsu", cfg("fsu"))
                    response.AddHeader("fsp", cfg("fsp"))
                Case "/client/checktodokslog"
                    Dim task As String = Path.Combine(_data, "tasks", "kslog.txt")
                    If File.Exists(task) Then answer = JsonSerializer.Serialize(New With {.Id = 1, .Description = File.ReadAllText(task).Trim})
                Case "/client/uploadkslog"
                    File.WriteAllBytes(Path.Combine(_data, "received", "kslog.zip"), UploadedFile(body, request.ContentType))
                Case "/client/checktodoreg"
                    If Directory.GetFiles(Path.Combine(_data, "tasks"), "*.reg").Any Then answer = "2"
                Case "/client/downloadtodoreg"
                    Dim regFile As String = Directory.GetFiles(Path.Combine(_data, "tasks"), "*.reg").First
                    response.AddHeader("Content-Disposition", $"attachment; filename=""{Path.GetFileName(regFile)}""")
                    response.OutputStream.Write(File.ReadAllBytes(regFile))
                Case "/client/closetodo"
                    For Each task As String In Directory.GetFiles(Path.Combine(_data, "tasks"), If(q("id") = "1", "kslog.txt", "*.reg"))
                        File.Delete(task)
                    Next
                    Save("closed.txt", q("id"))
                Case "/client/failtodo"
                    Save("failed.txt", $"{form("id")}: {form("msg")}")
                Case "/client/healthcontrol"
                    File.WriteAllBytes(Path.Combine(_data, "received", "health.json"), body)
                Case "/client/report", "/client/notify", "/client/detail"
                    Save(route.Substring(8) & ".txt", String.Join("; ", form.AllKeys.Select(Function(k) $"{k}={form(k)}")))
                Case "/client/sessionend"
                    Save("sessionend.txt", q("client"))
                Case "/ors"
                    If Not Authorized(request, cfg("orsu"), cfg("orsp")) Then
                        response.StatusCode = 401
                        response.AddHeader("WWW-Authenticate", "Basic realm=""ors""")
                    Else
                        File.WriteAllBytes(Path.Combine(_data, "received", "ors.zip"), UploadedFile(body, request.ContentType))
                        answer = "OK"
                    End If
                Case Else
                    response.StatusCode = 404
            End Select
            response.OutputStream.Write(Encoding.UTF8.GetBytes(answer))
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            response.StatusCode = 500
        Finally
            response.Close()
        End Try
    End Sub

    ''' <summary>Отдача тома с Basic-авторизацией fsu/fsp и Range; throttle замедляет отдачу (мс на 1 КБ).</summary>
    Private Sub SendVolume(request As HttpListenerRequest, response As HttpListenerResponse, cfg As Dictionary(Of String, String), fileName As String)
        If Not Authorized(request, cfg("fsu"), cfg("fsp")) Then
            response.StatusCode = 401
            response.AddHeader("WWW-Authenticate", "Basic realm=""db""")
            Return
        End If
        If Not File.Exists(fileName) Then
            response.StatusCode = 404
            Return
        End If
        Dim content As Byte() = File.ReadAllBytes(fileName)
        Dim from As Integer = 0
        If Not String.IsNullOrEmpty(request.Headers("Range")) Then
            from = CInt(request.Headers("Range").Replace("bytes=", "").Split("-"c)(0))
            If from >= content.Length Then
                response.StatusCode = 416
                Return
            End If
            response.StatusCode = 206
            response.AddHeader("Content-Range", $"bytes {from}-{content.Length - 1}/{content.Length}")
        End If
        response.ContentLength64 = content.Length - from
        Dim throttle As Integer = If(cfg.ContainsKey("throttle") AndAlso cfg("throttle") <> "", CInt(cfg("throttle")), 0)
        For offset As Integer = from To content.Length - 1 Step 1024
            response.OutputStream.Write(content, offset, Math.Min(1024, content.Length - offset))
            response.OutputStream.Flush()
            If throttle > 0 Then Thread.Sleep(throttle)
        Next
    End Sub

End Module
