Imports System.Net.Sockets

Namespace CW1
''' <summary>
''' The operator end of a CW Link: connects to a station's ClassB2bHostService over TCP, says
''' "HELLO &lt;link password&gt;", then sends the keying as Box TX lines, PTT and Box state lines
''' (see ClassB2bHostService). Events are raised on pool threads.
''' </summary>
Public NotInheritable Class ClassB2bClientService
    Implements IDisposable

    Public Event Log(message As String)
    Public Event Disconnected()
    Public Event ControlLineReceived(line As String)
    Public Event RttMeasured(ms As Integer)

    Private ReadOnly _host As String
    Private ReadOnly _port As Integer
    Private ReadOnly _authKey As String
    Private _client As TcpClient
    Private _writer As IO.StreamWriter
    Private ReadOnly _lineWriter As New ClassLinkLineWriter()
    Private _sequence As Long

    Public Sub New(host As String, port As Integer, authKey As String)
        _host = If(host, "")
        _port = port
        _authKey = If(authKey, "")
    End Sub

    Public Property EdgesSent As Integer
    ''' <summary>The station type the host named in its greeting ("windows-flex", ...).</summary>
    Public Property RemoteStationType As String = ""

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _writer IsNot Nothing
        End Get
    End Property

    ''' <summary>Connects and logs in; returns "" or the reason the link did not come up.</summary>
    Public Async Function ConnectAsync() As Task(Of String)
        Disconnect()
        Dim client As New TcpClient() With {.NoDelay = True}
        Try
            Await client.ConnectAsync(_host, _port).ConfigureAwait(False)
        Catch ex As SocketException
            client.Dispose()
            Return String.Format("Could not reach the station at {0}:{1} ({2}).", _host, _port, ex.Message)
        End Try
        Dim stream = client.GetStream()
        Dim reader As New IO.StreamReader(stream, Text.Encoding.UTF8)
        Dim writer As New IO.StreamWriter(stream, New Text.UTF8Encoding(False)) With {.NewLine = vbLf}
        Dim answer As String
        Try
            Await writer.WriteLineAsync("HELLO " & _authKey).ConfigureAwait(False)
            Await writer.FlushAsync().ConfigureAwait(False)
            answer = Await reader.ReadLineAsync().ConfigureAwait(False)
        Catch ex As IO.IOException
            answer = Nothing
        End Try
        If answer Is Nothing OrElse Not answer.StartsWith("<B2B:HELLO ok", StringComparison.Ordinal) Then
            client.Dispose()
            If answer IsNot Nothing AndAlso answer.StartsWith("<B2B:DENIED", StringComparison.Ordinal) Then
                Return "The station refused the link password."
            End If
            Return String.Format("The station at {0}:{1} did not answer as a CW Link station.", _host, _port)
        End If
        Dim i = answer.IndexOf("station=", StringComparison.Ordinal)
        RemoteStationType = If(i >= 0, answer.Substring(i + 8).TrimEnd(">"c).Trim(), "")
        _client = client
        _writer = writer
        Dim unused = Task.Run(Function() ReadLoopAsync(client, reader))
        RaiseEvent Log(String.Format("Linked to the station at {0}:{1}.", _host, _port))
        Return ""
    End Function

    Public Sub Disconnect()
        Dim client = _client
        _client = Nothing
        _writer = Nothing
        Try : client?.Dispose() : Catch : End Try
    End Sub

    ''' <summary>Sends one keyed element (type 0) or the pause after it (type 1).</summary>
    Public Async Function SendTimingAsync(timingType As Integer, microSeconds As Long) As Task
        If timingType = 0 Then EdgesSent += 1
        _sequence += 1
        Await WriteLineAsync(String.Format("TX:{0} {1} {2}", _sequence, timingType, microSeconds)).ConfigureAwait(False)
    End Function

    ''' <summary>Keys text at wpm as its elements and pauses.</summary>
    Public Async Function SendTextAsync(text As String, wpm As Integer) As Task
        For Each element In ClassMorseSymbolRenderer.BuildTextMorseSchedule(text, wpm).Elements
            Await SendTimingAsync(element.Timing.TimingType, element.Timing.TimingMicroSeconds).ConfigureAwait(False)
        Next
    End Function

    Public Async Function SetPttAsync(isOn As Boolean) As Task
        Await WriteLineAsync(If(isOn, "PTT:ON", "PTT:OFF")).ConfigureAwait(False)
    End Function

    Public Async Function PingAsync() As Task
        Await WriteLineAsync("PING:" & Environment.TickCount.ToString()).ConfigureAwait(False)
    End Function

    ''' <summary>Sends a Box state line to the station; nothing happens while not linked.</summary>
    Public Async Function SendControlLineAsync(line As String) As Task
        Await WriteLineAsync(line).ConfigureAwait(False)
    End Function

    Private Function WriteLineAsync(line As String) As Task
        Return _lineWriter.WriteAsync(_writer, Function() line & vbLf)
    End Function

    Private Async Function ReadLoopAsync(client As TcpClient, reader As IO.StreamReader) As Task
        Try
            Do
                Dim line = Await reader.ReadLineAsync().ConfigureAwait(False)
                If line Is Nothing Then Exit Do
                line = line.Trim()
                Dim sent As Integer
                If line.StartsWith("<PONG ", StringComparison.Ordinal) AndAlso Integer.TryParse(line.Substring(6).TrimEnd(">"c), sent) Then
                    RaiseEvent RttMeasured(Environment.TickCount - sent)
                ElseIf line <> "" Then
                    RaiseEvent ControlLineReceived(line)
                End If
            Loop
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
        If ReferenceEquals(_client, client) Then
            Disconnect()
            RaiseEvent Log("The station closed the link.")
            RaiseEvent Disconnected()
        End If
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Disconnect()
    End Sub

End Class
End Namespace
