' Provides file-system and network helpers plus several property-only data classes.
' GetAvailableSpace reports free disk space in whole gibibytes for a local path, and turns every
' failure into Nothing. The delete and move helpers act only when their target exists, so a
' missing path is silently skipped. GetFreePort scans a port range and stops at the first port
' that IsPortAvailable clears against the current TCP connections, TCP listeners and UDP
' listeners.
Imports System.ComponentModel
Imports System.Console
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text.Json
Imports System.Threading
Imports Ionic.Zip
Imports Mono.Unix
Imports Mono.Unix.UnixFileSystemInfo
Imports BranoMex.Cross_platform
Imports BranoMex.JSONClasses

Partial Module Cross_platform

    ''' <summary>
    ''' Returns a nullable integer so that callers can tell "unknown" apart from zero free space.
    ''' </summary>
    Private Function GetAvailableSpace(targetPath As String) As Integer?
        Try
            If String.IsNullOrEmpty(targetPath) = False AndAlso Program.IsLocalPath(targetPath) Then
                Dim hdd = New DriveInfo(targetPath)
                ' AvailableFreeSpace is in bytes, and dividing by 1024 three times gives gibibytes
                ' as a Double, which is then rounded to an integer. For example, 5,905,580,032
                ' bytes is 5.5 GiB, which rounds half to even and becomes 6.
                Return hdd.AvailableFreeSpace / 1024 / 1024 / 1024
            End If
        Catch ex As Exception

        End Try
        ' Reached for an empty path, a path that fails Program.IsLocalPath, or any exception from
        ' DriveInfo.
        Return Nothing
    End Function
    Friend Sub DeleteDirectoryIfExists(d As String)
        If Directory.Exists(d) Then
            ' Recursive delete, so files and subdirectories inside d are removed too.
            Directory.Delete(d, True)
        End If
    End Sub

    ''' <summary>
    ''' Each entry is checked on its own, so missing directories in the list are skipped and the
    ''' rest are still deleted.
    ''' </summary>
    Friend Sub DeleteDirectoriesIfExist(lst As List(Of String))
        For Each d In lst
            If Directory.Exists(d) Then
                Directory.Delete(d, True)
            End If
        Next
    End Sub

    Friend Sub MoveFileIfExists(source As String, dest As String)
        If File.Exists(source) Then
            ' Without an overwrite argument, File.Move throws if dest already exists.
            File.Move(source, dest)
        End If
    End Sub

    ''' <summary>
    ''' The function has no declared return type, so it returns Object: the first free port as an
    ''' Integer, or Nothing. Both bounds are inclusive, and if startPort is greater than maxPort no
    ''' port is checked.
    ''' </summary>
    Friend Function GetFreePort(startPort As Integer, maxPort As Integer)
        For i = startPort To maxPort
            If IsPortAvailable(i) Then
                Return i
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Compares the port number only, ignoring the address, so a port in use on any local interface
    ''' counts as taken.
    ''' </summary>
    Friend Function IsPortAvailable(myPort As Integer) As Boolean
        Dim properties As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties()
        Dim tcpConnInfoArray() As TcpConnectionInformation = properties.GetActiveTcpConnections()
        For Each tcpInfo As TcpConnectionInformation In tcpConnInfoArray

            ' Only the local side of each connection is compared, so remote ports that equal
            ' myPort do not block it.
            If tcpInfo.LocalEndPoint.Port = myPort Then
                Return False
            End If
        Next

        Dim tcpEndPointArray() As IPEndPoint = properties.GetActiveTcpListeners()
        For Each tcpEPInfo As IPEndPoint In tcpEndPointArray
            If tcpEPInfo.Port = myPort Then
                Return False
            End If
        Next

        Dim udpEndPointArray() As IPEndPoint = properties.GetActiveUdpListeners()
        For Each udpEPInfo As IPEndPoint In udpEndPointArray
            If udpEPInfo.Port = myPort Then
                Return False
            End If
        Next

        Return True
    End Function

    Friend Class Netstat
        Public Property Port As String
        Public Property ProcessId As String
    End Class

    Friend Class Product
        Public Property Id As String
        Public Property Name As String
    End Class

    Friend Class DatabaseVolume
        Public Property FileName As String
        Public Property UpdateName As String
        Public Property FileSource As String
        Public Property DownloadMirror As String
        Public Property FileHash As String
        Public Property IsUpdated As Boolean
        Public Property CurrentSize As Long
        Public Property IsTemp As Boolean
    End Class

    Friend Class ToDoData
        Public Property Id As Integer
        Public Property Description As String
    End Class

    Friend Class SysInfoUploadResult

        Public Property Icon As String

        Public Property Name2 As String

        Public Property Info As String
    End Class

    Friend Class PKState
        Public Property DeviceId As String
        Public Property RegNumber As String
        Public Property State As String
        Public Property SInfoErr As String
        Public Property App As String
        Public Property Ver As String
        Public Property ProtectState As String
        Public Property Products As New List(Of Product)
        Public Property Warnings As String
        Public Property Html As String
        Public Property HtmlErr As String
        Public Property TrialDate As String
        Public Property OperDate As String
        Public Property ExtInfo As String
        ''' <summary>
        ''' These space fields use the same nullable type that GetAvailableSpace returns, so a
        ''' Nothing result can be stored as it is.
        ''' </summary>
        Public Property PKSpace As Integer?
        Public Property BaseSpace As Integer?
        Public Property OperupSpace As Integer?
        Public Property UpdateSpace As Integer?
        Public Property TempSpace As Integer?

        Public Property IsTemp As Boolean
    End Class

    Partial Friend Class ConnectControl
        ''' <summary>
        ''' Each counter is a Byte, so it can hold only values from 0 to 255.
        ''' </summary>
        Public Property NullData As Byte
        Public Property ConnectionReset As Byte
        Public Property ConnectionReset104 As Byte
        Public Property ConnectionTimedOut As Byte
        Public Property ConnectFailure As Byte
        Public Property ConnectionClosed As Byte
        Public Property KeepAliveFailure As Byte
        Public Property ReceiveFailure As Byte
        Public Property RequestCanceled As Byte
        Public Property SendFailure As Byte
        Public Property Timeout As Byte
        Public Property NameResolutionFailure As Byte
        Public Property InternalServerError As Byte
        Public Property BadGateway As Byte
        Public Property GatewayTimeout As Byte
        Public Property Unauthorized As Byte
        Public Property Forbidden As Byte
        Public Property ServiceUnavailable As Byte
        Public Property NotFound As Byte
        Public Property ResponseEndedPrematurely As Byte
        Public Property NoRouteToHost As Byte
        Public Property NullTrySequentially As Byte
        Public Property DisconnectTotal As Byte
        Public Property BytesAllAttempts As Long
        Public Property Msg As String
        Public Property IsValidDB As Boolean
    End Class

End Module
