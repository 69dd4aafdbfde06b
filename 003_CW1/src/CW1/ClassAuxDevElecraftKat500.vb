Imports System.Globalization
Imports System.Threading

Namespace CW1
''' <summary>
''' Elecraft KAT500 antenna tuner on its serial port. Commands and answers are text tokens ending
''' in ';' (PS power, AN antenna, MD mode, VSWR, TP tune in progress, FLT fault, T tune). Opening
''' the port wakes the tuner with up to 20 lone ';' and switches it on with PS1; - unless the
''' operator switched it off with POWER_OFF: it then stays off until POWER_ON. Closing the window
''' never switches the tuner off.
''' </summary>
Public Class ClassAuxDevElecraftKat500
    Inherits ClassAuxAmpTunerAdapterBase

    Private Const WakeTries As Integer = 20
    Private Const WakeWaitMs As Integer = 100
    Private Const ReplyWaitMs As Integer = 400

    Private _operatorOff As Boolean = False
    Private _rx As String = ""

    Public Sub New(config As Kat500Config)
        MyBase.New(If(config?.ComPort, ""), If(config Is Nothing OrElse config.BaudRate <= 0, 38400, config.BaudRate), Nothing,
                   New AuxTunerModel() With {
                       .DeviceName = "KAT500",
                       .AntCount = 3,
                       .Standby = True,
                       .SupportedBands = "160;80;60;40;30;20;17;15;12;10;6"
                   })
    End Sub

    Protected Overrides Sub ClearReceived()
        _rx = ""
    End Sub

    ''' <summary>Wakes the tuner, asks its power state and switches it on when it is off, or
    ''' when it never answered.</summary>
    Protected Overrides Function WakeDeviceAsync(ct As CancellationToken) As Task
        Dim awake As Boolean = False
        For i As Integer = 1 To WakeTries
            If ct.IsCancellationRequested Then Exit For
            If Exchange(";", "", WakeWaitMs) IsNot Nothing Then
                awake = True
                Exit For
            End If
        Next
        Dim power As String = If(awake, Exchange("PS;", "PS", ReplyWaitMs), Nothing)
        If _operatorOff Then
            RaiseDebugMessage("KAT500: switched off by the operator - left off.")
        ElseIf power <> "PS1" Then
            RaiseDebugMessage($"KAT500: power {If(power, "unknown (no answer)")} - switching on.")
            WriteToPort("PS1;")
            ' Reads the power state back, so the tuner has taken PS1 before the start returns.
            Exchange("PS;", "PS", ReplyWaitMs)
        End If
        Publish(False)
        Return Task.CompletedTask
    End Function

    Protected Overrides Function PollDeviceAsync(ct As CancellationToken) As Task
        RaiseDebugMessage($"KAT500: Poll #{_pollCount + 1}")
        Exchange("PS;AN;MD;BYP;VSWR;TP;FLT;", "FLT", ReplyWaitMs)
        Publish(False)
        Return Task.CompletedTask
    End Function

    Public Overrides Function SendCommandAsync(command As String) As Task
        Dim c As String = If(command, "").Trim().ToUpperInvariant()
        RaiseDebugMessage($"KAT500: command '{c}'.")
        Select Case c
            Case "POWER_ON"
                _operatorOff = False
                WriteToPort("PS1;")
            Case "POWER_OFF"
                _operatorOff = True
                WriteToPort("PS0;")
            Case "ANT_1", "ANT_2", "ANT_3"
                WriteToPort($"AN{c.Substring(4)};")
            Case "MODE_AUTO"
                WriteToPort("MDA;")
            Case "MODE_MAN"
                WriteToPort("MDM;")
            Case "MODE_BYP"
                WriteToPort("MDB;")
            Case "TUNE"
                WriteToPort("T;")
            Case Else
                Dim band As Integer = If(c.StartsWith("BAND_", StringComparison.Ordinal), Array.IndexOf(ClassAuxDevElecraftKpa500.BandLabels, c.Substring(5) & "M"), -1)
                If band >= 0 Then
                    WriteToPort($"BN{band:00};")
                Else
                    RaiseDebugMessage($"KAT500: command '{c}' not supported.")
                End If
        End Select
        Return Task.CompletedTask
    End Function

    ''' <summary>Sends the command and reads answer tokens until one starts with the expected
    ''' text (any token when it is empty) or the wait is over. Every token updates the model.
    ''' Returns the expected token, or Nothing.</summary>
    Private Function Exchange(command As String, expect As String, waitMs As Integer) As String
        WriteToPort(command)
        Dim deadline As Date = Date.UtcNow.AddMilliseconds(waitMs)
        Do
            Dim chunk As String = ReadExistingFromPort()
            Dim found As String = Nothing
            SyncLock _stateLock
                For Each token As String In TakeFrames(_rx, chunk, ";"c)
                    HandleToken(token)
                    If found Is Nothing AndAlso token.StartsWith(expect, StringComparison.Ordinal) Then found = token
                Next
            End SyncLock
            If found IsNot Nothing Then Return found
            Thread.Sleep(10)
        Loop While Date.UtcNow < deadline
        Return Nothing
    End Function

    ''' <summary>Caller holds _stateLock.</summary>
    Private Sub HandleToken(token As String)
        If token.StartsWith("VSWR", StringComparison.Ordinal) Then
            Dim swr As Single
            If Single.TryParse(token.Substring(4).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, swr) Then _tunerModel.StandingWaveRatio = swr
        ElseIf token = "PS0" OrElse token = "PS1" Then
            _tunerModel.Standby = (token = "PS0")
        ElseIf token.StartsWith("AN", StringComparison.Ordinal) AndAlso token.Length = 3 Then
            _tunerModel.AntActive = Val(token.Substring(2))
        ElseIf token.StartsWith("MD", StringComparison.Ordinal) AndAlso token.Length = 3 Then
            _tunerModel.Mode = Select3(token(2), "A"c, "AUTO", "M"c, "MAN", "BYP")
            _tunerModel.Bypass = (token(2) = "B"c)
        ElseIf token = "BYPB" OrElse token = "BYPN" Then
            _tunerModel.Bypass = (token = "BYPB")
        ElseIf token = "TP0" OrElse token = "TP1" Then
            _tunerModel.InTune = (token = "TP1")
        ElseIf token.StartsWith("FLT", StringComparison.Ordinal) Then
            Dim code As String = token.Substring(3).Trim()
            _tunerModel.Fault = If(code = "" OrElse code = "0", "", "FAULT " & code)
        End If
    End Sub

    Private Shared Function Select3(value As Char, a As Char, aText As String, b As Char, bText As String, other As String) As String
        If value = a Then Return aText
        If value = b Then Return bText
        Return other
    End Function

End Class
End Namespace
