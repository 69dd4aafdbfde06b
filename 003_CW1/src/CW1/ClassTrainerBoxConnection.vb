Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' A trainer's own link to the OpenShack Box (USB serial or TCP): announces texts on the Box's
''' sidetone, switches the rig outputs off for training, reads the keyer speed, and reports the
''' operator's paddle edges (TX: lines) and every other Box line.
''' </summary>
Public Class ClassTrainerBoxConnection
    Implements IDisposable

    Private Shared ReadOnly WpmPattern As New Regex("\bWPM[= ](\d+)", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    Private Shared ReadOnly PaddlePattern As New Regex("\bPADDLE=(\d+)", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    Public Event ConnectionStatusChanged(isConnected As Boolean, statusMessage As String)
    ''' <summary>One key period: timing type 0 is a mark, 1 the pause after it.</summary>
    Public Event TxEdgeReceived(timingType As Integer, durationUs As Double)
    Public Event DiagnosticReceived(message As String)
    Public Event KeyerStatusReported(wpm As Integer, paddleMode As Integer)

    Private ReadOnly _serial As New ClassBoxIdleLink()
    Private _tcp As TcpClient
    Private _rigOutputsGated As Boolean
    Private _wpmWaiter As TaskCompletionSource(Of Integer)
    Private _disposed As Boolean

    Public Sub New()
        AddHandler _serial.LineReceived, AddressOf OnLine
        AddHandler _serial.Lost, Sub(reason As String) RaiseEvent ConnectionStatusChanged(False, reason)
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _serial.IsOpen OrElse (_tcp IsNot Nothing AndAlso _tcp.Connected)
        End Get
    End Property

    ''' <summary>The speed from the Box's last KEYER line, 0 while unknown.</summary>
    Public ReadOnly Property LastKnownKeyerWpm As Integer

    ''' <summary>Opens the Box's USB serial port; the setting may hold the number only ("3" is COM3).</summary>
    Public Sub ConnectSerial(port As String)
        Dim name As String = If(port, "").Trim()
        If IsNumeric(name) Then name = "COM" & name
        If _serial.Open(name) Then
            RaiseEvent ConnectionStatusChanged(True, name & " connected")
            QueryKeyerStatusAsync()
        Else
            RaiseEvent ConnectionStatusChanged(False, _serial.LastError)
        End If
    End Sub

    Public Async Function ConnectNetworkAsync(ipAddress As String) As Task
        Dim client As New TcpClient()
        Try
            Await client.ConnectAsync(If(ipAddress, "").Trim(), ClassHardware.NETWORK_PORT).ConfigureAwait(False)
        Catch ex As Exception
            client.Dispose()
            RaiseEvent ConnectionStatusChanged(False, ex.Message)
            Return
        End Try
        _tcp = client
        Dim reader = Task.Run(Sub() ReadNetwork(client))
        RaiseEvent ConnectionStatusChanged(True, $"TCP {ipAddress}:{ClassHardware.NETWORK_PORT} connected")
        Await QueryKeyerStatusAsync().ConfigureAwait(False)
    End Function

    Private Sub ReadNetwork(client As TcpClient)
        ClassBoxCommandLines.ReadNetworkLines(client, AddressOf OnLine)
        If ReferenceEquals(_tcp, client) AndAlso Not _disposed Then RaiseEvent ConnectionStatusChanged(False, "connection closed")
    End Sub

    Private Sub OnLine(line As String)
        If line.StartsWith("TX:") Then
            Dim parts = line.Substring(3).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim state As Integer
            Dim us As Double
            If parts.Length >= 3 AndAlso Integer.TryParse(parts(1), state) AndAlso
               Double.TryParse(parts(2), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, us) Then
                RaiseEvent TxEdgeReceived(If(state = 0, 0, 1), us)
                Return
            End If
        End If
        If line.StartsWith("<KEYER", StringComparison.OrdinalIgnoreCase) Then
            Dim wpm = WpmPattern.Match(line)
            If wpm.Success Then
                _LastKnownKeyerWpm = CInt(wpm.Groups(1).Value)
                Dim paddle = PaddlePattern.Match(line)
                RaiseEvent KeyerStatusReported(_LastKnownKeyerWpm, If(paddle.Success, CInt(paddle.Groups(1).Value), 0))
                _wpmWaiter?.TrySetResult(_LastKnownKeyerWpm)
            End If
        End If
        RaiseEvent DiagnosticReceived(line)
    End Sub

    Private Function SendAsync(command As String) As Task
        Return Task.Run(Sub()
                            If _serial.IsOpen Then
                                _serial.WriteLine(command)
                            ElseIf _tcp IsNot Nothing AndAlso _tcp.Connected Then
                                ClassBoxCommandLines.WriteNetworkLine(_tcp, command)
                            End If
                        End Sub)
    End Function

    ''' <summary>Keys <paramref name="text"/> on the Box's sidetone at the given speeds and tone.</summary>
    Public Function AnnounceAsync(text As String, characterWpm As Integer, farnsworthWpm As Integer, toneHz As Integer) As Task
        If String.IsNullOrWhiteSpace(text) Then Return Task.CompletedTask
        If farnsworthWpm > 0 AndAlso farnsworthWpm < characterWpm Then
            Return SendAsync($"SENDWPMFREQFARNS:{characterWpm}:{toneHz}:{farnsworthWpm}:{text}")
        End If
        Return SendAsync($"SENDWPMFREQ:{characterWpm}:{toneHz}:{text}")
    End Function

    ''' <summary>Training: the rig outputs stay off (unless the user lets CW apps key the rig).</summary>
    Public Async Function EnableTrainingModeAsync() As Task
        If Await ClassBoxCommandLines.EnterTrainingAsync(AddressOf SendAsync).ConfigureAwait(False) Then _rigOutputsGated = True
    End Function

    Public Function QueryKeyerStatusAsync() As Task
        Return SendAsync("KEYER:SHOW")
    End Function

    ''' <summary>Sets the Box keyer speed and returns the speed the Box confirms.</summary>
    Public Async Function SetKeyerWpmAsync(wpm As Integer) As Task(Of Integer)
        Dim waiter As New TaskCompletionSource(Of Integer)(TaskCreationOptions.RunContinuationsAsynchronously)
        _wpmWaiter = waiter
        Await SendAsync("KEYER:WPM:" & wpm).ConfigureAwait(False)
        Dim answered = Await Task.WhenAny(waiter.Task, Task.Delay(1500)).ConfigureAwait(False)
        If answered IsNot waiter.Task Then Throw New TimeoutException("Box speed confirmation timed out.")
        Return waiter.Task.Result
    End Function

    ''' <summary>The user's disconnect: the Box stops keying and gets its rig outputs back.</summary>
    Public Async Function DisconnectExplicitAsync() As Task
        If IsConnected Then
            Await SendAsync("STOP:ALL").ConfigureAwait(False)
            Await ClassBoxCommandLines.LeaveTrainingAsync(AddressOf SendAsync, _rigOutputsGated).ConfigureAwait(False)
            _rigOutputsGated = False
        End If
        Close()
        RaiseEvent ConnectionStatusChanged(False, "disconnected")
    End Function

    Private Sub Close()
        _serial.Close()
        Dim client = _tcp
        _tcp = Nothing
        Try : client?.Close() : Catch : End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        Close()
        _serial.Dispose()
    End Sub

End Class
End Namespace
