Imports System.Globalization
Imports System.Threading

Namespace CW1
''' <summary>
''' SPE Expert amplifier (1.3K-FA, 1.5K-FA, 2K-FA) with its built-in tuner on its serial port.
''' A command is 55 55 55, the count 01, the key code and the key code again as checksum. The
''' status answer is AA AA AA, a length byte and that many bytes of a comma-separated line:
''' model, operate/standby, RX/TX, memory bank, input, band, TX antenna, RX antenna, power level,
''' output power, ATU SWR, antenna SWR, PA voltage, PA current, temperature, two warning and two
''' alarm fields. The amplifier is AMP_n, its tuner TUNER_n.
''' </summary>
Public Class ClassAuxDevSpeAmplifier
    Inherits ClassAuxAmpTunerAdapterBase

    Private Const KeyInput As Byte = &H1
    Private Const KeyAntenna As Byte = &H4
    Private Const KeyTune As Byte = &H9
    Private Const KeyPowerLevel As Byte = &HB
    Private Const KeyOperate As Byte = &HD
    Private Const KeyStatus As Byte = &H90
    Private Const ReplyWaitMs As Integer = 500
    ''' <summary>The status line's power reading is scaled by this factor to the output power.</summary>
    Private Const PowerScale As Double = 0.89

    ''' <summary>Rated output by the model code in the second field of the status line.</summary>
    Private Shared ReadOnly RatedPowerTable As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"20K", 2000}, {"15K", 1500}, {"13K", 1300}}

    Private ReadOnly _rxBuffer As New List(Of Byte)

    Public Sub New(config As SpeAmplifierConfig)
        MyBase.New(If(config?.ComPort, ""), 115200,
                   New AuxAmpModel() With {
                       .DeviceName = "SPE Expert",
                       .Standby = True,
                       .Fault = "OFF",
                       .AntCount = 6,
                       .SupportedBands = "160;80;60;40;30;20;17;15;12;10;6",
                       .CanTune = True
                   },
                   New AuxTunerModel() With {.DeviceName = "SPE Expert", .AntCount = 6, .Standby = True})
    End Sub

    Protected Overrides Sub ClearReceived()
        _rxBuffer.Clear()
    End Sub

    Protected Overrides Function PollDeviceAsync(ct As CancellationToken) As Task
        SendKey(KeyStatus)
        Dim line As String = Nothing
        Dim deadline As Date = Date.UtcNow.AddMilliseconds(ReplyWaitMs)
        Do
            Dim data As Byte() = ReadBytesFromPort()
            SyncLock _stateLock
                _rxBuffer.AddRange(data)
            End SyncLock
            line = TakeStatusLine()
            If line IsNot Nothing Then Exit Do
            Thread.Sleep(20)
        Loop While Date.UtcNow < deadline
        If line IsNot Nothing Then
            ParseStatusCsv(line)
        Else
            SyncLock _stateLock
                ' An SPE that is switched off does not answer.
                MarkSilent()
                _tunerModel.Standby = True
            End SyncLock
        End If
        Publish(False)
        Return Task.CompletedTask
    End Function

    ''' <summary>Takes one complete status frame from the receive buffer, or Nothing.</summary>
    Private Function TakeStatusLine() As String
        SyncLock _stateLock
            For i As Integer = 0 To _rxBuffer.Count - 4
                If _rxBuffer(i) = &HAA AndAlso _rxBuffer(i + 1) = &HAA AndAlso _rxBuffer(i + 2) = &HAA Then
                    Dim length As Integer = _rxBuffer(i + 3)
                    If _rxBuffer.Count < i + 4 + length Then Return Nothing
                    Dim line As String = Text.Encoding.ASCII.GetString(_rxBuffer.Skip(i + 4).Take(length).ToArray())
                    _rxBuffer.RemoveRange(0, i + 4 + length)
                    Return line
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>Reads one status line into the amplifier and tuner models.</summary>
    Private Sub ParseStatusCsv(line As String)
        Dim f As String() = line.Split(","c).Select(Function(s) s.Trim()).ToArray()
        If f.Length < 20 Then Return
        SyncLock _stateLock
            Dim rated As Integer
            If RatedPowerTable.TryGetValue(f(1), rated) Then _ampModel.RatedPower = rated
            _ampModel.Standby = (f(2) <> "O")
            _ampModel.IsTransmitting = (f(3) = "T")
            _ampModel.InputChannel = CInt(Val(f(5)))
            Dim band As Integer = CInt(Val(f(6)))
            If band >= 0 AndAlso band < ClassAuxDevElecraftKpa500.BandLabels.Length Then _ampModel.Band = ClassAuxDevElecraftKpa500.BandLabels(band)
            _ampModel.AntActive = CInt(Val(f(7)))
            _ampModel.PowerLevel = f(9)
            _ampModel.OutputPower = CInt(Math.Round(Val(f(10)) * PowerScale))
            _ampModel.StandingWaveRatio = CSng(Val(f(12)))
            _ampModel.PaVoltage = CSng(Val(f(13)))
            _ampModel.PaCurrent = CSng(Val(f(14)))
            _ampModel.Temp = CInt(Val(f(15)))
            _ampModel.Fault = If(f(19) = "N", If(f(18) = "N", "OK", "WARNING " & f(18)), "ALARM " & f(19))
            _tunerModel.Standby = False
            _tunerModel.StandingWaveRatio = CSng(Val(f(11)))
            _tunerModel.AntActive = _ampModel.AntActive
            _tunerModel.ForwardPower = _ampModel.OutputPower
        End SyncLock
        Publish(False)
    End Sub

    Public Overrides Function SendCommandAsync(command As String) As Task
        Dim c As String = If(command, "").Trim().ToUpperInvariant()
        RaiseDebugMessage($"SPE: command '{c}'.")
        Dim standby As Boolean
        SyncLock _stateLock
            standby = _ampModel.Standby
        End SyncLock
        Select Case c
            Case "OPERATE" : If standby Then SendKey(KeyOperate)
            Case "STANDBY" : If Not standby Then SendKey(KeyOperate)
            Case "ANT_NEXT" : SendKey(KeyAntenna)
            Case "INPUT" : SendKey(KeyInput)
            Case "PWR_LEVEL" : SendKey(KeyPowerLevel)
            Case "TUNE" : SendKey(KeyTune)
            Case "POWER_ON" : PulsePowerOn()
            Case Else : RaiseDebugMessage($"SPE: command '{c}' not supported.")
        End Select
        Return Task.CompletedTask
    End Function

    ''' <summary>The Expert switches on while DTR is raised for a moment.</summary>
    Private Sub PulsePowerOn()
        If Port Is Nothing OrElse Not Port.IsOpen Then Return
        Try
            Port.DtrEnable = False
            Thread.Sleep(200)
            Port.DtrEnable = True
        Catch ex As Exception
            RaiseDeviceError($"Power-on failed: {ex.Message}")
        End Try
    End Sub

    Private Sub SendKey(key As Byte)
        WriteBytesToPort(New Byte() {&H55, &H55, &H55, &H1, key, key})
    End Sub

End Class
End Namespace
