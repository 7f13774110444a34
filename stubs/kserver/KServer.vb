' Stand-in (stubs/) for the document system's KServer. Run: kserver <port> [password]. Built with
' AssemblyName kserver so that its process is named kserver. /serverstatus answers the state (0 maintenance,
' 1 starting, 2 stopping, 3 running); ?action=stop|start&pass= passes through 2 or 1 for a second.
' /sysinfo/si_save_request gives the system report: type=xml, type=html, or without type a zip.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text

''' <summary>
''' Requests are served one at a time on the listening thread, and the status is a single module
''' field that ChangeState sets to the passing value and a delayed task overwrites a second later.
''' Report dates are relative to today: the license ends 20 days ahead, and the two updates fall 50
''' and 40 days back.
''' </summary>
Module KServer
    Private _state As Integer = 3

    Sub Main(args As String())
        Dim password As String = If(args.Length > 1, args(1), "")
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{args(0)}/")
        listener.Start()
        Console.WriteLine($"kserver: http://127.0.0.1:{args(0)}")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim q As Specialized.NameValueCollection = context.Request.QueryString
            Console.WriteLine($"{context.Request.HttpMethod} {context.Request.RawUrl}")
            Dim answer As Byte() = {}
            Select Case context.Request.Url.AbsolutePath.TrimEnd("/"c)
                Case "/serverstatus"
                    If q("action") <> "" AndAlso q("pass") <> password Then
                        context.Response.StatusCode = 403
                    ElseIf q("action") = "stop" Then
                        ChangeState(2, 0)
                    ElseIf q("action") = "start" Then
                        ChangeState(1, 3)
                    End If
                    answer = Encoding.UTF8.GetBytes(CStr(_state))
                Case "/sysinfo/si_save_request"
                    Select Case q("type")
                        Case "xml"
                            answer = Encoding.UTF8.GetBytes(Report())
                        Case "html"
                            answer = Encoding.UTF8.GetBytes($"<html><body><pre>{WebUtility.HtmlEncode(Report())}</pre></body></html>")
                        Case Else
                            Using ms As New MemoryStream
                                Using zip As New ZipArchive(ms, ZipArchiveMode.Create)
                                    Using writer As New StreamWriter(zip.CreateEntry("report.xml").Open)
                                        writer.Write(Report())
                                    End Using
                                End Using
                                answer = ms.ToArray
                            End Using
                    End Select
                Case Else
                    context.Response.StatusCode = 404
            End Select
            context.Response.OutputStream.Write(answer)
            context.Response.Close()
        Loop
    End Sub

    Private Sub ChangeState(passing As Integer, final As Integer)
        _state = passing
        Task.Delay(1000).ContinueWith(Sub(t) _state = final)
    End Sub

    ''' <summary>Отчёт с блоками about, registration, licenses, operupdates и products; даты в коротком формате культуры машины.</summary>
    Private Function Report() As String
        Dim pattern As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        Return $"<?xml version=""1.0"" encoding=""utf-8""?>
<report>
  <block name=""about""><version>6.4.2</version><application>/opt/ks/kserver.exe</application></block>
  <block name=""registration""><protect><state>Защита в порядке.</state></protect></block>
  <block name=""licenses""><license volume=""100001"" end=""{Date.Today.AddDays(20).ToString(pattern, CultureInfo.InvariantCulture)}""/></block>
  <block name=""operupdates""><catalogs><catalog name=""/docs""><operuppackets>
    <packet><name>Информация для пользователя</name><updatedates>
      <update><date>{Date.Today.AddDays(-50).ToString(pattern, CultureInfo.InvariantCulture)}</date></update>
      <update><date>{Date.Today.AddDays(-40).ToString(pattern, CultureInfo.InvariantCulture)}</date></update>
    </updatedates></packet>
  </operuppackets></catalog></catalogs></block>
  <block name=""products""><product code=""100"" name=""Нормативные документы""/><product code=""200"" name=""Стандарты""/></block>
</report>"
    End Function

End Module
