#Region " Imports "

Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

#End Region

Namespace CW1

''' <summary>
''' Drives a separate ham interface box on a COM port directly: CW through a chosen handshake line
''' (DTR or RTS), PTT through the other one. The software keyer (ClassSoftwareCwKeyer) renders the
''' text into prosign-exact key-marks and inter-mark gaps, and the replay engine
''' (ClassSerialKeyingReplay) drives the lines with the cache and the lead/tail settings.
''' Besides SEND text, these line commands are understood:
'''   TX:CACHE:ms | TX:CACHE:SHOW | TX:CACHE:AUTO, TX:FLUSH, TX:CLEAR, TX:MAXON:RESET,
'''   TX:STATS:RESET, TX:SHOW and timed edges "TX: state ms"
'''   PTT:SET:ON | PTT:SET:OFF | PTT:ON | PTT:OFF | PTT:DELAY:ms | PTT:LEAD:ms
'''   KEYOUT:ON | KEYOUT:OFF | TUNE:n | TUNE:OFF | STOP:ALL | STARTPING:NOW | PING: | PONG:
'''
''' The box either opens the COM port itself (ClassRigPortPassThrough, optionally passing CAT
''' through to rigctld on a loopback port) or runs on a pass-through port that is already open,
''' reserving only its own handshake lines there.
''' </summary>
Public NotInheritable Class ClassSerialKeyingBox
    Implements IDl2ccLocalInterface, IDisposable

#Region " Enums, Types, Constants "

    ''' <summary>The handshake line one of the two roles can be driven from.</summary>
    Public Enum KeyLine
        None
        Dtr
        Rts
    End Enum

    ''' <summary>The serial port link parameters chosen for the box.</summary>
    Public Class SerialSettings
        Public Property BaudRate As Integer = 9600
        Public Property DataBits As Integer = 8
        Public Property StopBits As StopBits = IO.Ports.StopBits.One
        Public Property Parity As Parity = IO.Ports.Parity.None
        Public Property HardwareHandshake As Boolean = False
        Public Property DtrHigh As Boolean = False
        Public Property RtsHigh As Boolean = False

        ''' <summary>Canonical, comparable text form of the settings.</summary>
        Public Function Signature() As String
            ' The field order is fixed. Changing any field, or the order, changes the signature,
            ' and a stored signature then no longer matches.
            Return $"{BaudRate},{DataBits},{StopBits},{Parity},{HardwareHandshake},{DtrHigh},{RtsHigh}"
        End Function
    End Class

    ''' <summary>
    ''' Raised only from the outbound thread, never from the caller of Write.
    ''' </summary>
    Public Event DataReceived(data As Byte()) Implements IDl2ccLocalInterface.DataReceived

    ''' <summary>Raised when the running link's state changes (started, stopped, faulted).</summary>
    Public Event StatusChanged(text As String, isError As Boolean)

    ''' <summary>Raised when an already running link fails.</summary>
    Public Event Faulted(reason As String)

    ''' <summary>WPM used for SEND text that gives no valid speed of its own.</summary>
    Private Const DefaultTextWpm As Integer = 25

    ' SEND command prefixes, longest stem first, with the number of numeric fields after each.
    Private Shared ReadOnly SendPrefixes As String() = {"SENDNTWPMFREQFARNS:", "SENDWPMFREQFARNS:", "SENDNTWPMFREQ:", "SENDWPMFREQ:", "SENDNTWPM:", "SENDWPM:", "SENDNT:", "SEND:"}
    ''' <summary>
    ''' This array matches SendPrefixes index for index. Both must change together.
    ''' </summary>
    Private Shared ReadOnly SendNumericFields As Integer() = {3, 3, 2, 2, 1, 1, 0, 0}

#End Region

#Region " Serial core "

    Private ReadOnly _log As Action(Of String)

    ''' <summary>Timing holdback and line replay.</summary>
    Private ReadOnly _replay As ClassSerialKeyingReplay

    ' The software keyer: renders SEND text into key-marks and inter-mark gaps from _buffer,
    ' whose OnSegment reports the real mark/space periods into _replay.
    ''' <summary>Software CW keyer and its send buffer.</summary>
    Private ReadOnly _buffer As New ClassWinkeySendBuffer
    Private ReadOnly _keyer As ClassSoftwareCwKeyer

    ' Complete lines (LF terminated) reassembled from the incoming byte stream.
    Private ReadOnly _lineBuffer As New StringBuilder
    Private ReadOnly _lineSync As New Object

    ''' <summary>
    ''' Started at construction. Ping times are milliseconds on this clock, not wall time.
    ''' </summary>
    Private ReadOnly _clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew

    ' Serializes the share reference and connection state so they change atomically.
    Private Readonly _stateSync As New Object

    ' The outbound byte relay: the DataReceived subscribers run on a dedicated thread reading
    ' this queue, so a listener that blocks never keeps the reader from draining the port.
    Private _outbound As BlockingCollection(Of Byte())
    Private _outboundThread As Thread

    ' Serial port device the lines are driven on.
    Dim _share As ClassRigPortPassThrough
    ' Whether this box opened the share itself.
    Dim _ownsShare As Boolean

    Dim _portName As String = ""

    ' Which line does what, CW or PTT:
    Dim _cwLine As KeyLine = KeyLine.None
    Dim _pttLine As KeyLine = KeyLine.None

    Dim _configSignature As String = ""
    Dim _running As Boolean
    Dim _disposed As Boolean

    ' Statistics.
    Private _edgesReceived As Long
    Private _textsKeyed As Long

#End Region

#Region " Construction "

    ''' <param name="log">Optional diagnostic sink; defaults to a no-op.</param>
    Public Sub New(log As Action(Of String))
        ' Without a sink, every log call goes to a no-op, so _log is never Nothing.
        _log = If(log, Sub(text As String)
                       End Sub)

        ' The replay drives the hardware only through these two delegates.
        _replay = New ClassSerialKeyingReplay(AddressOf DriveKeyLine, AddressOf DrivePttLine, _log)

        ' The keyer renders from the send buffer.
        _keyer = New ClassSoftwareCwKeyer(_buffer)
        ' Pass the keying mark/space periods through to the replay.
        _keyer.OnSegment = AddressOf OnKeySegment
        _keyer.StackedJoinUnits = 3
        _keyer.HostWpm = DefaultTextWpm
    End Sub

#End Region

#Region " Connection state "

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _running
        End Get
    End Property

    ''' <summary>The COM port the running box is using, or empty when it is idle.</summary>
    Public ReadOnly Property PortName As String
        Get
            Return If(_running, _portName, "")
        End Get
    End Property

    ''' <summary>The rigctld loopback TCP port the shared serial link talks on, or zero when
    ''' no serial link is open.</summary>
    Public ReadOnly Property CatLoopbackPort As Integer
        Get
            ' Read once into a local, because Stop can set _share to Nothing on another thread
            ' between the check and the use.
            Dim _pt As ClassRigPortPassThrough = _share
            Return If(_running AndAlso _pt IsNot Nothing, _pt.CatLoopbackPort, 0)
        End Get
    End Property

    ''' <summary>The running link's configuration signature (port and roles), or empty when
    ''' idle.</summary>
    Public ReadOnly Property ConfigSignature As String
        Get
            Return If(_running, _configSignature, "")
        End Get
    End Property

    ''' <summary>The full configuration signature: the core signature plus the serial link
    ''' parameters.</summary>
    Public Shared Function BuildConfigSignature(portName As String, cwLine As KeyLine,
                                                pttLine As KeyLine, shareCat As Boolean,
                                                settings As SerialSettings) As String
        ' Null settings give the default signature, so passing Nothing compares equal to passing
        ' New SerialSettings().
        Return BuildCoreSignature(portName, cwLine, pttLine, shareCat) & "|" &
               If(settings, New SerialSettings()).Signature()
    End Function

    ''' <summary>The port and role map alone, without the link parameters.</summary>
    Public Shared Function BuildCoreSignature(portName As String, cwLine As KeyLine,
                                              pttLine As KeyLine, shareCat As Boolean) As String
        ' The port name is trimmed and upper-cased, so "com3 " and "COM3" give the same signature.
        Return $"{(If(portName, "")).Trim().ToUpperInvariant()}|{cwLine}|{pttLine}|{shareCat}"
    End Function

    ''' <summary>One line of lifetime statistics: edges and texts, pass-through totals when the
    ''' box owns the port, then the replay timing.</summary>
    Public Function DescribeStatistics() As String
        Dim _pt As ClassRigPortPassThrough = _share
        Return $"edges_in={Interlocked.Read(_edgesReceived)} texts={Interlocked.Read(_textsKeyed)} " &
               If(_pt IsNot Nothing AndAlso _ownsShare, _pt.DescribeStatistics() & " ", "") &
               _replay.DescribeTiming() & " " & _replay.DescribeShow()
    End Function

    ''' <summary>The replay holdback, exposed for the rig wrapper.</summary>
    Friend ReadOnly Property Replay As ClassSerialKeyingReplay
        Get
            Return _replay
        End Get
    End Property

#End Region

#Region " Start / stop "

    ''' <summary>
    ''' Opens the COM port and enables the box. cwLine/pttLine are the handshake lines the CW and
    ''' PTT go out over.
    ''' </summary>
    Public Function Start(portName As String, cwLine As KeyLine, pttLine As KeyLine,
                          shareCat As Boolean, settings As SerialSettings) As Boolean
        [Stop]()
        ' The disposed check comes after Stop, so a disposed box still releases whatever it held
        ' and then refuses to start.
        If _disposed Then Return False

        settings = If(settings, New SerialSettings())
        portName = If(portName, "").Trim()
        If portName.Length = 0 Then
            RaiseStatus("No COM port selected.", True)
            Return False
        End If
        If Not CheckLines(cwLine, pttLine) Then Return False

        Dim _pt As New ClassRigPortPassThrough(_log)
        Dim _err As String = ""
        If Not _pt.Open(portName, settings,
                             UsesLine(KeyLine.Dtr, cwLine, pttLine),
                             UsesLine(KeyLine.Rts, cwLine, pttLine),
                             shareCat, _err) Then
            ' A port that failed to open is disposed here. Otherwise it would be left behind,
            ' since it is never stored in _share.
            _pt.Dispose()
            RaiseStatus(_err, True)
            Return False
        End If

        ' Run must come before the log line, because Run is what sets _portName.
        Run(_pt, True, cwLine, pttLine, BuildConfigSignature(portName, cwLine, pttLine, shareCat, settings))
        _log.Invoke($"Serial keying started on {_portName}: CW={LineName(cwLine)} PTT={LineName(pttLine)}" &
                    If(shareCat, $", CAT for rigctld on 127.0.0.1:{_pt.CatLoopbackPort}", ", keying only"))
        RaiseStatus(DescribeReady(), False)
        Return True
    End Function

    ''' <summary>
    ''' Runs the keying box over a pass-through port that is already open, sharing it without a
    ''' second COM handle; the COM settings belong to the port opener and are not touched.
    ''' cwLine/pttLine are the handshake lines the CW and PTT go out over.
    ''' </summary>
    Public Function StartOnShare(share As ClassRigPortPassThrough,
                                 cwLine As KeyLine, pttLine As KeyLine,
                                 settings As SerialSettings) As Boolean
        [Stop]()
        If _disposed Then Return False
        If share Is Nothing OrElse Not share.IsOpen Then
            RaiseStatus("The radio's COM port is not open.", True)
            Return False
        End If
        If Not CheckLines(cwLine, pttLine) Then Return False

        ' Reserve the handshake lines this box drives on the shared port:
        share.ReserveLines(UsesLine(KeyLine.Dtr, cwLine, pttLine),
                              UsesLine(KeyLine.Rts, cwLine, pttLine))
        ' A shared port always records shareCat as True in its signature. The link parameters in
        ' it come from the caller and are not applied to the port.
        Run(share, False, cwLine, pttLine, BuildConfigSignature(share.PortName, cwLine, pttLine, True, settings))
        _log.Invoke($"Serial keying started on {_portName}: CW={LineName(cwLine)} PTT={LineName(pttLine)}, port shared (127.0.0.1:{share.CatLoopbackPort}).")
        RaiseStatus(DescribeReady(), False)
        Return True
    End Function

    Private Shared Function UsesLine(line As KeyLine, cwLine As KeyLine, pttLine As KeyLine) As Boolean
        Return cwLine = line OrElse pttLine = line
    End Function

    Private Function CheckLines(cwLine As KeyLine, pttLine As KeyLine) As Boolean
        ' At least one role must have a line. Two None roles are caught here and never reach the
        ' equality test below.
        If cwLine = KeyLine.None AndAlso pttLine = KeyLine.None Then
            RaiseStatus("Choose a line for CW or PTT.", True)
            Return False
        End If
        ' Only a real line can clash. CW on None with PTT on DTR is allowed.
        If cwLine <> KeyLine.None AndAlso cwLine = pttLine Then
            RaiseStatus("CW and PTT need different lines.", True)
            Return False
        End If
        Return True
    End Function

    Private Sub Run(share As ClassRigPortPassThrough, ownsShare As Boolean,
                    cwLine As KeyLine, pttLine As KeyLine, signature As String)
        SyncLock _stateSync
            _share = share
            _ownsShare = ownsShare
            _portName = share.PortName
            _cwLine = cwLine
            _pttLine = pttLine
            _configSignature = signature
        End SyncLock

        ' The handler is attached before _running is set. A fault raised in that gap is ignored by
        ' Share_Faulted.
        AddHandler share.Faulted, AddressOf Share_Faulted

        ' Each run gets a fresh queue, because the previous one is completed in Stop and disposed
        ' by its loop.
        _outbound = New BlockingCollection(Of Byte())()
        _outboundThread = New Thread(AddressOf OutboundLoop) With {.IsBackground = True, .Name = "SerialKeyingBoxOutbound"}
        ' The queue goes to the thread as its state, so the loop keeps draining and later disposes
        ' its own queue even after Stop sets _outbound to Nothing or a new Run makes a fresh one.
        _outboundThread.Start(_outbound)

        ' Set before the replay and keyer start, because OnKeySegment only forwards periods while
        ' _running is True.
        _running = True

        _replay.ResetStatistics()
        _replay.Start()
        _keyer.Start()
    End Sub

    ''' <summary>What a started box does, as one status line.</summary>
    Public Function DescribeReady() As String
        Dim _roles As New Generic.List(Of String)
        If _cwLine <> KeyLine.None Then _roles.Add("CW on " & LineName(_cwLine))
        If _pttLine <> KeyLine.None Then _roles.Add("PTT on " & LineName(_pttLine))
        Return $"Ready: {String.Join(", ", _roles)} of {_portName}." &
               If(CatLoopbackPort > 0, " rigctld uses the same port through OpenShack.", "")
    End Function

    ''' <summary>Stops the keyer box and releases every handshake line; a port this box opened
    ''' is closed, a shared port only gets its lines released.</summary>
    Public Sub [Stop]()
        ' Stop does nothing when the box is idle and holds no share. This makes the Stop at the
        ' top of Start and Dispose harmless.
        If Not _running AndAlso _share Is Nothing Then Return

        Dim _wasRunning As Boolean = _running
        ' The statistics are read before teardown because DescribeStatistics reads _share, which
        ' is set to Nothing further down.
        Dim _stats As String = If(_wasRunning, DescribeStatistics(), "")
        ' _running goes false before anything is torn down. From here on OnKeySegment drops
        ' periods, Write ignores input and Share_Faulted ignores faults, so nothing new starts
        ' while the share is detached.
        _running = False

        ' Toss outstanding text and release the keyed line:
        _buffer.Clear()
        _keyer.Abort()
        _keyer.Stop()
        _replay.Stop()

        ' Detach the share from the state under the lock.
        Dim _pt As ClassRigPortPassThrough
        Dim _ownsSharedDevice As Boolean
        Dim _obsoleteQueue As BlockingCollection(Of Byte())

        SyncLock _stateSync
            ' The share is detached under the lock, so the connection state changes in one step.
            _pt = _share
            _ownsSharedDevice = _ownsShare
            _share = Nothing
        End SyncLock

        If _pt IsNot Nothing Then
            ' The handler is removed before the port is closed, so closing it raises no fault into
            ' this box.
            RemoveHandler _pt.Faulted, AddressOf Share_Faulted
            If _ownsSharedDevice Then
                ' Closes the serial port.
                _pt.Dispose()
            Else
                ' Only release the lines reserved on the shared port.
                _pt.ReserveLines(False, False)
            End If
        End If

        ' Close the outbound queue, too.
        _obsoleteQueue = _outbound
        _outbound = Nothing
        Try
            ' CompleteAdding lets OutboundLoop send what is already queued, leave its loop and
            ' dispose the queue. An Emit racing with this gets an exception on Add, which Emit
            ' swallows.
            _obsoleteQueue?.CompleteAdding()
        Catch
        End Try

        If _wasRunning Then
            _log.Invoke($"Serial keying stopped. {_stats}")
            RaiseStatus("Off.", False)
        End If
    End Sub

    ''' <summary>
    ''' Drops any pending text, aborts the keyer and releases the CW and PTT lines.
    ''' </summary>
    Public Sub ReleaseKeying()
        ' Unlike Stop, this leaves the link, the port and the outbound relay running.
        _buffer.Clear()
        _keyer.Abort()
        _replay.ReleaseAll()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        [Stop]()
        ' The flag is set after Stop, so Stop runs in full. A second Dispose returns at once.
        _disposed = True
        _replay.Dispose()
    End Sub

#End Region

#Region " Status & Faults "

    ' The share raises Faulted from its own I/O threads; a failed link must be shut down
    ' (releasing its handshake lines) and reported, so queue onto the thread pool and never
    ' stall the share's I/O.
    ''' <summary>Handles a fault of the share on the thread pool.</summary>
    Private Sub Share_Faulted(reason As String)
        ' The queued work calls Stop before reporting, so the last status subscribers see is this
        ' error and not Stop's "Off." line. If Stop has already run, the second call returns at
        ' once.
        If _running Then
            ThreadPool.QueueUserWorkItem(Sub()
                                             [Stop]()
                                             RaiseStatus(reason, True)
                                             Try
                                                 ' Exceptions from Faulted subscribers are swallowed,
                                                 ' because an unhandled exception on a thread-pool
                                                 ' thread ends the process.
                                                 RaiseEvent Faulted(reason)
                                             Catch
                                             End Try
                                         End Sub)
        End If
    End Sub

    Private Sub RaiseStatus(text As String, isError As Boolean)
        Try
            RaiseEvent StatusChanged(text, isError)
        Catch
        End Try
    End Sub

#End Region

#Region " Replay "

    ''' <summary>Drives the CW handshake line and keeps the mark statistics.</summary>
    Private Sub DriveKeyLine(state As Boolean)
        ' The line is driven before the time is taken, so the statistics measure the period after
        ' the line actually changed.
        SetLine(_cwLine, state)

        ' Transmit statistics: key marks keyed this TX, with the time the key spent down and the
        ' shortest and longest single mark; logged with the PTT release.
        Dim _nowUs As Long = ClassSerialKeyingReplay.NowUs()
        If state Then
            ' Mark begins.
            _markStartUs = _nowUs
        ElseIf _markStartUs > 0 Then
            ' Mark ends.
            Dim _markUs As Long = _nowUs - _markStartUs
            _markStartUs = 0
            _txMarks += 1
            _txKeyDownUs += _markUs
            ' The shortest mark is reset to 0 at PTT up, so the first mark must seed it; Math.Min
            ' against 0 would stay 0 forever. Marks of 60 and 180 ms give shortest 60 and longest
            ' 180.
            _txShortestMarkUs = If(_txMarks = 1, _markUs, Math.Min(_txShortestMarkUs, _markUs))
            _txLongestMarkUs = Math.Max(_txLongestMarkUs, _markUs)
        End If
    End Sub

    Private _markStartUs As Long

    ' The handshake line keying PTT.
    Private Sub DrivePttLine(state As Boolean)
        SetLine(_pttLine, state)

        ' TX statistics: time of the PTT ON and the PTT OFF summary line.
        Dim _nowUs As Long = ClassSerialKeyingReplay.NowUs()
        ' PTT up resets the per-transmission counters. Marks keyed while PTT stays down add to the
        ' previous counters.
        If state Then
            _txStartUs = _nowUs
            _txMarks = 0
            _txKeyDownUs = 0
            _txShortestMarkUs = 0
            _txLongestMarkUs = 0
            LogOffThread($"TX start: PTT {DescribeLine(_pttLine)} up.")
        ElseIf _txStartUs > 0 Then
            ' Microseconds are turned into whole milliseconds by integer division: 1,234,567 us
            ' gives 1234 ms.
            Dim _ms As Long = (_nowUs - _txStartUs) \ 1000
            _txStartUs = 0
            Dim _marks As String = If(_txMarks = 0, "no CW marks",
                $"{_txMarks} CW marks on {DescribeLine(_cwLine)}, key down {_txKeyDownUs \ 1000} ms in total, " &
                $"shortest {_txShortestMarkUs \ 1000} ms, longest {_txLongestMarkUs \ 1000} ms")
            LogOffThread($"TX end: PTT {DescribeLine(_pttLine)} down after {_ms} ms; {_marks}.")
        End If
    End Sub

    Private _txStartUs As Long
    Private _txMarks As Integer
    Private _txKeyDownUs, _txShortestMarkUs, _txLongestMarkUs As Long

    ''' <summary>
    ''' Queues a log line for writing on the thread pool, so the line-driving threads are never
    ''' slowed down by the log sink.
    ''' </summary>
    Private Sub LogOffThread(text As String)
        _lineLog.Enqueue(text)
        ' Only the caller that flips the flag from 0 to 1 queues a drain, so at most one
        ' DrainLineLog runs at a time and the lines are written in order.
        If Interlocked.CompareExchange(_lineLogDraining, 1, 0) = 0 Then
            ThreadPool.QueueUserWorkItem(AddressOf DrainLineLog)
        End If
    End Sub

    Private ReadOnly _lineLog As New ConcurrentQueue(Of String)
    Private _lineLogDraining As Integer

    Private Sub DrainLineLog(state As Object)
        While True
            Dim _text As String = Nothing
            While _lineLog.TryDequeue(_text)
                Try
                    _log.Invoke(_text)
                Catch
                End Try
            End While
            Volatile.Write(_lineLogDraining, 0)
            ' Clearing the flag and then re-checking the queue closes a race: a line enqueued
            ' after the inner loop emptied the queue, while the flag was still 1, queued no drain
            ' of its own. This thread reclaims the flag and goes round again. If another drain has
            ' already claimed it, this one just returns.
            If _lineLog.IsEmpty OrElse Interlocked.CompareExchange(_lineLogDraining, 1, 0) <> 0 Then Return
        End While
    End Sub

    Private Shared Function DescribeLine(line As KeyLine) As String
        Return If(line = KeyLine.None, "(no line)", LineName(line))
    End Function

    Private Sub SetLine(line As KeyLine, high As Boolean)
        ' After Stop sets _share to Nothing, late line changes from the replay are ignored.
        If line <> KeyLine.None Then _share?.SetLine(line, high)
    End Sub

    ''' <summary>Passes a mark or space period measured by the software keyer to the replay.</summary>
    ''' <param name="keyDown">True for a mark, False for a space.</param>
    ''' <param name="durationMs">The period's length in milliseconds.</param>
    Private Sub OnKeySegment(keyDown As Boolean, durationMs As Double)
        ' Milliseconds become microseconds, and a negative period is clamped to 0: 48.0 ms becomes
        ' 48000 us.
        If _running Then _replay.AddTextPeriod(keyDown, CLng(Math.Max(0.0, durationMs) * 1000))
    End Sub

#End Region

#Region " Line naming "

    Public Shared Function LineName(line As KeyLine) As String
        Select Case line
            Case KeyLine.Dtr : Return "DTR"
            Case KeyLine.Rts : Return "RTS"
            Case Else : Return "Off"
        End Select
    End Function

    ''' <summary>Parses a DTR/RTS/Off text back into a KeyLine; anything else is None.</summary>
    Public Shared Function ParseLine(name As String) As KeyLine
        ' "OFF", an empty string and any unknown text all give None.
        Select Case If(name, "").Trim().ToUpperInvariant()
            Case "DTR" : Return KeyLine.Dtr
            Case "RTS" : Return KeyLine.Rts
            Case Else : Return KeyLine.None
        End Select
    End Function

#End Region

#Region " Serial In (IDl2ccLocalInterface) "

    ''' <summary>Accepts bytes arriving from the rig side; bytes are accumulated and each
    ''' complete line is handed to the command parser.</summary>
    Public Sub Write(data As Byte()) Implements IDl2ccLocalInterface.Write
        ' Bytes that arrive while the box is stopped are dropped and never buffered.
        If _running AndAlso data IsNot Nothing AndAlso data.Length > 0 Then
            Dim _lines As New Generic.List(Of String)
            SyncLock _lineSync
                ' This is ASCII decoding, so any non-ASCII byte arrives as "?".
                _lineBuffer.Append(Encoding.ASCII.GetString(data))
                Dim _text As String = _lineBuffer.ToString()
                Dim _index As Integer = _text.IndexOf(ControlChars.Lf)
                While _index >= 0
                    ' Both LF and CRLF endings are accepted. A partial line stays in the buffer
                    ' until a later call completes it.
                    _lines.Add(_text.Substring(0, _index).TrimEnd(ControlChars.Cr).Trim())
                    _text = _text.Substring(_index + 1)
                    _index = _text.IndexOf(ControlChars.Lf)
                End While
                _lineBuffer.Clear()
                _lineBuffer.Append(_text)
            End SyncLock

            ' Execute the complete lines in sequence:
            For Each _command As String In _lines
                If _command.Length = 0 Then Continue For
                Try
                    HandleLine(_command)
                Catch _ex As Exception
                    _log.Invoke($"Serial keying: '{_command}' failed: {_ex.Message}")
                End Try
            Next
        End If
    End Sub

    ''' <summary>Dispatches one command line to its handler.</summary>
    Private Sub HandleLine(line As String)
        ' Matching uses the upper-case copy. Payloads are taken from the original line, so a PING
        ' echo and SEND text keep their case until KeyText upper-cases the text.
        Dim _upper As String = line.ToUpperInvariant()

        If _upper.StartsWith("TX:", StringComparison.Ordinal) Then
            HandleTxCommand(line.Substring(3), _upper.Substring(3))
            Return
        End If

        If _upper = "STARTPING:NOW" Then
            StartPing(False)
            Return
        End If

        If _upper.StartsWith("PING:", StringComparison.Ordinal) Then
            Emit("PONG:" & line.Substring("PING:".Length))
            Return
        End If

        If _upper.StartsWith("PONG:", StringComparison.Ordinal) Then
            HandlePong()
            Return
        End If

        If _upper = "STOP:ALL" Then
            _buffer.Clear()
            _keyer.Abort()
            _replay.StopText()
            Emit("<STOP:ALL ok>")
            Return
        End If

        If _upper = "PTT:SET:ON" Then
            _replay.PttSetOn()
            Emit("<PTT set=ON>")
            Return
        End If

        If _upper = "PTT:SET:OFF" Then
            _replay.PttSetOff()
            Emit("<PTT set=OFF>")
            Return
        End If

        If _upper = "PTT:ON" Then
            _replay.SetPttEnabled(True)
            Emit("<PTT enabled=ON>")
            Return
        End If

        If _upper = "PTT:OFF" Then
            _replay.SetPttEnabled(False)
            Emit("<PTT enabled=OFF>")
            Return
        End If

        ' This exact SHOW match must stay ahead of the PTT:DELAY: prefix test.
        If _upper = "PTT:DELAY:SHOW" Then
            Emit($"<PTT delay={_replay.PttTailMs}ms>")
            Return
        End If

        If _upper.StartsWith("PTT:DELAY:", StringComparison.Ordinal) Then
            Dim _delay As Integer
            ' A value outside 0..1000 ms, or one that is not a number, leaves the setting
            ' unchanged. The current value is echoed either way.
            If Integer.TryParse(line.Substring("PTT:DELAY:".Length).Trim(), _delay) AndAlso _delay >= 0 AndAlso _delay <= 1000 Then
                _replay.PttTailMs = _delay
            End If
            Emit($"<PTT delay={_replay.PttTailMs}ms>")
            Return
        End If

        If _upper = "PTT:LEAD:SHOW" Then
            Emit($"<PTT lead={_replay.PttLeadMs}ms>")
            Return
        End If

        If _upper.StartsWith("PTT:LEAD:", StringComparison.Ordinal) Then
            Dim _lead As Integer
            ' Same rule as the tail: only 0..1000 ms is accepted, and the current value is always
            ' echoed.
            If Integer.TryParse(line.Substring("PTT:LEAD:".Length).Trim(), _lead) AndAlso _lead >= 0 AndAlso _lead <= 1000 Then
                _replay.PttLeadMs = _lead
            End If
            Emit($"<PTT lead={_replay.PttLeadMs}ms>")
            Return
        End If

        If _upper = "KEYOUT:ON" Then
            _replay.SetKeyOutEnabled(True)
            Emit("<KEYOUT enabled>")
            Return
        End If

        If _upper = "KEYOUT:OFF" Then
            _replay.SetKeyOutEnabled(False)
            Emit("<KEYOUT disabled>")
            Return
        End If

        ' TUNE:OFF must be tested before the TUNE: prefix. Otherwise "OFF" would fail to parse and
        ' report a range error.
        If _upper = "TUNE:OFF" Then
            _replay.SetTune(0)
            Emit("<TUNE off>")
            Return
        End If

        If _upper.StartsWith("TUNE:", StringComparison.Ordinal) Then
            Dim _seconds As Integer
            ' Only 1..30 seconds starts tuning. Anything else only reports the range.
            If Integer.TryParse(line.Substring("TUNE:".Length).Trim(), _seconds) AndAlso _seconds >= 1 AndAlso _seconds <= 30 Then
                _replay.SetTune(_seconds)
                Emit($"<TUNE on {_seconds}s>")
                Return
            End If
            Emit("<TUNE error: range 1..30 seconds>")
            Return
        End If

        ' SEND is matched last. A line that matches nothing is ignored with no reply.
        If _upper.StartsWith("SEND", StringComparison.Ordinal) Then
            HandleSend(line)
        End If
    End Sub

    ''' <summary>Handles the TX: commands: the cache setting, flush, clear, resets, show, and
    ''' timed edges given as "state ms" fields separated by spaces.</summary>
    Private Sub HandleTxCommand(body As String, upperBody As String)
        If upperBody.StartsWith("CACHE:", StringComparison.Ordinal) Then
            Dim _value As String = upperBody.Substring("CACHE:".Length).Trim()
            Select Case _value
                Case "SHOW"
                    Emit($"<TX cache={_replay.CacheMs}ms>")
                Case "AUTO"
                    StartPing(True)
                Case Else
                    Dim _cacheMs As Integer
                    If Integer.TryParse(_value, _cacheMs) Then _replay.CacheMs = _cacheMs
                    Emit($"<TX cache set to {_replay.CacheMs}ms>")
            End Select
        ElseIf upperBody = "FLUSH" Then
            _replay.Flush()
            Emit("<TX flush>")
        ElseIf upperBody = "CLEAR" Then
            _replay.ClearPlayback()
            Emit("<TX cleared>")
        ElseIf upperBody = "MAXON:RESET" Then
            _replay.ResetMaxOn()
            Emit("<TX on_max reset>")
        ElseIf upperBody = "STATS:RESET" Then
            _replay.ResetStatistics()
            Emit("<TX stats reset>")
        ElseIf upperBody = "SHOW" Then
            Emit(_replay.DescribeShow())
        Else
            ' A timed key edge: state and milliseconds.
            Dim _parts As String() = body.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim _state As Integer
            Dim _ms As Double
            ' The invariant culture makes "12.5" parse the same whatever the machine's locale.
            If _parts.Length < 3 OrElse Not Integer.TryParse(_parts(1), _state) OrElse
                    Not Double.TryParse(_parts(2), NumberStyles.Any, CultureInfo.InvariantCulture, _ms) Then
                Emit("<TX: invalid format>")
            Else
                Interlocked.Increment(_edgesReceived)
                ' Any state outside 0..1 counts as key down (1). Negative milliseconds become 0,
                ' and CLng rounds half to even, so 12.5 becomes 12.
                If Not _replay.EnqueueEdge(If(_state > 1 OrElse _state < 0, 1, _state), CLng(Math.Max(0.0, _ms))) Then
                    Emit("<TX buffer full>")
                End If
            End If
        End If
    End Sub

    Private Readonly _pingSync As New Object
    Private _pingSentMs As Long
    Private _pingPending As Boolean

    ' TX:CACHE:AUTO starts a ping with the auto-cache flag set; when the PONG comes back, the
    ' cache is set to one and a half times the round trip, clamped to 100..1000 ms.
    Private _pingAutoCacheSet As Boolean

    Private Sub StartPing(autoCache As Boolean)
        Dim _now As Long = _clock.ElapsedMilliseconds
        SyncLock _pingSync
            _pingSentMs = _now
            _pingPending = True
            ' The auto flag is only ever set here. A plain ping sent before the PONG arrives still
            ' applies the auto cache, and the round trip is timed from the newest ping.
            If autoCache Then _pingAutoCacheSet = True
        End SyncLock

        Emit("PING:" & _now.ToString(CultureInfo.InvariantCulture))
    End Sub

    Private Sub HandlePong()
        Dim _roundTripMs As Long
        Dim _autoCache As Boolean
        SyncLock _pingSync
            ' A PONG with no ping pending, or a second PONG for the same ping, is ignored.
            If Not _pingPending Then Return
            _pingPending = False
            ' Clamped so the round trip is never negative.
            _roundTripMs = Math.Max(0L, _clock.ElapsedMilliseconds - _pingSentMs)
            _autoCache = _pingAutoCacheSet
            _pingAutoCacheSet = False
        End SyncLock

        _replay.NoteRoundTrip(_roundTripMs)
        Emit($"<PING time={_roundTripMs}ms>")

        If _autoCache Then
            ' A 120 ms round trip gives 180 ms. 40 ms gives 60, raised to 100. 900 ms gives 1350,
            ' cut to 1000.
            _replay.CacheMs = CInt(Math.Max(100L, Math.Min(1000L, _roundTripMs * 3 \ 2)))
            Emit($"<TX cache set to {_replay.CacheMs}ms>")
        End If
    End Sub

    ''' <summary>Parses a SEND command: the prefix, its numeric fields (the first one is the
    ''' speed) and the text to key.</summary>
    Private Sub HandleSend(line As String)
        Dim _upper As String = line.ToUpperInvariant()

        ' Longest stem first, so a longer prefix is never mistaken for a shorter one.
        For _i As Integer = 0 To SendPrefixes.Length - 1
            If _upper.StartsWith(SendPrefixes(_i), StringComparison.Ordinal) Then
                Dim _body As String = line.Substring(SendPrefixes(_i).Length)
                Dim _wpm As Integer = 0
                ' Each numeric field must end with ":". If one is missing, the whole command is
                ' dropped. Only the first field is read, as the speed. For "SENDWPMFREQ:30:700:CQ
                ' TEST" the speed is 30 and the text is "CQ TEST"; any colons after the fields
                ' stay in the text.
                For _field As Integer = 1 To SendNumericFields(_i)
                    Dim _sep As Integer = _body.IndexOf(":"c)
                    If _sep < 0 Then Return
                    ' A speed that does not parse stays 0, and KeyText then uses the default.
                    If _field = 1 Then Integer.TryParse(_body.Substring(0, _sep).Trim(), _wpm)
                    _body = _body.Substring(_sep + 1)
                Next
                KeyText(_body, _wpm)
                Return
            End If
        Next
    End Sub

    ' Every text key goes through the software keyer: the tokens are rendered into the send
    ' buffer, _keyer.SignalWork keys them, and the measured periods flow back through
    ' OnKeySegment into the replay.
    ''' <summary>Keys a text at the given speed.</summary>
    ''' <param name="text">The text to key.</param>
    ''' <param name="wpm">Speed in words per minute; outside 5..99 the default is used.</param>
    Private Sub KeyText(text As String, wpm As Integer)
        Dim _normalizedText As String = If(text, "").Trim().ToUpperInvariant()
        If _normalizedText.Length = 0 Then Return
        ' A speed outside 5..99, including the 0 from a plain SEND:, falls back to DefaultTextWpm.
        If wpm < 5 OrElse wpm > 99 Then wpm = DefaultTextWpm

        If _keyer.IsBusy OrElse _buffer.HasPending Then
            ' Something is already being sent: queue the new speed in send-buffer order,
            ' behind whatever is waiting to go out.
            _buffer.AppendSpeedSet(wpm)
        Else
            ' The keyer is idle and the send buffer is empty: take the new speed immediately.
            _keyer.HostWpm = wpm
        End If
        ' The tokenizer can also yield buffered speed changes, which go into the buffer in order
        ' with the characters.
        For Each _token As ClassQsoOwnTxKeyer.WkToken In ClassQsoOwnTxKeyer.TokenizeWinkeySymbols(_normalizedText, wpm)
            Select Case _token.Kind
                Case ClassQsoOwnTxKeyer.WkTokenKind.Character
                    _buffer.AppendCharacter(_token.Ch)
                Case ClassQsoOwnTxKeyer.WkTokenKind.ProsignJoin
                    _buffer.AppendCharacter(ChrW(1))
                Case ClassQsoOwnTxKeyer.WkTokenKind.BufferedSpeed
                    _buffer.AppendSpeedSet(_token.WpmAbs)
            End Select
        Next
        ' SignalWork comes only after the whole text is in the buffer, so the keyer never starts
        ' on half a text.
        Interlocked.Increment(_textsKeyed)
        _keyer.SignalWork()
    End Sub

#End Region

#Region " Serial Out "

    ''' <summary>Queues one reply line for the rig side.</summary>
    Private Sub Emit(line As String)
        ' A local copy is used because Stop can set _outbound to Nothing at any moment. A reply
        ' emitted after the queue is completed is dropped silently.
        Dim _queue As BlockingCollection(Of Byte()) = _outbound
        If _queue Is Nothing Then Return
        Try
            ' Each reply is one ASCII line ending in CRLF.
            _queue.Add(Encoding.ASCII.GetBytes(line & ControlChars.CrLf))
        Catch
        End Try
    End Sub

    ''' <summary>Drains the outbound byte queue on its dedicated thread, raising DataReceived
    ''' from there so the subscribers never stall the producer; ends when the queue is closed
    ''' and drained, then disposes the queue.</summary>
    Private Sub OutboundLoop(state As Object)
        ' The loop works on the queue it was given, not on _outbound, and it is the only place
        ' that queue is disposed.
        Dim _loopQueue As BlockingCollection(Of Byte()) = DirectCast(state, BlockingCollection(Of Byte()))
        Try
            For Each _data As Byte() In _loopQueue.GetConsumingEnumerable()
                Try
                    RaiseEvent DataReceived(_data)
                Catch _ex As Exception
                    ' A misbehaving subscriber must not kill the outbound relay.
                End Try
            Next
        Catch
        End Try
        ' Reached only after CompleteAdding and a full drain, or after an exception leaves the
        ' loop.
        _loopQueue.Dispose()
    End Sub

#End Region

End Class

End Namespace
