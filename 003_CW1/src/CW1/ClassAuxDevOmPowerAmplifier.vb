Imports System.Text.RegularExpressions
Imports System.Threading

Namespace CW1
''' <summary>
''' OM Power amplifier (OM2000A+, OM2501A, OM4001C ...) behind its network serial server, reached
''' over TCP. The amplifier sends text tokens ending in ';' (INFO with the model name, OPER, STBY,
''' PTTON, PTTOFF, FAULT) and, while transmitting, binary telemetry frames of ten bytes from '='
''' to ';': power in watts (two bytes, low first), SWR x 10 above 1, temperature (two bytes),
''' frequency in kHz (two bytes), band. Telemetry is pushed at most every 250 ms, carrying the
''' highest power of the frames held back since the last push.
''' </summary>
Public Class ClassAuxDevOmPowerAmplifier
    Inherits ClassAuxAmpTunerAdapterBase

    Private Const FrameLength As Integer = 10
    Private Const TxPublishMs As Integer = 250

    Private ReadOnly _link As ClassAuxDevTcpLink
    Private ReadOnly _rxBuffer As New List(Of Byte)
    Private _lastTxPublishUtc As DateTime = DateTime.MinValue
    Private _freshRound As Boolean = True

    Public Sub New(config As OmPowerConfig)
        MyBase.New("", 0, New AuxAmpModel() With {
            .DeviceName = "OM Power",
            .Standby = True,
            .Fault = "OFF",
            .SupportedBands = "160;80;60;40;30;20;17;15;12;10;6"
        })
        _link = New ClassAuxDevTcpLink(If(config?.IpAddress, "").Trim(), If(config Is Nothing, 0, config.Port), "OM Power",
                                       AddressOf RaiseDebugMessage, AddressOf RaiseDeviceError)
    End Sub

    ''' <summary>The rated power from the model name: its number rounded down to hundreds of
    ''' watts (OM2501A gives 2500 W); 0 for a name without one.</summary>
    Public Shared Function RatedPowerFromModel(model As String) As Integer
        Dim m As Match = Regex.Match(If(model, ""), "\d{3,4}")
        If Not m.Success Then Return 0
        Return (CInt(m.Value) \ 100) * 100
    End Function

    Public Overrides Function StartAsync() As Task
        If IsRunning Then Return Task.CompletedTask
        If _link.Host.Length = 0 Then
            OnPortUnavailable("No IP address set in the aux device settings")
            Return Task.CompletedTask
        End If
        StartOwnLoop(Function(ct) _link.RunAsync(ct,
            Sub()
                SyncLock _stateLock
                    _ampModel.LinkFault = ""
                    _rxBuffer.Clear()
                End SyncLock
            End Sub,
            Function(stream) ReadAsync(stream, ct), "amplifier off at the mains, or another program connected", AddressOf OnPortUnavailable))
        Return Task.CompletedTask
    End Function

    Public Overrides Sub [Stop]()
        _link.Close()
        MyBase.Stop()
    End Sub

    ''' <summary>Asks the model name, then reads what the amplifier sends until it closes.</summary>
    Private Async Function ReadAsync(stream As IO.Stream, ct As CancellationToken) As Task
        Send("INFO;")
        Dim buffer(1023) As Byte
        While Not ct.IsCancellationRequested
            Dim count As Integer = Await stream.ReadAsync(buffer, 0, buffer.Length, ct).ConfigureAwait(False)
            If count = 0 Then Exit While
            Receive(buffer, count)
        End While
    End Function

    ''' <summary>Splits the received bytes into telemetry frames and text tokens.</summary>
    Private Sub Receive(data As Byte(), count As Integer)
        _rxBuffer.AddRange(data.Take(count))
        Do
            If _rxBuffer.Count = 0 Then Exit Do
            If _rxBuffer(0) = AscW("="c) Then
                If _rxBuffer.Count < FrameLength Then Exit Do
                OnTelemetryFrameReceived(_rxBuffer.Take(FrameLength).ToArray())
                _rxBuffer.RemoveRange(0, FrameLength)
            Else
                Dim semi As Integer = _rxBuffer.IndexOf(AscW(";"c))
                If semi < 0 Then Exit Do
                OnTokenReceived(Text.Encoding.ASCII.GetString(_rxBuffer.Take(semi).ToArray()).Trim())
                _rxBuffer.RemoveRange(0, semi + 1)
            End If
        Loop
    End Sub

    Private Sub OnTelemetryFrameReceived(frame As Byte())
        Dim watts As Integer = frame(1) + frame(2) * 256
        Dim outgoing As AuxAmpModel = Nothing
        SyncLock _stateLock
            _ampModel.OutputPower = If(_freshRound, watts, Math.Max(_ampModel.OutputPower, watts))
            _freshRound = False
            _ampModel.StandingWaveRatio = 1.0F + frame(3) / 10.0F
            _ampModel.Temp = frame(4) + frame(5) * 256
            _ampModel.FrequencyKhz = frame(6) + frame(7) * 256
            _ampModel.IsTransmitting = True
            _ampModel.Fault = If(_ampModel.Fault = "OFF", "OK", _ampModel.Fault)
            Dim nowUtc As DateTime = DateTime.UtcNow
            If (nowUtc - _lastTxPublishUtc).TotalMilliseconds >= TxPublishMs Then
                _lastTxPublishUtc = nowUtc
                _freshRound = True
                outgoing = _ampModel.Clone()
            End If
        End SyncLock
        If outgoing IsNot Nothing Then RaiseAmpModelUpdated(outgoing)
    End Sub

    Private Sub OnTokenReceived(token As String)
        SyncLock _stateLock
            If token = "PTTOFF" Then
                _ampModel.OutputPower = 0
                _ampModel.IsTransmitting = False
                _freshRound = True
            ElseIf token = "PTTON" Then
                _ampModel.IsTransmitting = True
            ElseIf token = "OPER" OrElse token = "STBY" Then
                _ampModel.Standby = (token = "STBY")
                If _ampModel.Fault = "OFF" Then _ampModel.Fault = "OK"
            ElseIf token.StartsWith("INFO", StringComparison.Ordinal) Then
                Dim model As String = token.Substring(4).Trim()
                If model.Length > 0 Then _ampModel.DeviceName = model
                _ampModel.RatedPower = RatedPowerFromModel(model)
                If _ampModel.Fault = "OFF" Then _ampModel.Fault = "OK"
            ElseIf token.StartsWith("FAULT", StringComparison.Ordinal) Then
                Dim code As String = token.Substring(5).Trim()
                _ampModel.Fault = If(code.Length = 0 OrElse code = "0", "OK", code)
            Else
                Return
            End If
        End SyncLock
        RaiseAmpModelUpdated(Snapshot())
    End Sub

    Public Overrides Function SendCommandAsync(command As String) As Task
        Dim c As String = If(command, "").Trim().ToUpperInvariant()
        RaiseDebugMessage($"OM Power: command '{c}'.")
        Select Case c
            Case "OPERATE" : Send("OPER;")
            Case "STANDBY" : Send("STBY;")
            Case "RESET" : Send("RESET;")
            Case "ANT_UP" : Send("ANTUP;")
            Case "ANT_DOWN" : Send("ANTDN;")
            Case "POWER" : Send("POWER;")
            Case Else : RaiseDebugMessage($"OM Power: command '{c}' not supported.")
        End Select
        Return Task.CompletedTask
    End Function

    Private Sub Send(line As String)
        _link.Send(line)
    End Sub

    Private Function Snapshot() As AuxAmpModel
        SyncLock _stateLock
            Return _ampModel.Clone()
        End SyncLock
    End Function

    ''' <summary>Unused: the connection loop reads the amplifier as it sends.</summary>
    Protected Overrides Function PollDeviceAsync(ct As CancellationToken) As Task
        Return Task.CompletedTask
    End Function

End Class
End Namespace
