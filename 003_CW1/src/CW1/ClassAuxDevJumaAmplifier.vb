Imports System.Threading

Namespace CW1
''' <summary>
''' JUMA PA1000 / PA600 amplifier on its serial port. A command is "Q" and one letter; "Q4" asks
''' the status. The status packet starts with "Q4": the forward power as a step of the front
''' bargraph (0 .. 12, full scale = the rated power), then status, supply, temperature and
''' current bytes.
''' </summary>
Public Class ClassAuxDevJumaAmplifier
    Inherits ClassAuxAmpTunerAdapterBase

    Private Const PacketLength As Integer = 7
    Private Const ReplyWaitMs As Integer = 500
    ''' <summary>Watts per bargraph step for a 1000 W amplifier; scaled to the rated power.</summary>
    Private Shared ReadOnly StepWatts As Integer() = {0, 25, 50, 100, 200, 300, 400, 500, 600, 700, 800, 900, 1000}

    Private ReadOnly _rxBuffer As New List(Of Byte)

    Public Sub New(config As JumaConfig)
        MyBase.New(If(config?.ComPort, ""), 9600, ModelOf(config))
    End Sub

    Private Shared Function ModelOf(config As JumaConfig) As AuxAmpModel
        Dim model As String = If(config?.Model, "PA1000").Trim().ToUpperInvariant()
        Return New AuxAmpModel() With {
            .DeviceName = "JUMA " & If(model = "PA600", "PA600", "PA1000"),
            .RatedPower = If(model = "PA600", 600, 1000),
            .Standby = True,
            .Fault = "OFF",
            .SupportedBands = "160;80;60;40;30;20;17;15;12;10"
        }
    End Function

    Protected Overrides Sub ClearReceived()
        _rxBuffer.Clear()
    End Sub

    Protected Overrides Function PollDeviceAsync(ct As CancellationToken) As Task
        WriteToPort("Q4")
        Dim packet As Byte() = Nothing
        Dim deadline As Date = Date.UtcNow.AddMilliseconds(ReplyWaitMs)
        Do
            _rxBuffer.AddRange(ReadBytesFromPort())
            Dim start As Integer = FindHeader()
            If start >= 0 AndAlso _rxBuffer.Count >= start + PacketLength Then
                packet = _rxBuffer.Skip(start).Take(PacketLength).ToArray()
                _rxBuffer.RemoveRange(0, start + PacketLength)
                Exit Do
            End If
            Thread.Sleep(20)
        Loop While Date.UtcNow < deadline
        If packet IsNot Nothing Then
            ParseStatusPacket(packet)
        Else
            SyncLock _stateLock
                ' A JUMA that is switched off does not answer.
                MarkSilent()
            End SyncLock
            Publish(False)
        End If
        Return Task.CompletedTask
    End Function

    Private Function FindHeader() As Integer
        For i As Integer = 0 To _rxBuffer.Count - 2
            If _rxBuffer(i) = &H51 AndAlso _rxBuffer(i + 1) = &H34 Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Reads one status packet: Q, 4, power step, status bits (bit 0 operate), supply
    ''' voltage x 4, temperature, PA current x 10.</summary>
    Private Sub ParseStatusPacket(packet As Byte())
        If packet Is Nothing OrElse packet.Length < PacketLength Then Return
        SyncLock _stateLock
            Dim power As Integer = Math.Min(CInt(packet(2)), StepWatts.Length - 1)
            _ampModel.OutputPower = StepWatts(power) * _ampModel.RatedPower \ 1000
            _ampModel.IsTransmitting = _ampModel.OutputPower > 0
            _ampModel.Standby = (packet(3) And 1) = 0
            _ampModel.PaVoltage = packet(4) / 4.0F
            _ampModel.Temp = packet(5)
            _ampModel.PaCurrent = packet(6) / 10.0F
            If _ampModel.Fault = "OFF" Then _ampModel.Fault = "OK"
        End SyncLock
        Publish(False)
    End Sub

    Public Overrides Function SendCommandAsync(command As String) As Task
        Dim c As String = If(command, "").Trim().ToUpperInvariant()
        RaiseDebugMessage($"JUMA: command '{c}'.")
        Select Case c
            Case "OPERATE" : WriteToPort("QO")
            Case "STANDBY" : WriteToPort("QS")
            Case "GAIN_UP" : WriteToPort("Q+")
            Case "GAIN_DOWN" : WriteToPort("Q-")
            Case "AUTO" : WriteToPort("QA")
            Case Else : RaiseDebugMessage($"JUMA: command '{c}' not supported.")
        End Select
        Return Task.CompletedTask
    End Function

End Class
End Namespace
