Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace CW1
''' <summary>
''' Rotator driven through PSTRotatorAZ over UDP: commands go to the configured port as
''' &lt;PST&gt;...&lt;/PST&gt; texts, the bearing comes back as "AZ:deg" on the port above it.
''' Client commands: STEER=deg, STOP, and TURN=CW / TURN=CCW / TURN=HOLD (keep-alive) /
''' TURN=STOP for the hold-to-turn buttons, which <see cref="ClassRotatorHoldTurn"/> drives.
''' <see cref="ClassRotatorMotionDetector"/> tells when the antenna really turns (MOVE).
''' </summary>
Public Class ClassAuxDevRotator
    Inherits ClassAuxDeviceAdapterBase

    Private Const TickMs As Integer = 100
    Private Const PollEveryTicks As Integer = 5
    Private Const StopText As String = "<PST><STOP>1</STOP></PST>"

    Private ReadOnly _host As String
    Private ReadOnly _commandPort As Integer
    Private ReadOnly _model As AuxRotatorModel
    Private ReadOnly _stateLock As New Object()
    Private ReadOnly _hold As ClassRotatorHoldTurn
    Private ReadOnly _motion As New ClassRotatorMotionDetector()
    Private _udp As UdpClient
    Private _published As AuxRotatorModel

    Public Sub New(config As RotatorConfig)
        MyBase.New("", 0)
        _host = If(config?.IpAddress, "127.0.0.1").Trim()
        _commandPort = If(config Is Nothing, 12000, config.Port)
        Dim name As String = If(config?.Name, "").Trim()
        _model = New AuxRotatorModel() With {.DeviceName = name}
        _hold = New ClassRotatorHoldTurn(AddressOf Steer, AddressOf StopRotor, AddressOf RaiseDebugMessage)
        AddHandler _hold.StateChanged, AddressOf OnHoldChanged
    End Sub

    Public Sub SetSlot(slotNr As Integer)
        SyncLock _stateLock
            _model.ModelId = $"ROTATOR_{slotNr}"
        End SyncLock
    End Sub

    Public Overrides Function StartAsync() As Task
        If IsRunning Then Return Task.CompletedTask
        Try
            _udp = New UdpClient(New IPEndPoint(IPAddress.Any, _commandPort + 1))
        Catch ex As Exception
            RaiseDeviceError($"UDP port {_commandPort + 1} cannot be opened: {ex.Message}")
            Return Task.CompletedTask
        End Try
        _cts = New CancellationTokenSource()
        IsRunning = True
        Dim token As CancellationToken = _cts.Token
        Task.Run(Function() ReceiveLoopAsync(token))
        Task.Run(Function() TickLoopAsync(token))
        RaiseDebugMessage($"Rotator: PSTRotatorAZ at {_host}:{_commandPort}, bearing on {_commandPort + 1}.")
        Return Task.CompletedTask
    End Function

    ''' <summary>A running hold is ended with a STOP before the socket closes.</summary>
    Public Overrides Sub [Stop]()
        If Not IsRunning Then Return
        _hold.Release()
        MyBase.Stop()
        Try : _udp?.Close() : Catch : End Try
        _udp = Nothing
    End Sub

    Private Async Function ReceiveLoopAsync(ct As CancellationToken) As Task
        While Not ct.IsCancellationRequested
            Try
                Dim result As UdpReceiveResult = Await _udp.ReceiveAsync().ConfigureAwait(False)
                Dim text As String = System.Text.Encoding.ASCII.GetString(result.Buffer).Trim()
                Dim az As Double
                If text.StartsWith("AZ:", StringComparison.OrdinalIgnoreCase) AndAlso
                   Double.TryParse(text.Substring(3).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, az) Then
                    OnBearing(az)
                End If
            Catch ex As Exception
                If ct.IsCancellationRequested OrElse _udp Is Nothing Then Exit While
                RaiseDebugMessage($"Rotator: receive failed: {ex.Message}")
            End Try
        End While
    End Function

    Private Async Function TickLoopAsync(ct As CancellationToken) As Task
        Dim ticks As Integer = 0
        While Not ct.IsCancellationRequested
            If ticks Mod PollEveryTicks = 0 Then Send("<PST>AZ?</PST>")
            ticks += 1
            _hold.Tick()
            SyncLock _stateLock
                If _motion.Tick() Then _model.MoveDirection = Word(_motion.Direction)
            End SyncLock
            Publish()
            Try
                Await Task.Delay(TickMs, ct).ConfigureAwait(False)
            Catch
                Exit While
            End Try
        End While
    End Function

    Private Sub OnBearing(az As Double)
        SyncLock _stateLock
            _model.Azimuth = ClassRotatorHoldTurn.Norm360(az)
            _model.HasAzimuth = True
            If _motion.OnBearing(az) Then _model.MoveDirection = Word(_motion.Direction)
        End SyncLock
        _hold.OnBearing(az)
        Publish()
    End Sub

    Private Sub OnHoldChanged()
        SyncLock _stateLock
            _model.TurnDirection = Word(_hold.Direction)
            _model.LimitDirection = Word(_hold.LimitDirection)
        End SyncLock
        Publish()
    End Sub

    Private Shared Function Word(direction As ClassRotatorHoldTurn.TurnDirection) As String
        Select Case direction
            Case ClassRotatorHoldTurn.TurnDirection.Clockwise : Return "CW"
            Case ClassRotatorHoldTurn.TurnDirection.CounterClockwise : Return "CCW"
            Case Else : Return ""
        End Select
    End Function

    Public Overrides Function SendCommandAsync(command As String) As Task
        Dim c As String = If(command, "").Trim().ToUpperInvariant()
        Select Case c
            Case "TURN=CW" : _hold.Start(ClassRotatorHoldTurn.TurnDirection.Clockwise)
            Case "TURN=CCW" : _hold.Start(ClassRotatorHoldTurn.TurnDirection.CounterClockwise)
            Case "TURN=HOLD" : _hold.KeepAlive()
            Case "TURN=STOP" : _hold.Release()
            Case "STOP"
                _hold.Cancel("STOP")
                StopRotor()
            Case Else
                Dim deg As Double
                If c.StartsWith("STEER=", StringComparison.Ordinal) AndAlso
                   Double.TryParse(c.Substring(6), NumberStyles.Float, CultureInfo.InvariantCulture, deg) Then
                    _hold.Cancel("STEER")
                    Steer(ClassRotatorHoldTurn.WholeDegrees(deg))
                Else
                    RaiseDebugMessage($"Rotator: command '{c}' not supported.")
                End If
        End Select
        Return Task.CompletedTask
    End Function

    Private Sub Steer(deg As Integer)
        Send($"<PST><ON>1</ON><TRACK>1</TRACK><AZIMUTH>{deg}</AZIMUTH></PST>")
    End Sub

    Private Sub StopRotor()
        Send(StopText)
        RaiseDebugMessage("Rotator: STOP sent.")
    End Sub

    Private Sub Send(text As String)
        Try
            Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(text)
            _udp?.Send(data, data.Length, _host, _commandPort)
        Catch ex As Exception
            RaiseDeviceError($"Send failed: {ex.Message}")
        End Try
    End Sub

    Private Sub Publish()
        Dim outgoing As AuxRotatorModel = Nothing
        SyncLock _stateLock
            If _model.HasChangedFrom(_published) Then
                _published = _model.Clone()
                outgoing = _model.Clone()
            End If
        End SyncLock
        If outgoing IsNot Nothing Then RaiseRotatorModelUpdated(outgoing)
    End Sub

    ''' <summary>Unused: the tick loop polls the bearing.</summary>
    Protected Overrides Function PollDeviceAsync(ct As CancellationToken) As Task
        Return Task.CompletedTask
    End Function

End Class
End Namespace
