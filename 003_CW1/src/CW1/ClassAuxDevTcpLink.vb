Imports System.Net.Sockets
Imports System.Threading

Namespace CW1
''' <summary>
''' The TCP connection of an aux device behind its network serial server: connects with a
''' timeout, runs the device's session on the stream, and when the connection fails or ends,
''' reports the device unreachable and tries again after a pause, until cancelled.
''' </summary>
Friend NotInheritable Class ClassAuxDevTcpLink

    Private Const ConnectTimeoutMs As Integer = 3000
    Private Const RetryMs As Integer = 10000

    Public ReadOnly Property Host As String
    Public ReadOnly Property Port As Integer
    Private ReadOnly _deviceName As String
    Private ReadOnly _debug As Action(Of String)
    Private ReadOnly _sendFailed As Action(Of String)
    Private _client As TcpClient
    Private _stream As NetworkStream

    Public Sub New(host As String, port As Integer, deviceName As String, debug As Action(Of String), sendFailed As Action(Of String))
        Me.Host = host
        Me.Port = port
        _deviceName = deviceName
        _debug = debug
        _sendFailed = sendFailed
    End Sub

    ''' <summary>Connects, calls connected, then runs the session until it returns; after that,
    ''' or a failure, closes the connection, hands "No connection to host:port - " and the
    ''' lost text to lost and waits before the next try.</summary>
    Public Async Function RunAsync(ct As CancellationToken, connected As Action,
                                   session As Func(Of NetworkStream, Task), lostText As String, lost As Action(Of String)) As Task
        While Not ct.IsCancellationRequested
            Try
                _client = New TcpClient()
                Dim connect As Task = _client.ConnectAsync(Host, Port)
                If Await Task.WhenAny(connect, Task.Delay(ConnectTimeoutMs, ct)).ConfigureAwait(False) IsNot connect Then Throw New TimeoutException()
                Await connect.ConfigureAwait(False)
                _stream = _client.GetStream()
                connected()
                _debug($"{_deviceName}: connected to {Host}:{Port}.")
                Await session(_stream).ConfigureAwait(False)
            Catch ex As Exception When Not ct.IsCancellationRequested
                _debug($"{_deviceName}: {Host}:{Port} - {ex.Message}")
            End Try
            Close()
            If ct.IsCancellationRequested Then Exit While
            lost($"No connection to {Host}:{Port} - {lostText}")
            Try
                Await Task.Delay(RetryMs, ct).ConfigureAwait(False)
            Catch
                Exit While
            End Try
        End While
    End Function

    ''' <summary>Writes the text as ASCII while connected.</summary>
    Public Sub Send(line As String)
        Try
            Dim data As Byte() = Text.Encoding.ASCII.GetBytes(line)
            _stream?.Write(data, 0, data.Length)
        Catch ex As Exception
            _sendFailed($"Send failed: {ex.Message}")
        End Try
    End Sub

    Public Sub Close()
        Try : _stream?.Dispose() : Catch : End Try
        Try : _client?.Close() : Catch : End Try
        _stream = Nothing
        _client = Nothing
    End Sub

End Class
End Namespace
