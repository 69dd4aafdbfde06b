Namespace CW1
''' <summary>
''' The Box emulator of CW Link: a software Box that keys on the PC and sends its keying to the
''' far end as TX: edges, a little ahead of the keying line. CW Link holds one per session.
''' A logger writes WinKeyer bytes to the emulator's port; each mark and space of the keying is
''' handed on by Segment as it starts, with its length.
''' </summary>
Public NotInheritable Class ClassRenredexBoxEmulatorService

    Public Event Segment(keyDown As Boolean, durationMs As Double)
    Public Event StatusChanged(message As String)

    Private ReadOnly _buffer As New ClassWinkeySendBuffer()
    Private ReadOnly _keyer As ClassSoftwareCwKeyer
    Private ReadOnly _parser As ClassWinkeyHostParser
    Private _link As ClassWinkeySerialLink

    Public Sub New()
        _keyer = New ClassSoftwareCwKeyer(_buffer) With {
            .OnSegment = Sub(keyDown As Boolean, ms As Double) RaiseEvent Segment(keyDown, ms),
            .OnCharKeyed = Sub(c As Char) _link?.WriteUpstream(CByte(AscW(c) And &HFF)),
            .OnBusyChanged = Sub(busy As Boolean) _parser?.ProcessStatus()}
        _parser = New ClassWinkeyHostParser(_buffer, _keyer, Sub(b As Byte) _link?.WriteUpstream(b), Nothing, Sub() _keyer.Abort())
        AddHandler _parser.Diagnostic, Sub(message As String) RaiseEvent StatusChanged("Box emulator: " & message)
    End Sub

    ''' <summary>Serves the logger's WinKeyer port; returns "" or the reason it could not.</summary>
    Public Function Start(port As String) As String
        If String.IsNullOrWhiteSpace(port) Then Return "Choose the Winkey port on the Keying source tab."
        Dim link As New ClassWinkeySerialLink("Box emulator")
        AddHandler link.StatusChanged, Sub(message As String) RaiseEvent StatusChanged(message)
        Dim failure As String = ""
        If Not link.Open(port, failure) Then Return String.Format("The Winkey port {0} could not be opened ({1}).", port, failure)
        _link = link
        _buffer.Clear()
        _parser.Reset()
        _keyer.Start()
        link.StartLoops(Sub(bytes As Byte(), count As Integer) _parser.Feed(bytes, count))
        RaiseEvent StatusChanged("Box emulator: serving " & port)
        Return ""
    End Function

    Public Async Function StopAsync() As Task
        Dim link = _link
        If link Is Nothing Then Return
        _link = Nothing
        _buffer.Clear()
        _keyer.Abort()
        _keyer.Stop()
        Await link.StopReadingAsync().ConfigureAwait(False)
        Await link.StopWritingAsync().ConfigureAwait(False)
    End Function

End Class
End Namespace
