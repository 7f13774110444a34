' Keeps per-reason counts of connection failures and formats the nonzero ones as one summary line.
' It also holds a single INI entry and a block of bindable connection, path and schedule settings.
' Most of those settings raise PropertyChanged when set. Finally, it sends a one-shot session-end
' request for the current client GUID. The counters are filled by AddDisconnect and only read back
' by GetDisconnects, so both must know the same set of reason names for a reason to show up in the
' summary.
#If _WINDOWS Then
Imports Microsoft.Win32
Imports System.Management
#End If

Imports System.Net

Imports Ionic.Zip
Imports ICSharpCode.SharpZipLib

Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.ComponentModel
Imports System.Threading
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Partial Module Cross_platform

    Partial Friend Class ConnectControl

        ''' <summary>
        ''' Maps a reason string to exactly one counter and adds one to it. A string that matches no
        ''' Case, including Nothing or an empty string, falls through the Select Case and changes
        ''' nothing. A new reason therefore needs a Case here, a counter, and a block in
        ''' GetDisconnects, or it is silently dropped.
        ''' </summary>
        Public Sub AddDisconnect(reason As String)
            Select Case reason
                Case "NullData"
                    NullData += 1
                Case "ConnectionReset"
                    [ConnectionReset] += 1
                ' "ConnectionReset104" is a separate key from "ConnectionReset". Each has its own
                ' counter, and neither call touches the other.
                Case "ConnectionReset104"
                    [ConnectionReset104] += 1
                Case "ConnectionTimedOut"
                    [ConnectionTimedOut] += 1
                Case "ConnectFailure"
                    [ConnectFailure] += 1
                Case "ConnectionClosed"
                    [ConnectionClosed] += 1
                Case "KeepAliveFailure"
                    [KeepAliveFailure] += 1
                Case "ReceiveFailure"
                    [ReceiveFailure] += 1
                Case "RequestCanceled"
                    [RequestCanceled] += 1
                Case "SendFailure"
                    [SendFailure] += 1
                Case "Timeout"
                    [Timeout] += 1
                Case "NameResolutionFailure"
                    [NameResolutionFailure] += 1
                Case "InternalServerError"
                    [InternalServerError] += 1
                Case "BadGateway"
                    [BadGateway] += 1
                Case "GatewayTimeout"
                    [GatewayTimeout] += 1
                Case "Unauthorized"
                    [Unauthorized] += 1
                Case "Forbidden"
                    [Forbidden] += 1
                Case "ServiceUnavailable"
                    [ServiceUnavailable] += 1
                Case "NotFound"
                    [NotFound] += 1
                Case "ResponseEndedPrematurely"
                    [ResponseEndedPrematurely] += 1
                Case "NoRouteToHost"
                    [NoRouteToHost] += 1
            End Select
        End Sub
        ''' <summary>
        ''' Builds a comma-separated "Name - count" list covering only counters above zero, always
        ''' in the fixed order of the blocks below. It returns an empty string when every counter is
        ''' zero. Example: NullData = 2, Timeout = 1, all others 0 gives "NullData - 2, Timeout -
        ''' 1".
        ''' </summary>
        Public Function GetDisconnects() As String
            Dim c As String = ""
            ' The first possible entry needs no separator because c is still empty at this point.
            If NullData > 0 Then c = $"NullData - {NullData}"
            If ConnectionReset > 0 Then
                ' The separator is added only when something is already in c, so the result never
                ' starts with ", " no matter which counters are zero.
                If c.Length > 0 Then c &= ", "
                c &= $"ConnectionReset - {ConnectionReset}"
            End If
            If ConnectionReset104 > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"ConnectionReset104 - {ConnectionReset104}"
            End If
            If ConnectionTimedOut > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"ConnectionTimedOut - {ConnectionTimedOut}"
            End If
            If ConnectFailure > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"ConnectFailure - {ConnectFailure}"
            End If
            If ConnectionClosed > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"ConnectionClosed - {ConnectionClosed}"
            End If
            If KeepAliveFailure > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"KeepAliveFailure - {KeepAliveFailure}"
            End If
            If ReceiveFailure > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"ReceiveFailure - {ReceiveFailure}"
            End If
            If RequestCanceled > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"RequestCanceled - {RequestCanceled}"
            End If
            If SendFailure > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"SendFailure - {SendFailure}"
            End If
            If [Timeout] > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"Timeout - {[Timeout]}"
            End If
            If NameResolutionFailure > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"NameResolutionFailure - {NameResolutionFailure}"
            End If
            If InternalServerError > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"InternalServerError - {InternalServerError}"
            End If
            If BadGateway > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"BadGateway - {BadGateway}"
            End If
            If [GatewayTimeout] > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"GatewayTimeout - {GatewayTimeout}"
            End If
            If Unauthorized > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"Unauthorized - {Unauthorized}"
            End If
            If Forbidden > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"Forbidden - {Forbidden}"
            End If
            If ServiceUnavailable > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"ServiceUnavailable - {ServiceUnavailable}"
            End If
            If NotFound > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"NotFound - {NotFound}"
            End If
            If ResponseEndedPrematurely > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"ResponseEndedPrematurely - {ResponseEndedPrematurely}"
            End If
            If NoRouteToHost > 0 Then
                If c.Length > 0 Then c &= ", "
                c &= $"NoRouteToHost - {NoRouteToHost}"
            End If

            ' The result is built fresh on each call and reads the counters without resetting
            ' them, so repeated calls report running totals.
            Return c
        End Function
    End Class

    ''' <summary>
    ''' Holds one INI entry. ToString renders it as "[Section] Key = Value", e.g. Section "Main",
    ''' Key "Port", Value "80" gives "[Main] Port = 80". Nothing values render as empty text inside
    ''' that layout.
    ''' </summary>
    Friend Class IniValue
        Property Section As String
        Property Key As String
        Property Value As String

        Public Overrides Function ToString() As String
            Return $"[{Section}] {Key} = {Value}"
        End Function
    End Class

    ''' <summary>
    ''' Holds settings meant for data binding. Each notifying setter first stores the value and then
    ''' raises PropertyChanged with the property's name as a literal string. That literal must stay
    ''' equal to the property name, or bound listeners will not match it.
    ''' </summary>
    Friend Class Setting
        Implements INotifyPropertyChanged

        Private _KServerURL As String
        Private _RegNumber As String
        Private _ProxyAuto As Boolean
        Private _ProxyServer As String
        Private _ProxyUser As String
        Private _URL As String
        Private _PathToPK As String
        Private _PathToBase As String
        Private _PathToOperup As String
        Private _PathToUpdate As String
        Private _IsTemp As Boolean
        Private _PathToTemp As String
        ''' <summary>
        ''' Start time is kept as two Byte fields. The setters store whatever Byte they receive.
        ''' </summary>
        Private _StartHours As Byte
        Private _StartMinutes As Byte
        Private _IgnoreAnnualUpd As Boolean
        Private _CleanBaseFolder As Boolean
        Private _StopAllServers As Boolean
        Private _ProxyPassword As String

        Property [ProxyAuto] As Boolean
            Get
                Return _ProxyAuto
            End Get
            Set(value As Boolean)
                _ProxyAuto = value
                ' The event is raised after the field is assigned, so a handler that reads
                ' ProxyAuto sees the new value.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProxyAuto"))
            End Set
        End Property
        Property [ProxyServer] As String
            Get
                Return _ProxyServer
            End Get
            Set(value As String)
                ' The value passes through ParseUri before storing. The getter therefore returns
                ' ParseUri's result, which need not equal the string that was assigned.
                _ProxyServer = ParseUri(value)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProxyServer"))
            End Set
        End Property
        Property [ProxyUser] As String
            Get
                Return _ProxyUser
            End Get
            Set(value As String)
                _ProxyUser = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProxyUser"))
            End Set
        End Property
        ''' <summary>
        ''' This setter only stores the value and raises no PropertyChanged. Listeners subscribed to
        ''' that event are not told when ProxyPassword changes.
        ''' </summary>
        Property [ProxyPassword] As String
            Get
                Return _ProxyPassword
            End Get
            Set(value As String)
                _ProxyPassword = value
            End Set
        End Property

        Property [URL] As String
            Get
                Return _URL
            End Get
            Set(value As String)
                ' Like ProxyServer, URL stores the ParseUri result rather than the raw input.
                _URL = ParseUri(value)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("URL"))
            End Set
        End Property
        Property [RegNumber] As String
            Get
                Return _RegNumber
            End Get
            Set(value As String)
                _RegNumber = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RegNumber"))
            End Set
        End Property
        Property [PathToPK] As String
            Get
                Return _PathToPK
            End Get
            Set(value As String)
                _PathToPK = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PathToPK"))
            End Set
        End Property
        Property [PathToBase] As String
            Get
                Return _PathToBase
            End Get
            Set(value As String)
                _PathToBase = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PathToBase"))
            End Set
        End Property
        Property [PathToOperup] As String
            Get
                Return _PathToOperup
            End Get
            Set(value As String)
                _PathToOperup = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PathToOperup"))
            End Set
        End Property
        Property [PathToUpdate] As String
            Get
                Return _PathToUpdate
            End Get
            Set(value As String)
                _PathToUpdate = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PathToUpdate"))
            End Set
        End Property
        Property [KServerURL] As String
            Get
                Return _KServerURL
            End Get
            Set(value As String)
                ' KServerURL also goes through ParseUri before it is stored and announced.
                _KServerURL = ParseUri(value)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("KServerURL"))
            End Set
        End Property
        Property [IsTemp] As Boolean
            Get
                Return _IsTemp
            End Get
            Set(value As Boolean)
                _IsTemp = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsTemp"))
            End Set
        End Property
        Property [PathToTemp] As String
            Get
                Return _PathToTemp
            End Get
            Set(value As String)
                _PathToTemp = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PathToTemp"))
            End Set
        End Property
        Property [IgnoreAnnualUpd] As Boolean
            Get
                Return _IgnoreAnnualUpd
            End Get
            Set(value As Boolean)
                _IgnoreAnnualUpd = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IgnoreAnnualUpd"))
            End Set
        End Property
        Property [CleanBaseFolder] As Boolean
            Get
                Return _CleanBaseFolder
            End Get
            Set(value As Boolean)
                _CleanBaseFolder = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CleanBaseFolder"))
            End Set
        End Property
        Property [StopAllServers] As Boolean
            Get
                Return _StopAllServers
            End Get
            Set(value As Boolean)
                _StopAllServers = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StopAllServers"))
            End Set
        End Property
        Property [StartHours] As Byte
            Get
                Return _StartHours
            End Get
            Set(value As Byte)
                _StartHours = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartHours"))
            End Set
        End Property
        Property [StartMinutes] As Byte
            Get
                Return _StartMinutes
            End Get
            Set(value As Byte)
                _StartMinutes = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartMinutes"))
            End Set
        End Property
        ''' <summary>
        ''' These auto-properties have no backing logic and raise no PropertyChanged. Binding to
        ''' them shows only the value present when the binding reads it.
        ''' </summary>
        Public Property [UseDate] As DateTime
        Public Property [UseCount] As Byte
        Public Property [SiDate] As DateTime
        Public Property [SiCount] As Byte

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Raises PropertyChanged for any given name. The setters above raise the event directly
        ''' instead of calling this.
        ''' </summary>
        Private Sub OnPropertyChanged(v As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(v))
        End Sub

    End Class

    ''' <summary>
    ''' Tells the server that the current client session has ended. As an Async Sub it returns to
    ''' the caller at the first Await, so callers cannot wait for it or see its outcome.
    ''' </summary>
    Friend Async Sub SessionEnd(url As String)
        ' Every exception, including an invalid url or a failed request, is caught and ignored. On
        ' failure _strGUID keeps its value, so a later call can send the same session end again.
        Try
            ' Does nothing when no session GUID is set, so calling it twice after a success sends
            ' only one request.
            If String.IsNullOrWhiteSpace(_strGUID) Then Return
            Using c As New WebClient
                ' Uses the shared _proxy and decodes the response as UTF-8. The response body
                ' itself is discarded.
                c.Proxy = _proxy : c.Encoding = System.Text.Encoding.UTF8
                ' CombineUri joins the base url with the relative "Client/SessionEnd" path. The
                ' current GUID goes in the client query parameter.
                Await c.DownloadStringTaskAsync(New Uri(CombineUri(url, $"Client/SessionEnd?client={_strGUID}")))
                ' Cleared only after the request completes without throwing, so a successful
                ' session end is never reported twice.
                _strGUID = String.Empty
            End Using
        Catch ex As Exception

        End Try
    End Sub
End Module
