' Keeps a line-based text link to the Box over either a serial port or a virtual local interface,
' and raises LineReceived for each complete line. Open and OpenVirtual first close any earlier
' link, then store the port or device under _sync. Bytes from DataReceived, the Mono poll loop or
' the virtual device all pass through Feed, which holds partial text in _rx until an LF arrives.
' WriteLine sends one command plus CRLF to whichever link is set. A read or write failure closes
' the link and raises Lost only if it was open.
Imports System.Text
Imports System.IO.Ports

Namespace CW1
Public NotInheritable Class ClassBoxIdleLink
    Implements IDisposable

    Private Const BaudRate As Integer = 115200
    ''' <summary>
    ''' Limit for buffered text with no LF yet. Once it is passed, Feed drops the buffer, so 5000
    ''' characters with no newline are discarded.
    ''' </summary>
    Private Const MaxLineLength As Integer = 4096

    ''' <summary>
    ''' _sync guards _port, _virtual, _portName and _rx. _writeSync only orders writes, so a slow
    ''' write never holds _sync.
    ''' </summary>
    Private ReadOnly _sync As New Object()
    Private ReadOnly _writeSync As New Object()
    Private ReadOnly _rx As New StringBuilder()
    Private _port As SerialPort
    Private _virtual As IRenredexLocalInterface
    Private _portName As String = ""

    Public Event LineReceived(ByVal line As String)
    Public Event Lost(ByVal reason As String)

    Public Property LastError As String = ""

    Public ReadOnly Property IsOpen() As Boolean
        Get
            SyncLock _sync
                Return _port IsNot Nothing OrElse _virtual IsNot Nothing
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property PortName() As String
        Get
            SyncLock _sync
                Return _portName
            End SyncLock
        End Get
    End Property

    Public Function Open(ByVal serialPortName As String) As Boolean
        ' Closing first means a second Open never leaves an older port or device handler attached.
        Close()
        LastError = ""

        If String.IsNullOrWhiteSpace(serialPortName) Then
            LastError = "no Box port set"
            Return False
        End If

        Dim idlePort As SerialPort = Nothing
        Try
            idlePort = New SerialPort(serialPortName, BaudRate)
            idlePort.Parity = Parity.None
            idlePort.DataBits = 8
            idlePort.StopBits = StopBits.One
            idlePort.Handshake = Handshake.None
            idlePort.DtrEnable = False
            idlePort.RtsEnable = False
            idlePort.WriteTimeout = 1000
            ModuleSerialOpenNoReset.OpenWithoutReset(idlePort)
            ' Anything the port receives in the first 300 ms after opening is thrown away before
            ' the handler is attached.
            System.Threading.Thread.Sleep(300)
            idlePort.DiscardInBuffer()
            AddHandler idlePort.DataReceived, AddressOf Port_DataReceived

            SyncLock _sync
                _port = idlePort
                _portName = serialPortName
                _rx.Clear()
            End SyncLock
            ' Mono's SerialPort never raises DataReceived: there the port is polled instead.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then Task.Run(Sub() PollPort(idlePort))
            Return True
        Catch ex As Exception
            ' The half-opened port is closed and disposed, errors during that cleanup are ignored,
            ' and LastError keeps the open exception's message.
            LastError = ex.Message
            Try
                If idlePort IsNot Nothing AndAlso idlePort.IsOpen Then idlePort.Close()
                idlePort?.Dispose()
            Catch
            End Try
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Use the Box's raw command/status stream on the bridge's virtual
    ''' DL2CC local interface. It has the same tokens and line formats
    ''' as a Box serial port, so no translation is needed.
    ''' </summary>
    Public Function OpenVirtual(ByVal device As IRenredexLocalInterface) As Boolean
        Close()
        LastError = ""
        If device Is Nothing Then Return False
        AddHandler device.DataReceived, AddressOf Virtual_DataReceived
        SyncLock _sync
            _virtual = device
            ' A virtual link has no serial name, so PortName reads empty while it is open.
            _portName = ""
            _rx.Clear()
        End SyncLock
        Return True
    End Function

    Public Sub Close()
        Dim idlePort As SerialPort
        Dim localDevice As IRenredexLocalInterface
        ' The fields are taken and cleared under the lock. The port close and dispose then run
        ' outside it, and concurrent callers see the link as closed at once.
        SyncLock _sync
            idlePort = _port
            localDevice = _virtual
            _port = Nothing
            _virtual = Nothing
            _portName = ""
            _rx.Clear()
        End SyncLock
        If idlePort IsNot Nothing Then
            RemoveHandler idlePort.DataReceived, AddressOf Port_DataReceived
            Try
                If idlePort.IsOpen Then idlePort.Close()
            Catch
            End Try
            Try
                idlePort.Dispose()
            Catch
            End Try
        End If
        If localDevice IsNot Nothing Then
            RemoveHandler localDevice.DataReceived, AddressOf Virtual_DataReceived
        End If
    End Sub

    Public Function WriteLine(ByVal command As String) As Boolean
        If String.IsNullOrEmpty(command) Then Return False
        Dim idlePort As SerialPort
        Dim localDevice As IRenredexLocalInterface
        SyncLock _sync
            idlePort = _port
            localDevice = _virtual
        End SyncLock
        Try
            SyncLock _writeSync
                ' If a virtual device is set, it is written to in preference to the port. The
                ' command goes out as ASCII bytes with CRLF appended.
                If localDevice IsNot Nothing Then
                    localDevice.Write(System.Text.Encoding.ASCII.GetBytes(command & vbCrLf))
                    Return True
                End If
                If idlePort Is Nothing Then Return False
                idlePort.Write(command & vbCrLf)
            End SyncLock
            Return True
        Catch ex As Exception
            ' Any write exception tears the whole link down and reports it through Lost.
            FailAndClose("write failed: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>True when the named port is present on the system. This
    ''' does not open the serial port.</summary>
    Public Shared Function PortPresent(ByVal serialPortName As String) As Boolean
        If String.IsNullOrWhiteSpace(serialPortName) Then Return False
        Try
            Return SerialPort.GetPortNames().Any(
                Function(p) String.Equals(p, serialPortName, StringComparison.OrdinalIgnoreCase))
        Catch
            Return False
        End Try
    End Function

    ' Runs on a thread-pool thread.
    Private Sub Port_DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        Dim p = TryCast(sender, SerialPort)
        If p Is Nothing Then Return
        Dim chunk As String
        Try
            chunk = p.ReadExisting()
        Catch ex As Exception
            Dim reason As String = "read failed: " & ex.Message
            ' FailAndClose is queued on another task instead of closing the port from inside that
            ' port's own event handler.
            Task.Run(Sub() FailAndClose(reason))
            Return
        End Try

        Feed(chunk)
    End Sub

    Private Sub PollPort(ByVal idlePort As SerialPort)
        Try
            ' Stops once Close or a reopen replaces _port, or the port closes. It sleeps 5 ms
            ' between checks when nothing is waiting.
            While ReferenceEquals(_port, idlePort) AndAlso idlePort.IsOpen
                If idlePort.BytesToRead > 0 Then Port_DataReceived(idlePort, Nothing) Else System.Threading.Thread.Sleep(5)
            End While
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException
        End Try
    End Sub

    Private Sub Virtual_DataReceived(ByVal data() As Byte)
        If data Is Nothing OrElse data.Length = 0 Then Return
        Feed(System.Text.Encoding.ASCII.GetString(data))
    End Sub

    Private Sub Feed(ByVal text As String)
        If String.IsNullOrEmpty(text) Then Return
        Dim lines As New List(Of String)()
        SyncLock _sync
            _rx.Append(text)
            Dim buf As String = _rx.ToString()
            ' Only text up to the last LF is split, and the rest stays in _rx. For example,
            ' "A\r\nB" yields line "A" and keeps "B" for the next chunk.
            Dim lastEol As Integer = buf.LastIndexOf(Chr(10))
            If lastEol < 0 Then
                If _rx.Length > MaxLineLength Then _rx.Clear()
                Return
            End If
            For Each line As String In buf.Substring(0, lastEol).Split(New Char() {Chr(10)})
                ' CR and spaces are trimmed from both ends, and empty lines are skipped.
                Dim t As String = line.Trim(Chr(13), " "c)
                If t.Length > 0 Then lines.Add(t)
            Next
            _rx.Clear()
            _rx.Append(buf.Substring(lastEol + 1))
        End SyncLock
        ' Events are raised after the lock is released, on the reading thread, so handlers may
        ' call WriteLine or Close.
        For Each line As String In lines
            RaiseEvent LineReceived(line)
        Next
    End Sub

    Private Sub FailAndClose(ByVal reason As String)
        ' Reading IsOpen before Close makes Lost fire once per link. A later failure finds the
        ' link already closed and stays silent.
        Dim wasOpen As Boolean = IsOpen
        Close()
        If wasOpen Then RaiseEvent Lost(reason)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose only closes, so the object can still be opened again afterwards.
        Close()
    End Sub

End Class
End Namespace
