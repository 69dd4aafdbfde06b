Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace CW1
''' <summary>
''' The station end of a CW Link: listens on a TCP port (7373 by default) for one operator at a
''' time. The operator's first line is "HELLO &lt;link password&gt;"; after "&lt;B2B:HELLO ok&gt;" it
''' sends its keying as Box TX lines ("TX:seq type µs", type 0 a key-down, 1 the pause after
''' it), "PTT:ON" / "PTT:OFF", and Box state lines for the peer ("&lt;B2B:PEER ...&gt;").
''' Events are raised on pool threads; handlers marshal before touching controls.
''' </summary>
Public NotInheritable Class ClassB2bHostService
    Implements IDisposable

    Public Event Log(message As String)
    Public Event ClientChanged(connected As Boolean, peer As String)
    Public Event TimingReceived(timingType As Integer, microSeconds As Long)
    Public Event TextReceived(text As String)
    Public Event PttChanged(isOn As Boolean)
    Public Event ControlLineReceived(line As String)

    Private ReadOnly _port As Integer
    Private ReadOnly _authKey As String
    Private ReadOnly _stationType As String
    Private _listener As TcpListener
    Private _cts As CancellationTokenSource
    Private _writer As IO.StreamWriter
    Private ReadOnly _lineWriter As New ClassLinkLineWriter()
    Private ReadOnly _decoder As New ElementReader()
    Private _idleTimer As Timer

    ''' <summary>After this long without keying the last word of an over is read.</summary>
    Public Const OverIdleMs As Integer = 1000

    Public Sub New(port As Integer, authKey As String, stationType As String)
        _port = port
        _authKey = If(authKey, "")
        _stationType = If(stationType, "")
    End Sub

    Public Property EdgesReceived As Integer
    Public Property PttOn As Boolean

    Public ReadOnly Property IsClientConnected As Boolean
        Get
            Return _writer IsNot Nothing
        End Get
    End Property

    ''' <summary>Starts listening on all addresses; returns "" or the reason it could not.</summary>
    Public Function Start() As String
        [Stop]()
        Try
            _listener = New TcpListener(IPAddress.Any, _port)
            _listener.Start()
        Catch ex As SocketException
            _listener = Nothing
            Return String.Format("Port {0} is in use by another program ({1}).", _port, ex.Message)
        End Try
        _cts = New CancellationTokenSource()
        Dim listener = _listener, token = _cts.Token
        Task.Run(Function() AcceptLoopAsync(listener, token))
        RaiseEvent Log(String.Format("Waiting for the operator on port {0}.", _port))
        Return ""
    End Function

    Public Sub [Stop]()
        Try : _cts?.Cancel() : Catch : End Try
        Try : _listener?.Stop() : Catch : End Try
        Try : _writer?.BaseStream.Dispose() : Catch : End Try
        _cts = Nothing
        _listener = Nothing
        _writer = Nothing
    End Sub

    ''' <summary>Sends a Box state line to the operator; nothing happens while none is linked.</summary>
    Public Async Function SendControlLineAsync(line As String) As Task
        Await WriteLineAsync(line).ConfigureAwait(False)
    End Function

    Private Function WriteLineAsync(line As String) As Task
        Return _lineWriter.WriteAsync(_writer, Function() line & vbLf)
    End Function

    Private Async Function AcceptLoopAsync(listener As TcpListener, token As CancellationToken) As Task
        While Not token.IsCancellationRequested
            Dim client As TcpClient
            Try
                client = Await listener.AcceptTcpClientAsync().ConfigureAwait(False)
            Catch
                Exit While
            End Try
            client.NoDelay = True
            Await ServeAsync(client, token).ConfigureAwait(False)
        End While
    End Function

    ''' <summary>One operator session, until it hangs up or the service stops.</summary>
    Private Async Function ServeAsync(client As TcpClient, token As CancellationToken) As Task
        Dim peer = client.Client.RemoteEndPoint.ToString()
        Using client
            Dim stream = client.GetStream()
            Dim reader As New IO.StreamReader(stream, Text.Encoding.UTF8)
            Dim writer As New IO.StreamWriter(stream, New Text.UTF8Encoding(False)) With {.NewLine = vbLf}
            Dim hello = Await reader.ReadLineAsync().ConfigureAwait(False)
            If hello Is Nothing OrElse Not hello.StartsWith("HELLO", StringComparison.Ordinal) OrElse
               hello.Substring(5).Trim() <> _authKey Then
                Await writer.WriteLineAsync("<B2B:DENIED wrong link password>").ConfigureAwait(False)
                Await writer.FlushAsync().ConfigureAwait(False)
                RaiseEvent Log(String.Format("Refused {0}: wrong link password.", peer))
                Return
            End If
            _writer = writer
            SyncLock _decoder
                _decoder.Flush()
            End SyncLock
            Await WriteLineAsync(String.Format("<B2B:HELLO ok station={0}>", _stationType)).ConfigureAwait(False)
            RaiseEvent ClientChanged(True, peer)
            Try
                While Not token.IsCancellationRequested
                    Dim line = Await reader.ReadLineAsync().ConfigureAwait(False)
                    If line Is Nothing Then Exit While
                    HandleLine(line.Trim())
                End While
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
            End Try
            If ReferenceEquals(_writer, writer) Then _writer = Nothing
            ' A link that drops while PTT is on lets the radio go back to receive.
            If PttOn Then
                PttOn = False
                RaiseEvent PttChanged(False)
            End If
            FlushText(Nothing)
            RaiseEvent ClientChanged(False, peer)
        End Using
    End Function

    Private Sub HandleLine(line As String)
        If line.StartsWith("TX:", StringComparison.Ordinal) Then
            Dim parts = line.Substring(3).Split(" "c)
            Dim timingType As Integer, us As Long
            If parts.Length < 3 OrElse Not Integer.TryParse(parts(1), timingType) OrElse Not Long.TryParse(parts(2), us) Then Return
            If timingType = 0 Then EdgesReceived += 1
            RaiseEvent TimingReceived(timingType, us)
            Dim text As String
            SyncLock _decoder
                text = _decoder.Add(timingType, us)
            End SyncLock
            If text <> "" Then RaiseEvent TextReceived(text)
            If _idleTimer Is Nothing Then _idleTimer = New Timer(AddressOf FlushText)
            _idleTimer.Change(OverIdleMs, Timeout.Infinite)
        ElseIf line = "PTT:ON" OrElse line = "PTT:OFF" Then
            ' A PTT change ends the over: its last word is read now.
            FlushText(Nothing)
            PttOn = (line = "PTT:ON")
            RaiseEvent PttChanged(PttOn)
        ElseIf line.StartsWith("PING:", StringComparison.Ordinal) Then
            Dim unused = WriteLineAsync("<PONG " & line.Substring(5) & ">")
        ElseIf line <> "" Then
            RaiseEvent ControlLineReceived(line)
        End If
    End Sub

    Private Sub FlushText(state As Object)
        Dim rest As String
        SyncLock _decoder
            rest = _decoder.Flush()
        End SyncLock
        If rest <> "" Then RaiseEvent TextReceived(rest)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        _idleTimer?.Dispose()
    End Sub

    ''' <summary>
    ''' Reads the arriving timings back as text for the log a word at a time: the shortest timing
    ''' so far is one unit; a mark over two units is a dash; a pause of two units ends a character,
    ''' of five a word. A word is read when it ends, so that its unit is known by then.
    ''' </summary>
    Private NotInheritable Class ElementReader
        Private ReadOnly _timings As New List(Of (TimingType As Integer, Us As Long))
        Private _unitUs As Long = Long.MaxValue

        ''' <summary>Takes one timing; returns the word it ends, with its space, or "".</summary>
        Friend Function Add(timingType As Integer, us As Long) As String
            If us <= 0 Then Return ""
            _unitUs = Math.Min(_unitUs, us)
            _timings.Add((timingType, us))
            If timingType = 0 OrElse us < 5 * _unitUs Then Return ""
            Return Flush() & " "
        End Function

        ''' <summary>The characters of the timings so far, read with the unit known now.</summary>
        Friend Function Flush() As String
            Dim text As New Text.StringBuilder(), pattern As New Text.StringBuilder()
            For Each timing In _timings
                If timing.TimingType = 0 Then
                    pattern.Append(If(timing.Us > 2 * _unitUs, "-"c, "."c))
                ElseIf timing.Us >= 2 * _unitUs AndAlso pattern.Length > 0 Then
                    text.Append(If(ClassCwMorseCode.CharForPattern(pattern.ToString()), "*"))
                    pattern.Clear()
                End If
            Next
            If pattern.Length > 0 Then text.Append(If(ClassCwMorseCode.CharForPattern(pattern.ToString()), "*"))
            _timings.Clear()
            Return text.ToString()
        End Function
    End Class

End Class
End Namespace
