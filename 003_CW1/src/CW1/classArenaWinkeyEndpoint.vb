#Region "Imports"
Imports System.Text
Imports System.Threading
#End Region

Namespace CW1
''' <summary>
''' Presents itself to a logger as a WinKey on a serial port (or on a
''' detached link): the WinKey host protocol from the logger is parsed, the
''' characters are keyed by the software CW keyer, and keying and completed
''' overs are reported through events.
''' </summary>
Public NotInheritable Class ClassArenaWinkeyEndpoint
    Implements IDisposable

    Public Event StatusChanged(message As String)
    ''' <summary>
    ''' Keying started (True) or the over ended (False).
    ''' </summary>
    Public Event KeyingChanged(active As Boolean)
    ''' <summary>A key-down or key-up element from the keyer.</summary>
    Public Event KeySegment(keyDown As Boolean, durationMs As Double)
    ''' <summary>The send buffer was cleared; mirror that locally.</summary>
    Public Event SoundFlushed()
    ''' <summary>
    ''' Raised once per over with the keyed text, the host speed at its end, and whether it was cut
    ''' short.
    ''' </summary>
    Public Event OverKeyed(text As String, wpm As Integer, cutShort As Boolean)

    ' Grace period added when ending an over and when deciding whether a
    ' cleared over was cut short.
    Private Const KeyerLookaheadMs As Double = 100.0

    Private ReadOnly _buffer As New ClassWinkeySendBuffer
    Private ReadOnly _keyer As ClassSoftwareCwKeyer
    Private ReadOnly _parser As ClassWinkeyHostParser
    Private _link As ClassWinkeySerialLink
    Private _detachedUpstream As Action(Of Byte)

    Private ReadOnly _overLock As New Object
    Private _onAir As Boolean
    Private _keyerBusy As Boolean
    Private ReadOnly _overText As New StringBuilder
    Private _overGeneration As Integer
    Private _overEndTimer As System.Threading.Timer
    Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew
    ' Clock time at which the currently scheduled end of over falls due.
    Private _overEndDueMs As Long

    ' When the keyer last went idle - used to tell whether a cleared over
    ' was cut short.
    Private _idleSinceMs As Long

    Private _bytesFromLogger As Long
    Private _oversKeyed As Integer
    Private _disposed As Boolean

    Public Sub New()
        _keyer = New ClassSoftwareCwKeyer(_buffer)
        _keyer.OnSegment = AddressOf OnKeyerSegment
        _keyer.OnCharKeyed = AddressOf OnKeyerEcho
        _keyer.OnCharacterDone = AddressOf OnKeyerCharacterDone
        _keyer.OnBusyChanged = AddressOf OnKeyerBusyChanged
        _parser = New ClassWinkeyHostParser(_buffer, _keyer,
                                            AddressOf WriteUpstream,
                                            AddressOf OnKeyImmediate,
                                            AddressOf OnClearBuffer)
        AddHandler _parser.Diagnostic, AddressOf Parser_Diagnostic
        _overEndTimer = New System.Threading.Timer(AddressOf OverEndTimerTick,
                                  Nothing, Timeout.Infinite, Timeout.Infinite)
    End Sub

    Public ReadOnly Property Wpm As Integer
        Get
            Return _keyer.HostWpm
        End Get
    End Property

    Public ReadOnly Property BytesFromLogger As Long
        Get
            Return Interlocked.Read(_bytesFromLogger)
        End Get
    End Property

    Public ReadOnly Property OversKeyed As Integer
        Get
            Return Volatile.Read(_oversKeyed)
        End Get
    End Property

    Public ReadOnly Property OnAir As Boolean
        Get
            SyncLock _overLock
                Return _onAir
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property PortName As String
        Get
            ' Empty when detached or closed.
            Return If(_link?.PortName, "")
        End Get
    End Property

    ''' <summary>
    ''' Open the COM port the logger is configured to use and start serving
    ''' it as a WinKey.  Returns False - with the reason in failure - when
    ''' the port cannot be opened.
    ''' </summary>
    Public Function Open(portName As String, ByRef failure As String) As Boolean
        failure = ""
        ' A second Open succeeds without checking the port name and keeps the port already open.
        If _link IsNot Nothing Then Return True
        Dim link As New ClassWinkeySerialLink("LOGGER WinKey")
        AddHandler link.StatusChanged, AddressOf Link_StatusChanged
        If Not link.Open(portName, failure) Then
            ' Unhook the link that failed to open, so it cannot raise status on this object.
            RemoveHandler link.StatusChanged, AddressOf Link_StatusChanged
            Return False
        End If
        ' Set the link and reset the session before the loops start, so no logger byte is parsed
        ' with a stale parser.
        _link = link
        ResetSession()
        link.StartLoops(AddressOf Feed)
        Return True
    End Function

    ''' <summary>
    ''' Start without opening a serial port: bytes for the logger go to
    ''' upstream, and the caller passes the logger's bytes to Feed.
    ''' </summary>
    Friend Sub StartDetached(upstream As Action(Of Byte))
        _detachedUpstream = upstream
        ResetSession()
    End Sub

    ''' <summary>
    ''' Bytes arriving from the logger - from the serving loop, or
    ''' directly.
    ''' </summary>
    Public Sub Feed(bytes() As Byte, count As Integer)
        If bytes Is Nothing Then Return
        Interlocked.Add(_bytesFromLogger, CLng(count))
        _parser.Feed(bytes, count)
    End Sub

    ''' <summary>Immediate halt: clear the buffer and stop keying now.</summary>
    Public Sub Abort()
        ' Empty the queue before aborting the keyer, so nothing queued is left to key; then report
        ' the flush and end the over.
        _buffer.Clear()
        _keyer.Abort()
        OnClearBuffer()
    End Sub

    Private Sub ResetSession()
        _buffer.Clear()
        _parser.Reset()
        Interlocked.Exchange(_bytesFromLogger, 0L)
        Volatile.Write(_oversKeyed, 0)
        _keyer.Start()
    End Sub

    Private Sub OnKeyerSegment(keyDown As Boolean, durationMs As Double)
        Dim wentAudible As Boolean
        SyncLock _overLock
            ' Only the first key-down after an over has ended starts a new over. Its text replaces
            ' whatever was collected before.
            If keyDown AndAlso Not _onAir Then
                _onAir = True
                _overText.Clear()
                wentAudible = True
            End If
        End SyncLock
        ' Events are raised after the lock is released, so handlers cannot deadlock against the
        ' over state.
        If wentAudible Then
            RaiseSafe(Sub() RaiseEvent KeyingChanged(True))
        End If
        RaiseSafe(Sub() RaiseEvent KeySegment(keyDown, durationMs))
    End Sub

    Private Sub OnKeyerCharacterDone(c As Char)
        SyncLock _overLock
            ' Characters finished while no over is on air are dropped from the reported text.
            If _onAir Then _overText.Append(c)
        End SyncLock
    End Sub

    Private Sub OnKeyerEcho(c As Char)
        ' Echo each keyed character back to the logger once it has opened the host mode.
        If _parser.HostOpen Then WriteUpstream(CByte(AscW(c) And &HFF))
    End Sub

    Private Sub OnKeyerBusyChanged(busy As Boolean)
        ' A status byte whenever the keyer's busy state changes, so the
        ' logger knows when keying is complete without polling.
        _parser.ProcessStatus()

        SyncLock _overLock
            _keyerBusy = busy
            If Not busy Then _idleSinceMs = _clock.ElapsedMilliseconds
            _overGeneration += 1
            ' A busy keyer, or no over on air, cancels any pending end of over.
            If busy OrElse Not _onAir Then
                _overEndTimer.Change(Timeout.Infinite, Timeout.Infinite)
                Return
            End If
            ' At 25 wpm an element is 1200 / 25 = 48 ms, so the over ends after ceil(100 + 7 × 48)
            ' = 436 ms of idle. The clamp keeps the divisor within 5 to 99 even if the host speed
            ' is 0 or out of range.
            Dim wpm = Math.Max(5, Math.Min(99, _keyer.HostWpm))
            Dim elementMs = 1200.0 / wpm
            ' End the over only after a word gap (seven dit elements) of idle,
            ' plus the lookahead.
            Dim delayMs = CInt(Math.Ceiling(KeyerLookaheadMs + 7 * elementMs))
            _overEndDueMs = _clock.ElapsedMilliseconds + delayMs
            _overEndTimer.Change(delayMs, Timeout.Infinite)
        End SyncLock
    End Sub

    Private Sub OverEndTimerTick(state As Object)
        Dim text As String
        Dim wpm As Integer
        SyncLock _overLock
            ' Check again under the lock, because keying may restart between scheduling and
            ' firing. A tick already running is not stopped by cancelling the timer.
            If Not _onAir OrElse _keyerBusy Then Return
            ' A tick from an earlier schedule must not end the over before the current one is due.
            Dim remainingMs = _overEndDueMs - _clock.ElapsedMilliseconds
            If remainingMs > 0 Then
                If Not _disposed Then _overEndTimer.Change(CInt(remainingMs), Timeout.Infinite)
                Return
            End If
            text = _overText.ToString
            _overText.Clear()
            _onAir = False
        End SyncLock
        Interlocked.Increment(_oversKeyed)
        wpm = _keyer.HostWpm
        RaiseSafe(Sub() RaiseEvent KeyingChanged(False))
        RaiseSafe(Sub() RaiseEvent OverKeyed(text, wpm, False))
    End Sub

    Private Sub OnClearBuffer()
        ' Report the flush, then end any over in progress.
        RaiseSafe(Sub() RaiseEvent SoundFlushed())
        ClearAndEndOver("cleared by the logger")
    End Sub

    Private Sub ClearAndEndOver(reason As String)
        Dim wasCutShort As Boolean
        Dim text As String
        Dim wpm As Integer
        SyncLock _overLock
            _overGeneration += 1
            _overEndTimer.Change(Timeout.Infinite, Timeout.Infinite)
            If Not _onAir Then Return
            ' Cut short when the keyer was still busy or went idle only
            ' within the lookahead.
            wasCutShort = _keyerBusy OrElse
                          _clock.ElapsedMilliseconds - _idleSinceMs < KeyerLookaheadMs
            text = _overText.ToString
            _overText.Clear()
            _onAir = False
            _keyerBusy = False
        End SyncLock
        Interlocked.Increment(_oversKeyed)
        wpm = _keyer.HostWpm
        If wasCutShort Then
            RaiseSafe(Sub() RaiseEvent StatusChanged($"LOGGER WinKey: over {reason} while keying ('{text.Trim}')."))
        End If
        RaiseSafe(Sub() RaiseEvent KeyingChanged(False))
        RaiseSafe(Sub() RaiseEvent OverKeyed(text, wpm, wasCutShort))
    End Sub

    Private Sub OnKeyImmediate(down As Boolean)
        ' Key-immediate from the logger is not keyed; key-down only reports
        ' that it was ignored.
        If down Then RaiseSafe(Sub() RaiseEvent StatusChanged("LOGGER WinKey: tune (key immediate) from the logger ignored."))
    End Sub

    Private Sub Parser_Diagnostic(message As String)
        RaiseSafe(Sub() RaiseEvent StatusChanged(message))
    End Sub

    Private Sub Link_StatusChanged(message As String)
        RaiseSafe(Sub() RaiseEvent StatusChanged(message))
    End Sub

    Private Sub WriteUpstream(b As Byte)
        ' Bytes to the logger: answers, echoes and status bytes - over the
        ' serial link when it is open, otherwise to the detached upstream.
        Dim link = _link
        ' Read once into a local, because CloseAsync may clear the field at any time.
        If link IsNot Nothing Then
            link.WriteUpstream(b)
            Return
        End If
        Try
            ' Exceptions from the detached upstream are swallowed for the same reason.
            _detachedUpstream?.Invoke(b)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Handler exceptions are swallowed here so they never reach the keyer, parser, timer or serial
    ''' threads that raise these events.
    ''' </summary>
    Private Shared Sub RaiseSafe(raise As Action)
        Try
            raise()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose runs once. It waits at most 6 s for the close, then disposes the timer so no
        ' tick follows.
        If _disposed Then Return
        _disposed = True
        Try
            CloseAsync().Wait(6000)
        Catch
        End Try
        _overEndTimer.Dispose()
        _parser.Dispose()
    End Sub

    ''' <summary>Stop serving, release the port and end the over;
    ''' this object is not disposed, however.</summary>
    Public Async Function CloseAsync() As Task
        ' End the over before stopping the keyer, so a busy keyer still counts as cut short.
        ' Closing twice reports nothing the second time, because the over is no longer on air.
        ClearAndEndOver("port closed")
        _keyer.Stop()
        Dim link = _link
        ' Detach the link before awaiting its loops, so echoes and status bytes written meanwhile
        ' are no longer sent to it.
        _link = Nothing
        _detachedUpstream = Nothing
        If link IsNot Nothing Then
            ' Wait for the serial loops to stop before unhooking the link.
            Await link.StopReadingAsync().ConfigureAwait(False)
            Await link.StopWritingAsync().ConfigureAwait(False)
            RemoveHandler link.StatusChanged, AddressOf Link_StatusChanged
        End If
    End Function
End Class
End Namespace
