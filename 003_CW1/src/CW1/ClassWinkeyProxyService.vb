Namespace CW1
''' <summary>
''' Lets a logger key the OpenShack Box as a WinKeyer: serves the WinKeyer port the logger opens
''' (answering host open, echo and status like a WinKeyer) and hands every byte the logger writes
''' on to the Box as a WINKEY:BYTES command through the send-command delegate.
''' </summary>
Public NotInheritable Class ClassWinkeyProxyService

    Public Enum WinkeyProxyState
        Stopped
        Listening
        Faulted
    End Enum

    Public Event ProxyStateChanged(state As WinkeyProxyState)
    Public Event StatusChanged(message As String)
    ''' <summary>The raw bytes the logger wrote, as they arrive.</summary>
    Public Event LoggerBytesReceived(bytes As Byte())

    Private ReadOnly _buffer As New ClassWinkeySendBuffer()
    Private ReadOnly _keyer As ClassSoftwareCwKeyer
    Private ReadOnly _parser As ClassWinkeyHostParser
    Private _sendCommand As Func(Of String, Task)
    Private _link As ClassWinkeySerialLink

    Public Sub New()
        ' The local keyer only times the echo and the busy status for the logger; the Box keys.
        _keyer = New ClassSoftwareCwKeyer(_buffer) With {
            .OnCharKeyed = Sub(c As Char) _link?.WriteUpstream(CByte(AscW(c) And &HFF)),
            .OnBusyChanged = Sub(busy As Boolean) _parser?.ProcessStatus()}
        _parser = New ClassWinkeyHostParser(_buffer, _keyer, Sub(b As Byte) _link?.WriteUpstream(b), Nothing, Nothing)
        AddHandler _parser.Diagnostic, Sub(message As String) RaiseEvent StatusChanged("Winkey proxy: " & message)
    End Sub

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _link IsNot Nothing
        End Get
    End Property

    ''' <summary>The WinKeyer speed the logger set, which the Box keys its text at; 0 before it set one.</summary>
    Public ReadOnly Property HostWpm As Integer
        Get
            Return If(_parser.HostSpeedSet, _keyer.HostWpm, 0)
        End Get
    End Property

    ''' <summary>Where the logger's bytes go: a Box command line such as "WINKEY:BYTES:0202".</summary>
    Public Sub SetSendCommandDelegate(sendCommand As Func(Of String, Task))
        _sendCommand = sendCommand
    End Sub

    ''' <summary>Opens the logger's WinKeyer port; False when it cannot be opened.</summary>
    Public Function StartAsync(port As String) As Task(Of Boolean)
        If _link IsNot Nothing Then Return Task.FromResult(True)
        Dim link As New ClassWinkeySerialLink("Winkey proxy")
        AddHandler link.StatusChanged, Sub(message As String) RaiseEvent StatusChanged(message)
        Dim failure As String = ""
        If Not link.Open(port, failure) Then
            RaiseEvent StatusChanged($"Winkey proxy: {port} could not be opened ({failure})")
            RaiseEvent ProxyStateChanged(WinkeyProxyState.Faulted)
            Return Task.FromResult(False)
        End If
        _link = link
        _buffer.Clear()
        _parser.Reset()
        _keyer.Start()
        link.StartLoops(AddressOf OnLoggerBytes)
        RaiseEvent StatusChanged($"Winkey proxy: serving {port}")
        RaiseEvent ProxyStateChanged(WinkeyProxyState.Listening)
        Return Task.FromResult(True)
    End Function

    Private Sub OnLoggerBytes(bytes As Byte(), count As Integer)
        Dim chunk(count - 1) As Byte
        Array.Copy(bytes, chunk, count)
        RaiseEvent LoggerBytesReceived(chunk)
        _parser.Feed(chunk, count)
        _sendCommand?.Invoke("WINKEY:BYTES:" & BitConverter.ToString(chunk).Replace("-", ""))
    End Sub

    Public Async Function StopAsync() As Task
        Dim link = _link
        If link Is Nothing Then Return
        _link = Nothing
        _buffer.Clear()
        _keyer.Abort()
        _keyer.Stop()
        Await link.StopReadingAsync().ConfigureAwait(False)
        Await link.StopWritingAsync().ConfigureAwait(False)
        RaiseEvent StatusChanged("Winkey proxy: stopped")
        RaiseEvent ProxyStateChanged(WinkeyProxyState.Stopped)
    End Function

End Class
End Namespace
