Imports System.Collections.Concurrent

Namespace CW1
''' <summary>
''' Keys a FlexRadio over its TCP control port (4992): commands go out as "C&lt;seq&gt;|&lt;command&gt;"
''' lines: "cw key 1" / "cw key 0" for the keying, "xmit 1" / "xmit 0" for PTT and
''' "cwx send" for text that the radio keys itself. The radio's own lines are read and dropped.
''' </summary>
Public NotInheritable Class ClassFlexKeyerService
    Inherits ClassTcpKeyerServiceBase

    Private _sequence As Integer
    Private _timings As New BlockingCollection(Of (TimingType As Integer, Us As Long))

    Public Sub New(host As String, port As Integer)
        MyBase.New(host, port, "FlexRadio")
    End Sub

    Protected Overrides Sub OnConnected()
        _timings = New BlockingCollection(Of (TimingType As Integer, Us As Long))
        Dim timings = _timings
        Dim unused = Task.Run(Function() KeyLoopAsync(timings))
    End Sub

    Protected Overrides Sub OnDisconnecting()
        _timings.CompleteAdding()
    End Sub

    Public Function KeyAsync(down As Boolean) As Task
        Return SendCommandAsync(If(down, "cw key 1", "cw key 0"))
    End Function

    Public Function SetPttAsync(isOn As Boolean) As Task
        Return SendCommandAsync(If(isOn, "xmit 1", "xmit 0"))
    End Function

    Public Function SendTextAsync(text As String) As Task
        Return SendCommandAsync("cwx send """ & If(text, "").Replace("""", "").Replace(" ", Chr(127)) & """")
    End Function

    ''' <summary>Queues a keyed element (type 0) or pause (type 1); they key the radio in real time.</summary>
    Public Sub QueueTiming(timingType As Integer, microSeconds As Long)
        If Not _timings.IsAddingCompleted Then _timings.Add((timingType, microSeconds))
    End Sub

    Private Async Function KeyLoopAsync(timings As BlockingCollection(Of (TimingType As Integer, Us As Long))) As Task
        For Each timing In timings.GetConsumingEnumerable()
            If timing.TimingType = 0 Then Await KeyAsync(True).ConfigureAwait(False)
            Await Task.Delay(TimeSpan.FromTicks(timing.Us * 10)).ConfigureAwait(False)
            If timing.TimingType = 0 Then Await KeyAsync(False).ConfigureAwait(False)
        Next
    End Function

    ''' <summary>A command goes out as "C&lt;seq&gt;|&lt;command&gt;" on its own line.</summary>
    Protected Overrides Function Frame(command As String) As String
        _sequence += 1
        Return String.Format("C{0}|{1}", _sequence, command) & vbLf
    End Function

End Class
End Namespace
