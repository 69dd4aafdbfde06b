Imports System.Net.Sockets

Namespace CW1
''' <summary>
''' Keys an Elecraft K4 over its remote TCP port (9205) with its text commands: "KY text;" sends
''' CW that the radio keys itself, "TX;" / "RX;" switch PTT. The radio's own lines are read and
''' dropped.
''' </summary>
Public NotInheritable Class ClassK4KeyerService
    Implements IDisposable

    Public Event Log(message As String)
    Public Event StateChanged(connected As Boolean, detail As String)

    Private ReadOnly _host As String
    Private ReadOnly _port As Integer
    Private _client As TcpClient
    Private _writer As IO.StreamWriter
    Private ReadOnly _writeLock As New Threading.SemaphoreSlim(1, 1)

    Public Sub New(host As String, port As Integer)
        _host = If(host, "")
        _port = port
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _writer IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property Endpoint As String
        Get
            Return String.Format("{0}:{1}", _host, _port)
        End Get
    End Property

    ''' <summary>Connects; returns "" or the reason it could not.</summary>
    Public Async Function ConnectAsync() As Task(Of String)
        Disconnect()
        If _host = "" Then Return "Enter the K4's address."
        Dim client As New TcpClient() With {.NoDelay = True}
        Try
            Await client.ConnectAsync(_host, _port).ConfigureAwait(False)
        Catch ex As SocketException
            client.Dispose()
            Return String.Format("Could not reach the K4 at {0} ({1}).", Endpoint, ex.Message)
        End Try
        _client = client
        _writer = New IO.StreamWriter(client.GetStream(), New Text.UTF8Encoding(False)) With {.NewLine = vbLf}
        Dim unused = Task.Run(Function() ReadLoopAsync(client))
        RaiseEvent StateChanged(True, Endpoint)
        Return ""
    End Function

    Public Sub Disconnect()
        Dim client = _client
        _client = Nothing
        _writer = Nothing
        If client Is Nothing Then Return
        Try : client.Dispose() : Catch : End Try
        RaiseEvent StateChanged(False, Endpoint)
    End Sub

    Public Function SendTextAsync(text As String) As Task
        Return SendCommandAsync("KY " & If(text, "").Replace(";", "") & ";")
    End Function

    Public Function SetPttAsync(isOn As Boolean) As Task
        Return SendCommandAsync(If(isOn, "TX;", "RX;"))
    End Function

    Private Async Function SendCommandAsync(command As String) As Task
        Dim writer = _writer
        If writer Is Nothing Then Return
        Await _writeLock.WaitAsync().ConfigureAwait(False)
        Try
            Await writer.WriteAsync(command).ConfigureAwait(False)
            Await writer.FlushAsync().ConfigureAwait(False)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
            RaiseEvent Log("K4: " & ex.Message)
        Finally
            _writeLock.Release()
        End Try
    End Function

    Private Async Function ReadLoopAsync(client As TcpClient) As Task
        Try
            Dim reader As New IO.StreamReader(client.GetStream())
            Dim buffer(255) As Char
            While Await reader.ReadAsync(buffer, 0, buffer.Length).ConfigureAwait(False) > 0
            End While
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
        If ReferenceEquals(_client, client) Then
            RaiseEvent Log("The K4 closed the connection.")
            Disconnect()
        End If
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Disconnect()
    End Sub

End Class
End Namespace
