Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace CW1
''' <summary>
''' The Keyer's command receiver: listens on a local UDP port (50444) and hands each datagram on
''' as one command line, e.g. "CW CQ TEST" as PRINERIO sends it.
''' </summary>
Public NotInheritable Class ClassRemoteConnectCommandListener
    Implements IDisposable

    Public Const DefaultPort As Integer = 50444

    ''' <summary>
    ''' Raised on a pool thread for every datagram; handlers marshal before touching controls.
    ''' </summary>
    Public Event CommandReceived(ByVal command As String)

    Private _udp As UdpClient
    Private _cts As CancellationTokenSource

    Public ReadOnly Property IsListening As Boolean
        Get
            Return _udp IsNot Nothing
        End Get
    End Property

    ''' <summary>Starts listening; returns "" or the reason it could not.</summary>
    Public Function Start(Optional ByVal port As Integer = DefaultPort) As String
        StopListening()
        Try
            _udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        Catch ex As SocketException
            Return $"UDP PORT {port} IS IN USE BY ANOTHER PROGRAM"
        End Try
        _cts = New CancellationTokenSource()
        Dim token = _cts.Token
        Dim client = _udp
        Task.Run(Function() ReceiveLoopAsync(client, token))
        Return ""
    End Function

    Public Sub StopListening()
        Try : _cts?.Cancel() : Catch : End Try
        Try : _udp?.Dispose() : Catch : End Try
        _cts = Nothing
        _udp = Nothing
    End Sub

    Private Async Function ReceiveLoopAsync(ByVal client As UdpClient, ByVal token As CancellationToken) As Task
        While Not token.IsCancellationRequested
            Dim result As UdpReceiveResult
            Try
                result = Await client.ReceiveAsync().ConfigureAwait(False)
            Catch
                ' The socket was closed by StopListening.
                Exit While
            End Try
            Dim command As String = Text.Encoding.UTF8.GetString(result.Buffer).Trim()
            Try
                RaiseEvent CommandReceived(command)
            Catch
            End Try
        End While
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopListening()
    End Sub

End Class
End Namespace
