Imports System.Threading

Namespace CW1
''' <summary>
''' DU4000AL automatic tuner and antenna switch behind its network serial server, reached over
''' TCP. Commands and answers are text lines ending in CR: "ST" asks the status, answered as
''' "ST pos,cat,power,fault" (switch position 1 .. 9, CAT A active or P passive, power 1 or 0,
''' fault code, 0 for none). "POS n", "CAT A", "CAT P", "PWR 1" and "PWR 0" set them.
''' </summary>
Public Class ClassAuxDevDu4000Al
    Inherits ClassAuxAmpTunerAdapterBase

    Private Const PollMs As Integer = 1000

    Private ReadOnly _link As ClassAuxDevTcpLink
    Private _rx As String = ""

    Public Sub New(config As Du4000AlConfig)
        MyBase.New("", 0, Nothing, New AuxTunerModel() With {.DeviceName = "DU4000AL", .Standby = True, .AntCount = 9})
        _link = New ClassAuxDevTcpLink(If(config?.IpAddress, "").Trim(), If(config Is Nothing, 0, config.Port), "DU4000AL",
                                       AddressOf RaiseDebugMessage, AddressOf RaiseDeviceError)
    End Sub

    Public Overrides Function StartAsync() As Task
        If IsRunning Then Return Task.CompletedTask
        If _link.Host.Length = 0 Then
            OnPortUnavailable("No IP address set in the aux device settings")
            Return Task.CompletedTask
        End If
        StartOwnLoop(Function(ct) _link.RunAsync(ct,
            Sub()
                SyncLock _stateLock
                    _tunerModel.LinkFault = ""
                    _rx = ""
                End SyncLock
            End Sub,
            Function(stream) PollAsync(stream, ct), "tuner off, or another program connected", AddressOf OnPortUnavailable))
        Return Task.CompletedTask
    End Function

    Public Overrides Sub [Stop]()
        _link.Close()
        MyBase.Stop()
    End Sub

    ''' <summary>Asks the status every second while the tuner answers.</summary>
    Private Async Function PollAsync(stream As IO.Stream, ct As CancellationToken) As Task
        Dim buffer(511) As Byte
        Dim pending As Task(Of Integer) = Nothing
        While Not ct.IsCancellationRequested
            Send("ST")
            If pending Is Nothing Then pending = stream.ReadAsync(buffer, 0, buffer.Length, ct)
            If Await Task.WhenAny(pending, Task.Delay(PollMs, ct)).ConfigureAwait(False) Is pending Then
                Dim count As Integer = Await pending.ConfigureAwait(False)
                pending = Nothing
                If count = 0 Then Exit While
                Receive(Text.Encoding.ASCII.GetString(buffer, 0, count))
                Await Task.Delay(PollMs, ct).ConfigureAwait(False)
            End If
        End While
    End Function

    Private Sub Receive(chunk As String)
        Dim lines As List(Of String)
        SyncLock _stateLock
            lines = TakeFrames(_rx, chunk, ChrW(13))
        End SyncLock
        For Each line As String In lines
            If Not line.StartsWith("ST ", StringComparison.Ordinal) Then Continue For
            Dim f As String() = line.Substring(3).Split(","c)
            If f.Length < 4 Then Continue For
            SyncLock _stateLock
                _tunerModel.SwitchPosition = CInt(Val(f(0)))
                _tunerModel.AntActive = _tunerModel.SwitchPosition
                _tunerModel.Passive = (f(1).Trim() = "P")
                _tunerModel.Standby = (f(2).Trim() <> "1")
                _tunerModel.Fault = If(Val(f(3)) = 0, "OK", "FAULT " & f(3).Trim())
            End SyncLock
        Next
        Publish(False)
    End Sub

    Public Overrides Function SendCommandAsync(command As String) As Task
        Dim c As String = If(command, "").Trim().ToUpperInvariant()
        RaiseDebugMessage($"DU4000AL: command '{c}'.")
        If c.StartsWith("POS_", StringComparison.Ordinal) Then
            Send("POS " & c.Substring(4))
        Else
            Select Case c
                Case "CAT_ACTIVE" : Send("CAT A")
                Case "CAT_PASSIVE" : Send("CAT P")
                Case "POWER_ON" : Send("PWR 1")
                Case "POWER_OFF" : Send("PWR 0")
                Case Else : RaiseDebugMessage($"DU4000AL: command '{c}' not supported.")
            End Select
        End If
        Return Task.CompletedTask
    End Function

    Private Sub Send(line As String)
        _link.Send(line & vbCr)
    End Sub

    ''' <summary>Unused: the connection loop polls the tuner itself.</summary>
    Protected Overrides Function PollDeviceAsync(ct As CancellationToken) As Task
        Return Task.CompletedTask
    End Function

End Class
End Namespace
