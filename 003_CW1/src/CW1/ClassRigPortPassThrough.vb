Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace CW1
''' <summary>
''' One serial port held open on a rig's control port for the life of the
''' CAT link, shared between two users of that same port:
''' <list type="bullet">
'''   <item>rigctld's CAT traffic, forwarded byte for byte through a loopback
'''   TCP port;</item>
'''   <item>a CI-V tap that is handed the CI-V frames for its radio out of the
'''   port's read stream and may inject CI-V frames of its own.</item>
''' </list>
''' Every failure is turned into a single <see cref="Faulted"/> event with a
''' user-facing reason, after the link has been closed, so the operator can
''' fix the cause and open it again.
''' </summary>
Public NotInheritable Class ClassRigPortPassThrough
    Implements IDisposable

    Public Sub New(log As Action(Of String))
        ' A null log becomes a no-op, so _log never needs a null check.
        _log = If(log, Sub(text As String)
                       End Sub)
    End Sub

    ''' <summary>
    ''' True once the port has been opened; the instance stays usable across
    ''' Close, so a retried open reuses it.
    ''' </summary>
    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _open
        End Get
    End Property

    Public ReadOnly Property PortName As String
        Get
            ' Empty while closed, even though the last name is kept for reuse.
            Return If(_open, _portName, "")
        End Get
    End Property

    ''' <summary>The TCP port loopback CAT arrives on, or 0 when it has not been opened with one.</summary>
    Public ReadOnly Property CatLoopbackPort As Integer
        Get
            Return If(_open, _catPort, 0)
        End Get
    End Property

    Public ReadOnly Property Signature As String
        Get
            Return If(_open, _signature, "")
        End Get
    End Property

    ''' <summary>
    ''' The signature of the port for this configuration - the name and the
    ''' serial settings. Callers compare it to <see cref="Signature"/> to learn
    ''' whether the same port, at the same settings, is already open.
    ''' </summary>
    Public Shared Function BuildSignature(portName As String, settings As ClassSerialKeyingBox.SerialSettings) As String
        ' Null name and settings fall back to defaults, and the upper-cased name makes "com3" and
        ' "COM3" compare equal.
        Return (If(portName, "").Trim().ToUpperInvariant()) & "|" & If(settings, New ClassSerialKeyingBox.SerialSettings()).Signature()
    End Function

    Public ReadOnly Property HasCivTap As Boolean
        Get
            Return _tap IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Statistics text - the CAT traffic in both directions and the tap's
    ''' frames and injections.
    ''' </summary>
    Public Function DescribeStatistics() As String
        ' Interlocked.Read keeps the 64-bit counters from tearing when read from another thread.
        Return $"cat_to_rig={Interlocked.Read(_bytesToRig)}B cat_from_rig={Interlocked.Read(_bytesFromRig)}B " &
               $"tap_frames={Interlocked.Read(_tapFrames)} tap_injected={Interlocked.Read(_tapInjected)}"
    End Function

    ''' <summary>
    ''' Opens the port with the given name and serial settings and, with
    ''' <paramref name="listen" />, binds the loopback TCP port rigctld's CAT
    ''' arrives on. <paramref name="dtrReserved" /> and
    ''' <paramref name="rtsReserved" /> keep the reserved lines low. On failure
    ''' returns False with <paramref name="failure" /> saying what the operator
    ''' should do.
    ''' </summary>
    Public Function Open(portName As String, settings As ClassSerialKeyingBox.SerialSettings, dtrReserved As Boolean, rtsReserved As Boolean,
                         listen As Boolean, ByRef failure As String) As Boolean
        ' A previous link is always closed first, so reopening with new settings never holds two
        ' ports.
        Close()
        failure = ""
        If _disposed Then
            failure = "Closed."
            Return False
        End If

        settings = If(settings, New ClassSerialKeyingBox.SerialSettings())
        portName = If(portName, "").Trim()
        If portName.Length = 0 Then
            failure = "No COM port selected."
            Return False
        End If

        Dim port As SerialPort = Nothing
        Try
            ' The baud rate is floored at 300 and data bits are clamped to 5..8. StopBits.None is
            ' not accepted by SerialPort, so it becomes One.
            port = New SerialPort(portName, Math.Max(300, settings.BaudRate), settings.Parity,
                                  Math.Max(5, Math.Min(8, settings.DataBits)),
                                  If(settings.StopBits = StopBits.None, StopBits.One, settings.StopBits))
            ' short read timeout; the write timeout keeps a dead cable from
            ' hanging the writer; a larger read buffer than the 4 KB default
            port.ReadTimeout = 500
            port.WriteTimeout = 1000
            port.ReadBufferSize = 65536
            ' hardware RTS flow control owns the RTS line itself; a reserved
            ' RTS line wins over the flow control
            port.DtrEnable = settings.DtrHigh AndAlso Not dtrReserved
            If settings.HardwareHandshake AndAlso Not rtsReserved Then
                port.Handshake = Handshake.RequestToSend
            Else
                port.Handshake = Handshake.None
                port.RtsEnable = settings.RtsHigh AndAlso Not rtsReserved
            End If
            port.Open()
        Catch ex As Exception
            Try
                port?.Dispose()
            Catch
            End Try
            failure = DescribeOpenFailure(portName, ex)
            _log($"{portName} cannot be opened: {ex.GetType().Name}: {ex.Message}")
            Return False
        End Try

        ' Bytes buffered before this link was opened are discarded.
        Try : port.DiscardInBuffer() : Catch : End Try
        If settings.HardwareHandshake Then
            ' This is only logged; the port was already opened with flow control off.
            If rtsReserved Then _log($"rigctld asks for RTS/CTS flow control on {portName}, but RTS is a keying line - flow control is off.")
        End If

        SyncLock _stateSync
            _port = port
            _portName = portName.ToUpperInvariant()
            _settings = settings
            ' BuildSignature upper-cases the name, so the stored signature matches one built from
            ' any casing of the same name.
            _signature = BuildSignature(portName, settings)
            _dtrReserved = dtrReserved
            _rtsReserved = rtsReserved
            ' This stays 0 until the listener is bound.
            _catPort = 0
        End SyncLock

        ' cold framing state at open - a half-seen frame from an earlier link
        ' must not bleed into this one's stream
        _splitter.Reset()
        _hostFrameOpen = False
        _hostPreambleRun = 0
        Interlocked.Exchange(_bytesToRig, 0L)
        Interlocked.Exchange(_bytesFromRig, 0L)
        Interlocked.Exchange(_tapFrames, 0L)
        Interlocked.Exchange(_tapInjected, 0L)

        If listen Then
            Try
                ' Port 0 makes the system choose a free port, bound to loopback only; the chosen
                ' number is read back from the endpoint.
                _listener = New TcpListener(IPAddress.Loopback, 0)
                ' A backlog of 1 is enough for the single rigctld client.
                _listener.Start(1)
                _catPort = CType(_listener.LocalEndpoint, IPEndPoint).Port
            Catch ex As Exception
                failure = "CAT loopback port cannot be opened: " & ex.Message
                ClosePort()
                Return False
            End Try
            ' Incoming data is only read when listening; with listen False the port drives lines
            ' only and an attached tap receives nothing.
            AddHandler port.DataReceived, AddressOf Port_DataReceived
        End If

        ' _open must be set before the CAT thread starts, since the loop exits at once while it is
        ' False.
        _open = True
        If listen Then
            ' own background thread; it polls, so a closed instance leaves the
            ' loop within 50 ms
            _catThread = New Thread(AddressOf CatLoop) With {.IsBackground = True, .Name = "RigPortPassThroughCat"}
            _catThread.Start(_listener)
        End If
        _log($"{_portName} opened: {settings.BaudRate} {settings.DataBits}{ParityLetter(settings.Parity)}{StopBitsText(settings.StopBits)}" &
             If(listen, $", rigctld reaches it on 127.0.0.1:{_catPort}", ", lines only"))
        Return True
    End Function

    ''' <summary>
    ''' Closes the listener, the current connection and the port, held lines
    ''' released - leaving the instance reusable.
    ''' </summary>
    Public Sub Close()
        If Not _open AndAlso _port Is Nothing Then Return
        Dim wasOpen As Boolean = _open
        ' Clearing _open first stops the receive handler and the CAT loop, and makes Fault ignore
        ' errors raised while shutting down.
        _open = False
        Dim listener As TcpListener = _listener
        _listener = Nothing
        Try : listener?.Stop() : Catch : End Try
        CloseCatClient()
        Dim catThread As Thread = _catThread
        _catThread = Nothing
        ' A thread cannot join itself, so the join is skipped on the CAT thread; elsewhere the
        ' wait is capped at one second because the loop polls every 50 ms.
        If catThread IsNot Nothing AndAlso catThread IsNot Thread.CurrentThread Then catThread.Join(1000)
        ClosePort()
        If wasOpen Then _log($"{_portName} closed. " & DescribeStatistics())
    End Sub

    ''' <summary>Closes the link and marks the instance as disposed.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        Close()
        ' Open checks _disposed after its own Close, so a disposed instance refuses to reopen.
        _disposed = True
    End Sub

    ''' <summary>Closes the port and releases the held lines.</summary>
    Private Sub ClosePort()
        Dim port As SerialPort
        SyncLock _stateSync
            port = _port
            _port = Nothing
        End SyncLock
        If port Is Nothing Then Return
        ' The handler is removed before the port closes, so no read runs against a closing port.
        RemoveHandler port.DataReceived, AddressOf Port_DataReceived
        Try
            ' both lines drop back low - a plain Close could leave a keyed line keyed
            SyncLock _lineSync
                port.DtrEnable = False
                ' While RTS flow control is on, the driver owns RTS and setting RtsEnable throws,
                ' so only DTR is dropped in that case.
                If port.Handshake = Handshake.None Then port.RtsEnable = False
            End SyncLock
        Catch
        End Try
        Try : port.Close() : Catch : End Try
        Try : port.Dispose() : Catch : End Try
    End Sub

    Public Event Faulted(reason As String)

    ''' <summary>
    ''' Any IO failure while open: logs it, then on a pool thread closes the
    ''' link and raises <see cref="Faulted"/> with the operator's reason.
    ''' </summary>
    Private Sub Fault(cause As Exception)
        ' Failures that arrive after the link is closed, including those caused by closing it, are
        ' ignored rather than reported a second time.
        If Not _open Then Return
        Dim faultedPort = _port
        If faultedPort Is Nothing OrElse Interlocked.Exchange(_faultedPort, faultedPort) Is faultedPort Then Return
        Dim reason = $"{_portName} stopped working. Is the radio switched off or the USB cable pulled?"
        _log($"Fault on {_portName}: {cause.GetType().Name}: {cause.Message}")
        ' Close runs on a pool thread because Fault is called from the port's receive handler and
        ' from the CAT thread, and Close would otherwise dispose the port from inside its own
        ' event or try to join the thread it is running on.
        ThreadPool.QueueUserWorkItem(Sub()
                                         If _port IsNot faultedPort Then Return
                                         Close()
                                         Try : RaiseEvent Faulted(reason) : Catch : End Try
                                     End Sub)
    End Sub

    ''' <summary>Turns an open failure into the sentence the operator needs.</summary>
    Private Shared Function DescribeOpenFailure(portName As String, ex As Exception) As String
        If TypeOf ex Is UnauthorizedAccessException Then
            Return $"{portName} is in use by another program. Close it there, then tick the box again."
        ElseIf TypeOf ex Is IO.FileNotFoundException OrElse TypeOf ex Is IO.DirectoryNotFoundException OrElse
               Not SerialPort.GetPortNames().Any(Function(n) String.Equals(n.Trim(), portName, StringComparison.OrdinalIgnoreCase)) Then
            Return $"{portName} is not there. Is the radio switched on and the USB cable plugged in?"
        Else
            Return $"{portName} cannot be opened ({ex.Message})."
        End If
    End Function

    ''' <summary>
    ''' Changes which lines are reserved and applies the settings' line states
    ''' and flow control again, keeping reserved lines low.
    ''' </summary>
    Public Sub ReserveLines(dtrReserved As Boolean, rtsReserved As Boolean)
        Dim localPort As SerialPort
        Dim localSettings As ClassSerialKeyingBox.SerialSettings
        SyncLock _stateSync
            localPort = _port
            localSettings = _settings
            _dtrReserved = dtrReserved
            _rtsReserved = rtsReserved
        End SyncLock
        If localPort Is Nothing OrElse localSettings Is Nothing Then Return
        Try
            SyncLock _lineSync
                localPort.DtrEnable = localSettings.DtrHigh AndAlso Not dtrReserved
                If localSettings.HardwareHandshake AndAlso Not rtsReserved Then
                    ' flow control owns RTS from here on
                    localPort.Handshake = Handshake.RequestToSend
                Else
                    localPort.Handshake = Handshake.None
                    localPort.RtsEnable = localSettings.RtsHigh AndAlso Not rtsReserved
                End If
            End SyncLock
        Catch ex As Exception
            Fault(ex)
        End Try
    End Sub

    ''' <summary>Drives a switching line of the control port.</summary>
    Public Sub SetLine(line As ClassSerialKeyingBox.KeyLine, high As Boolean)
        If line = ClassSerialKeyingBox.KeyLine.None Then Return
        Dim port As SerialPort
        SyncLock _stateSync : port = _port : End SyncLock
        If port Is Nothing Then Return
        Try
            SyncLock _lineSync
                If line = ClassSerialKeyingBox.KeyLine.Dtr Then port.DtrEnable = high Else port.RtsEnable = high
            End SyncLock
        Catch ex As Exception
            Fault(ex)
        End Try
    End Sub

    Private Shared Function ParityLetter(parity As Parity) As String
        Select Case parity
            Case Parity.Even : Return "E"
            Case Parity.Odd : Return "O"
            Case Parity.Mark : Return "M"
            Case Parity.Space : Return "S"
            Case Else : Return "N"
        End Select
    End Function

    Private Shared Function StopBitsText(bits As StopBits) As String
        Select Case bits
            Case StopBits.Two : Return "2"
            Case StopBits.OnePointFive : Return "1.5"
            Case Else : Return "1"
        End Select
    End Function

    ' the CI-V tap: the splitter takes the tap's frames out of the serial
    ' stream; everything else passes through to the host
    Private _tapRadioAddress As Byte
    Private _tapControllerAddress As Byte
    Private ReadOnly _splitter As New ClassCivStreamSplitter()

    ''' <summary>
    ''' Begins handing the CI-V frames the splitter takes out of the control
    ''' port's traffic for <paramref name="radioAddress" /> and
    ''' <paramref name="controllerAddress" /> to <paramref name="onFrame" />,
    ''' one frame at a time; the rest goes on to the host. The handler is
    ''' invoked on the port's receive thread.
    ''' </summary>
    Public Sub AttachCivTap(radioAddress As Byte, controllerAddress As Byte, onFrame As Action(Of Byte()))
        ' Taking the read lock lets a receive in progress finish with the old tap and addresses
        ' before they change.
        SyncLock _portReadSync
            _tapRadioAddress = radioAddress
            _tapControllerAddress = controllerAddress
            ' never carry a partial frame into the new tap
            _splitter.Reset()
            _tap = onFrame
        End SyncLock
        _log($"CI-V tap attached: radio {radioAddress:X2}, controller {controllerAddress:X2}.")
    End Sub

    ''' <summary>Detaches the tap - only if <paramref name="onFrame"/> still holds it, when given - and passes any pending bytes on to the host.</summary>
    Public Sub DetachCivTap(onFrame As Action(Of Byte()))
        Dim leftover As Byte()
        SyncLock _portReadSync
            ' Delegate equality matches on target and method, so a caller holding a different
            ' handler cannot detach someone else's tap.
            If _tap Is Nothing OrElse (onFrame IsNot Nothing AndAlso Not _tap.Equals(onFrame)) Then Return
            _tap = Nothing
            leftover = _splitter.TakePending()
            ' Pending bytes go to the host while the read lock is still held, so they reach
            ' rigctld before any byte read afterwards.
            If leftover.Length > 0 Then SendToHost(leftover, leftover.Length)
        End SyncLock
        _log("CI-V tap detached.")
    End Sub

    Private _tapInjected As Long

    ''' <summary>
    ''' Writes a CI-V frame out of the control port on behalf of the tap.
    ''' </summary>
    ''' <remarks>
    ''' Waits up to about 100 ms while a frame of rigctld's is still open, then
    ''' writes under the port's write lock, so no byte of rigctld's can
    ''' interleave with it. Returns False when the frame cannot be written.
    ''' </remarks>
    Public Function InjectCiv(frame As Byte()) As Boolean
        ' Returns False at once when the link is closed or the frame is empty.
        If frame Is Nothing OrElse frame.Length = 0 OrElse Not _open Then Return False
        ' bounded wait while rigctld is inside a frame of its own
        Dim guard = 0
        Dim port = _port
        If port Is Nothing Then Return False
        Try
            ' The wait is bounded at 100 sleeps; after that the frame is written even if rigctld's
            ' frame still looks open.
            Do
                SyncLock _portWriteSync
                    If Not _hostFrameOpen OrElse guard >= 100 Then
                        port.Write(frame, 0, frame.Length)
                        Exit Do
                    End If
                End SyncLock
                Thread.Sleep(1)
                guard += 1
            Loop
            Interlocked.Increment(_tapInjected)
            Return True
        Catch ex As Exception
            Fault(ex)
            Return False
        End Try
    End Function
    Private _hostFrameOpen As Boolean, _hostPreambleRun As Integer

    ' bytes read from the serial port and bytes rigctld's CAT sent toward it
    Private _bytesFromRig As Long
    Private _bytesToRig As Long
    Private _tapFrames As Long


    Private Sub Port_DataReceived(sender As Object, e As SerialDataReceivedEventArgs)
        Dim port = TryCast(sender, SerialPort)
        If port Is Nothing OrElse Not _open Then Return
        Try
            ' under the read lock: the splitter and the tap change together
            SyncLock _portReadSync
                Dim count = port.BytesToRead
                While count > 0
                    ' Reads are capped at 8 KB per chunk. For example, 20000 pending bytes are
                    ' read as 8192, 8192 and 3616.
                    Dim chunk = New Byte(Math.Min(count, 8192) - 1) {}
                    Dim n = port.Read(chunk, 0, chunk.Length)
                    If n <= 0 Then Exit While
                    Interlocked.Add(_bytesFromRig, n)
                    Dim tap = _tap
                    If tap Is Nothing Then
                        SendToHost(chunk, n)
                    Else
                        Dim result = _splitter.Process(chunk, n, _tapRadioAddress, _tapControllerAddress)
                        ' the host's bytes go first, so rigctld's replies are not delayed by the tap
                        If result.ToHost.Length > 0 Then SendToHost(result.ToHost, result.ToHost.Length)
                        For Each frame In result.ToTap
                            Interlocked.Increment(_tapFrames)
                            Try
                                ' A throwing handler is only logged, so one bad frame neither
                                ' faults the port nor stops the remaining frames from being
                                ' delivered.
                                tap(frame)
                            Catch ex As Exception
                                _log("CI-V tap handler failed: " & ex.Message)
                            End Try
                        Next
                    End If
                    count = port.BytesToRead
                End While
            End SyncLock
        Catch ex As Exception
            Fault(ex)
        End Try
    End Sub

    Private Sub SendToHost(bytes As Byte(), count As Integer)
        Dim link = _catClient
        If link Is Nothing Then Return
        Dim code As SocketError
        Try
            link.Send(bytes, 0, count, SocketFlags.None, code)
        Catch ex As ObjectDisposedException
            Return
        End Try
        ' A failed send drops the client; the CAT loop then sees the closed socket and waits for
        ' rigctld to connect again.
        If code <> SocketError.Success Then CloseCatClient()
    End Sub

    ' rigctld's CAT through the port: accept rigctld and pump its bytes into the
    ' serial port. Serial writes happen under the write lock, so the tap's
    ' frames and rigctld's can never interleave a byte
    Private Sub CatLoop(state As Object)
        Dim listener = CType(state, TcpListener)
        Dim buffer(8191) As Byte
        ' Comparing against the current listener makes a thread left over from an earlier Open
        ' exit once a reopen has replaced the listener, even though _open is True again.
        While _open AndAlso listener Is _listener
            Try
                Dim got As Integer = 0
                Dim port As SerialPort
                Try
                    ' Pending is polled instead of calling a blocking accept, so the loop keeps
                    ' checking _open and the listener identity.
                    If listener.Pending() Then
                        Dim accepted = listener.AcceptSocket()
                        accepted.NoDelay = True
                        ' Only one rigctld connection is kept; a new one replaces the old.
                        CloseCatClient()
                        _catClient = accepted
                        ' A new connection starts frame tracking cold, so an injector is not left
                        ' waiting on a frame the previous client never finished.
                        _hostFrameOpen = False : _hostPreambleRun = 0
                        _log($"rigctld connected to the loopback port {_catPort}.")
                    End If
                    Dim link = _catClient
                    If link Is Nothing Then
                        Thread.Sleep(50)
                        Continue While
                    End If
                    ' 50000 microseconds is 50 ms, the loop's polling period.
                    If Not link.Poll(50000, SelectMode.SelectRead) Then Continue While
                    Dim errorCode As SocketError
                    got = link.Receive(buffer, 0, buffer.Length, SocketFlags.None, errorCode)
                    ' A Receive of zero bytes is the peer's orderly shutdown.
                    If got <= 0 OrElse errorCode <> SocketError.Success Then
                        ' rigctld went away (normal on reconfiguration); wait for it again
                        _log("rigctld closed the loopback connection.")
                        CloseCatClient()
                        _hostFrameOpen = False
                        Continue While
                    End If
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException OrElse
                   TypeOf ex Is InvalidOperationException
                    CloseCatClient()
                    _hostFrameOpen = False
                    Continue While
                End Try
                port = _port
                If port Is Nothing Then Exit While
                SyncLock _portWriteSync
                    ' The frame state is updated under the same lock as the write, so once an
                    ' injector holds the lock the flag already reflects every byte rigctld has put
                    ' on the wire.
                    port.Write(buffer, 0, got)
                    TrackHostFrame(buffer, got)
                End SyncLock
                Interlocked.Add(_bytesToRig, got)
            Catch ex As Exception
                ' any other failure while this loop is still current is a fault
                If _open AndAlso listener Is _listener Then Fault(ex)
                Exit While
            End Try
        End While
    End Sub

    ' tracks whether rigctld is inside a frame, from its FE FE preamble to the
    ' FD that closes it, so an injection from the tap can wait for the frame's end
    Private Sub TrackHostFrame(buffer As Byte(), count As Integer)
        ' The state carries across calls, so a preamble split over two reads still counts. For
        ' example, FE at the end of one read and FE 94 03 FD in the next open the frame on the
        ' second FE and close it on the FD.
        Dim inFrame = _hostFrameOpen, run = _hostPreambleRun
        For i = 0 To count - 1
            Dim b = buffer(i)
            If b = &HFE Then
                run += 1
                ' Any run of two or more FE opens the frame, and a single FE followed by another
                ' byte resets the count.
                If run >= 2 Then inFrame = True
            Else
                run = 0
                If b = &HFD Then
                    inFrame = False
                End If
            End If
        Next
        _hostPreambleRun = run
        Volatile.Write(_hostFrameOpen, inFrame)
    End Sub

    Private Sub CloseCatClient()
        Dim client = Interlocked.Exchange(_catClient, Nothing)
        If client IsNot Nothing Then
            Try : client.Close() : Catch : End Try
        End If
    End Sub

    Private _port As SerialPort
    Private _portName As String = ""
    Private _settings As ClassSerialKeyingBox.SerialSettings
    Private _signature As String = ""
    Private _dtrReserved As Boolean, _rtsReserved As Boolean
    Private _listener As TcpListener
    Private _catThread As Thread
    Private _catClient As Socket
    Private _catPort As Integer
    Private _open As Boolean
    Private _disposed As Boolean
    Private _faultedPort As SerialPort
    Private _tap As Action(Of Byte())
    Private ReadOnly _lineSync As New Object()
    Private ReadOnly _stateSync As New Object()
    ' every serial writer passes through this lock
    Private ReadOnly _portWriteSync As New Object()
    Private ReadOnly _portReadSync As New Object()
    ' log: carries every notice that reaches the operator
    Private ReadOnly _log As Action(Of String)
End Class
End Namespace
