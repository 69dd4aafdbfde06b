Imports System.Collections.Concurrent
Imports System.Net.Sockets

Namespace CW1
''' <summary>
''' Keys a FlexRadio over its TCP control port (4992): commands go out as "C&lt;seq&gt;|&lt;command&gt;"
''' lines: "cw key 1" / "cw key 0" for the keying, "xmit 1" / "xmit 0" for PTT and
''' "cwx send" for text that the radio keys itself. The radio's own lines are read and dropped.
''' </summary>
Public NotInheritable Class ClassFlexKeyerService
    Implements IDisposable

    Public Event Log(message As String)
    Public Event StateChanged(connected As Boolean, detail As String)

    Private ReadOnly _host As String
    Private ReadOnly _port As Integer
    Private _client As TcpClient
    Private _writer As IO.StreamWriter
    Private ReadOnly _writeLock As New Threading.SemaphoreSlim(1, 1)
    Private _sequence As Integer
    Private _timings As New BlockingCollection(Of (TimingType As Integer, Us As Long))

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
        If _host = "" Then Return "Enter the FlexRadio's address."
        Dim client As New TcpClient() With {.NoDelay = True}
        Try
            Await client.ConnectAsync(_host, _port).ConfigureAwait(False)
        Catch ex As SocketException
            client.Dispose()
            Return String.Format("Could not reach the FlexRadio at {0} ({1}).", Endpoint, ex.Message)
        End Try
        _client = client
        _writer = New IO.StreamWriter(client.GetStream(), New Text.UTF8Encoding(False)) With {.NewLine = vbLf}
        _timings = New BlockingCollection(Of (TimingType As Integer, Us As Long))
        Dim timings = _timings
        Dim unused = Task.Run(Function() ReadLoopAsync(client))
        Dim unused2 = Task.Run(Function() KeyLoopAsync(timings))
        RaiseEvent StateChanged(True, Endpoint)
        Return ""
    End Function

    Public Sub Disconnect()
        Dim client = _client
        _client = Nothing
        _writer = Nothing
        _timings.CompleteAdding()
        If client Is Nothing Then Return
        Try : client.Dispose() : Catch : End Try
        RaiseEvent StateChanged(False, Endpoint)
    End Sub

    Public Function KeyAsync(down As Boolean) As Task
        Return SendCommandAsync(If(down, "cw key 1", "cw key 0"))
    End Function

    Public Function SetPttAsync(isOn As Boolean) As Task
        Return SendCommandAsync(If(isOn, "xmit 1", "xmit 0"))
    End Function

    Public Function SendTextAsync(text As String) As Task
        Return SendCommandAsync("cwx send """ & If(text, "").Replace("""", "").Replace(" ", Chr(127)) & """")
    End Function

    ''' <summary>Queues a keyed element (type 0) or pause (type 1); they key the radio in real time.</summary>
    Public Sub QueueTiming(timingType As Integer, microSeconds As Long)
        If Not _timings.IsAddingCompleted Then _timings.Add((timingType, microSeconds))
    End Sub

    Private Async Function KeyLoopAsync(timings As BlockingCollection(Of (TimingType As Integer, Us As Long))) As Task
        For Each timing In timings.GetConsumingEnumerable()
            If timing.TimingType = 0 Then Await KeyAsync(True).ConfigureAwait(False)
            Await Task.Delay(TimeSpan.FromTicks(timing.Us * 10)).ConfigureAwait(False)
            If timing.TimingType = 0 Then Await KeyAsync(False).ConfigureAwait(False)
        Next
    End Function

    Private Async Function SendCommandAsync(command As String) As Task
        Dim writer = _writer
        If writer Is Nothing Then Return
        Await _writeLock.WaitAsync().ConfigureAwait(False)
        Try
            _sequence += 1
            Await writer.WriteLineAsync(String.Format("C{0}|{1}", _sequence, command)).ConfigureAwait(False)
            Await writer.FlushAsync().ConfigureAwait(False)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
            RaiseEvent Log("FlexRadio: " & ex.Message)
        Finally
            _writeLock.Release()
        End Try
    End Function

    Private Async Function ReadLoopAsync(client As TcpClient) As Task
        Try
            Dim reader As New IO.StreamReader(client.GetStream())
            While Await reader.ReadLineAsync().ConfigureAwait(False) IsNot Nothing
            End While
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
        If ReferenceEquals(_client, client) Then
            RaiseEvent Log("The FlexRadio closed the connection.")
            Disconnect()
        End If
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Disconnect()
    End Sub

End Class
End Namespace
