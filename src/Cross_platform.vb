' Holds application-wide shared state as module-level fields: cultures, settings, a proxy, a
' cancellation source, cookies, timing stopwatches, path and identifier strings, status flags and
' download byte counters.
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json
Imports System.Threading

Partial Module Cross_platform
    ''' <summary>
    ''' 1024 * 64 is 65,536 bytes (64 KiB), fixed at compile time.
    ''' </summary>
    Friend Const _bufferSize As Integer = 1024 * 64  'make larger if your connection is faster (1 MB is good for gigabit)
    Friend Const _msgForError As String = "Вы можете отправить описание ошибки разработчику: support@vendor.example"
    Friend _defaultCulture As CultureInfo
    Friend _connCtrl As ConnectControl
    Friend _objLock As New Object
    ''' <summary>
    ''' Read once from the executing assembly when the module initializes.
    ''' </summary>
    Friend _thisVersion As Version = Assembly.GetExecutingAssembly.GetName.Version
    Friend _ruCulture As New CultureInfo("ru-RU")
    Friend _Settings As New Setting
    Friend _proxy As New WebProxy
    ''' <summary>
    ''' One shared source, so cancelling it signals every token taken from it.
    ''' </summary>
    Friend _token As New CancellationTokenSource
    Private _cookiesKS As New CookieContainer
    ''' <summary>
    ''' The three stopwatches start stopped; each must be started explicitly.
    ''' </summary>
    Friend _durationTotal As New Stopwatch
    Friend _durationAllDownload As New Stopwatch
    Friend _durationFileDownload As New Stopwatch
    Friend _appDirectory, _logFile, _pathAppConfig, _pathSrvData, _KServerPass As String
    Friend _distrID, _strGUID, _updNumber, _annualNumber As String
    Friend _resultMsg, _residueTime As String
    Friend _isGUI, _hasNAServers, _hasError, _notError, _isReportedSpeed As Boolean
    ''' <summary>
    ''' Long avoids overflow past about 2 GB; both start at zero.
    ''' </summary>
    Friend _totalBytes, _totalDownloaded As Long
    Friend _URIBase, _UserNameToBase, _PasswordToBase As String
    Friend _logKey, _logSrv As String
End Module
