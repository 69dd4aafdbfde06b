Imports System.Threading

Namespace CW1
''' <summary>
''' Elecraft KPA500 amplifier on its serial port. Queries and answers are text tokens of the form
''' ^XX...; (ON power, OS operate/standby, WS watts and SWR x 10, BN band, TM temperature, FL
''' fault, VI PA voltage and current x 10). An amplifier that does not answer is shown OFF.
''' </summary>
Public Class ClassAuxDevElecraftKpa500
    Inherits ClassAuxDeviceAdapterBase

    Private Const ReplyWaitMs As Integer = 400
    Friend Shared ReadOnly BandLabels As String() = {"160M", "80M", "60M", "40M", "30M", "20M", "17M", "15M", "12M", "10M", "6M"}

    Private ReadOnly _ampModel As AuxAmpModel
    Private ReadOnly _stateLock As New Object()
    Private _published As AuxAmpModel
    Private _rx As String = ""

    Public Sub New(config As Kpa500Config)
        MyBase.New(If(config?.ComPort, ""), 38400)
        _ampModel = New AuxAmpModel() With {
            .DeviceName = "KPA500",
            .RatedPower = 500,
            .Standby = True,
            .Fault = "OFF",
            .SupportedBands = "160;80;60;40;30;20;17;15;12;10;6"
        }
    End Sub

    Public Sub SetSlot(slotNr As Integer)
        SyncLock _stateLock
            _ampModel.ModelId = $"AMP_{slotNr}"
        End SyncLock
    End Sub

    Protected Overrides Sub OnPortUnavailable(reason As String)
        SyncLock _stateLock
            _ampModel.MarkUnreachable(reason)
        End SyncLock
        Publish(True)
    End Sub

    Protected Overrides Sub OnPortOpened()
        SyncLock _stateLock
            _ampModel.LinkFault = ""
            _rx = ""
        End SyncLock
        Publish(True)
    End Sub

    Protected Overrides Function PollDeviceAsync(ct As CancellationToken) As Task
        WriteToPort("^ON;^OS;^WS;^BN;^TM;^FL;^VI;")
        Dim tokens As Integer = 0
        Dim deadline As Date = Date.UtcNow.AddMilliseconds(ReplyWaitMs)
        Do
            For Each token As String In TakeTokens(ReadExistingFromPort())
                ParseResponseToken(token)
                tokens += 1
            Next
            If tokens >= 7 Then Exit Do
            Thread.Sleep(20)
        Loop While Date.UtcNow < deadline
        Dim answered As Boolean = tokens > 0
        If Not answered Then
            SyncLock _stateLock
                ' A KPA500 that is switched off does not answer.
                _ampModel.Fault = "OFF"
                _ampModel.Standby = True
                _ampModel.OutputPower = 0
                _ampModel.IsTransmitting = False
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
    Private Sub ParseResponseToken(token As String)
        Dim t As String = token.Trim().TrimStart("^"c).TrimEnd(";"c)
        If t.Length < 2 Then Return
        Dim value As String = t.Substring(2).Trim()
        SyncLock _stateLock
            Select Case t.Substring(0, 2)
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
        End SyncLock
        Publish(False)
    End Sub

    Public Overrides Function SendCommandAsync(command As String) As Task
        Dim c As String = If(command, "").Trim().ToUpperInvariant()
        RaiseDebugMessage($"KPA500: command '{c}'.")
        Select Case c
            Case "OPERATE" : WriteToPort("^OS1;")
            Case "STANDBY" : WriteToPort("^OS0;")
            Case "POWER_ON" : WriteToPort("^ON1;")
            Case "POWER_OFF" : WriteToPort("^ON0;")
            Case Else
                Dim band As Integer = If(c.StartsWith("BAND_", StringComparison.Ordinal), Array.IndexOf(ClassAuxDevElecraftKpa500.BandLabels, c.Substring(5) & "M"), -1)
                If band >= 0 Then
                    WriteToPort($"^BN{band:00};")
                Else
                    RaiseDebugMessage($"KPA500: command '{c}' not supported.")
                End If
        End Select
        Return Task.CompletedTask
    End Function

    Private Sub Publish(force As Boolean)
        Dim outgoing As AuxAmpModel = Nothing
        SyncLock _stateLock
            If force OrElse _ampModel.HasChangedFrom(_published) Then
                _published = _ampModel.Clone()
                outgoing = _ampModel.Clone()
            End If
        End SyncLock
        If outgoing IsNot Nothing Then RaiseAmpModelUpdated(outgoing)
    End Sub

End Class
End Namespace
