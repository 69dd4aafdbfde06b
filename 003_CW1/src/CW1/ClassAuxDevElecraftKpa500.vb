Imports System.Threading

Namespace CW1
''' <summary>
''' Elecraft KPA500 amplifier on its serial port. Queries and answers are text tokens of the form
''' ^XX...; (ON power, OS operate/standby, WS watts and SWR x 10, BN band, TM temperature, FL
''' fault, VI PA voltage and current x 10). An amplifier that does not answer is shown OFF.
''' </summary>
Public Class ClassAuxDevElecraftKpa500
    Inherits ClassAuxAmpTunerAdapterBase

    Private Const ReplyWaitMs As Integer = 400
    Friend Shared ReadOnly BandLabels As String() = {"160M", "80M", "60M", "40M", "30M", "20M", "17M", "15M", "12M", "10M", "6M"}

    Private _rx As String = ""

    Public Sub New(config As Kpa500Config)
        Me.New(If(config?.ComPort, ""), New AuxAmpModel() With {
            .DeviceName = "KPA500",
            .RatedPower = 500,
            .Standby = True,
            .Fault = "OFF",
            .SupportedBands = "160;80;60;40;30;20;17;15;12;10;6"
        })
    End Sub

    Protected Sub New(portName As String, ampModel As AuxAmpModel, Optional tunerModel As AuxTunerModel = Nothing)
        MyBase.New(portName, 38400, ampModel, tunerModel)
    End Sub

    Protected Overrides Sub ClearReceived()
        _rx = ""
    End Sub

    ''' <summary>The queries of one poll; one answer token is expected for each.</summary>
    Protected Overridable ReadOnly Property PollQueries As String
        Get
            Return "^ON;^OS;^WS;^BN;^TM;^FL;^VI;"
        End Get
    End Property

    Protected Overrides Function PollDeviceAsync(ct As CancellationToken) As Task
        WriteToPort(PollQueries)
        Dim expected As Integer = PollQueries.Count(Function(ch) ch = ";"c)
        Dim tokens As Integer = 0
        Dim deadline As Date = Date.UtcNow.AddMilliseconds(ReplyWaitMs)
        Do
            For Each token As String In TakeTokens(ReadExistingFromPort())
                ParseResponseToken(token)
                tokens += 1
            Next
            If tokens >= expected Then Exit Do
            Thread.Sleep(20)
        Loop While Date.UtcNow < deadline
        Dim answered As Boolean = tokens > 0
        If Not answered Then
            SyncLock _stateLock
                ' A KPA500 that is switched off does not answer.
                MarkSilent()
            End SyncLock
        End If
        Publish(False)
        Return Task.CompletedTask
    End Function

    ''' <summary>Adds the chunk to what was received and takes the complete tokens.</summary>
    Private Function TakeTokens(chunk As String) As List(Of String)
        SyncLock _stateLock
            Return TakeFrames(_rx, chunk, ";"c)
        End SyncLock
    End Function

    ''' <summary>Reads one answer token such as "^WS480 013;" into the model.</summary>
    Protected Sub ParseResponseToken(token As String)
        Dim t As String = token.Trim().TrimStart("^"c).TrimEnd(";"c)
        If t.Length < 2 Then Return
        SyncLock _stateLock
            ApplyToken(t.Substring(0, 2), t.Substring(2).Trim())
        End SyncLock
        Publish(False)
    End Sub

    ''' <summary>Applies one answer by its two-letter code. Caller holds _stateLock.</summary>
    Protected Overridable Sub ApplyToken(code As String, value As String)
        Select Case code
            Case "ON"
                If value = "0" Then _ampModel.Fault = "OFF"
                If value = "1" AndAlso _ampModel.Fault = "OFF" Then _ampModel.Fault = "OK"
            Case "OS"
                _ampModel.Standby = (value = "0")
                If _ampModel.Fault = "OFF" Then _ampModel.Fault = "OK"
            Case "WS"
                Dim parts As String() = value.Split(" "c)
                _ampModel.OutputPower = CInt(Val(parts(0)))
                If parts.Length > 1 Then _ampModel.StandingWaveRatio = CSng(Val(parts(1)) / 10.0)
                _ampModel.IsTransmitting = _ampModel.OutputPower > 0
            Case "BN"
                Dim band As Integer = CInt(Val(value))
                If band >= 0 AndAlso band < BandLabels.Length Then _ampModel.Band = BandLabels(band)
            Case "TM"
                _ampModel.Temp = CInt(Val(value))
            Case "FL"
                _ampModel.Fault = If(Val(value) = 0, "OK", "FAULT " & value)
            Case "VI"
                Dim parts As String() = value.Split(" "c)
                _ampModel.PaVoltage = CSng(Val(parts(0)) / 10.0)
                If parts.Length > 1 Then _ampModel.PaCurrent = CSng(Val(parts(1)) / 10.0)
        End Select
    End Sub

    Public Overrides Function SendCommandAsync(command As String) As Task
        Dim c As String = If(command, "").Trim().ToUpperInvariant()
        RaiseDebugMessage($"{_ampModel.DeviceName}: command '{c}'.")
        Dim text As String = CommandText(c)
        If text IsNot Nothing Then
            WriteToPort(text)
        Else
            RaiseDebugMessage($"{_ampModel.DeviceName}: command '{c}' not supported.")
        End If
        Return Task.CompletedTask
    End Function

    ''' <summary>What goes to the port for a client command, or Nothing when it is not one of
    ''' this amplifier's.</summary>
    Protected Overridable Function CommandText(c As String) As String
        Select Case c
            Case "OPERATE" : Return "^OS1;"
            Case "STANDBY" : Return "^OS0;"
            Case "POWER_ON" : Return "^ON1;"
            Case "POWER_OFF" : Return "^ON0;"
        End Select
        Dim band As Integer = If(c.StartsWith("BAND_", StringComparison.Ordinal), Array.IndexOf(BandLabels, c.Substring(5) & "M"), -1)
        Return If(band >= 0, $"^BN{band:00};", Nothing)
    End Function

End Class
End Namespace
