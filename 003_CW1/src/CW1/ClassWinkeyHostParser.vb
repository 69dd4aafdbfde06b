Imports System.Threading

Namespace CW1
''' <summary>
''' Reads the WinKeyer host protocol that a logger writes: admin commands (host open, echo, ...),
''' the immediate settings (speed, clear buffer, key immediate, status request, pointer commands)
''' and the buffered commands and characters, which go to the send buffer for the software keyer.
''' Answers to the host (version, echo, status bytes) go out through the upstream delegate.
''' </summary>
Friend NotInheritable Class ClassWinkeyHostParser
    Implements IDisposable

    ''' <summary>The version byte answered to "host open" (WinKeyer 2.3).</summary>
    Private Const HostVersion As Byte = 23

    Public Event Diagnostic(message As String)

    Private ReadOnly _buffer As ClassWinkeySendBuffer
    Private ReadOnly _keyer As ClassSoftwareCwKeyer
    Private ReadOnly _upstream As Action(Of Byte)
    Private ReadOnly _keyImmediate As Action(Of Boolean)
    Private ReadOnly _abort As Action
    Private ReadOnly _sync As New Object()
    Private ReadOnly _status As New ClassWinkeyStatusReporter()
    Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly _settleTimer As Timer

    ''' <summary>The command waiting for its argument bytes, -1 when none.</summary>
    Private _command As Integer = -1
    Private ReadOnly _args As New List(Of Byte)()
    Private _argsNeeded As Integer
    Private _speedBeforeBuffered As Integer
    Private _hostOpen As Boolean

    ''' <summary>True between the logger's host open and host close: only then does the keyer
    ''' answer with echoes and unsolicited status bytes.</summary>
    Public ReadOnly Property HostOpen As Boolean
        Get
            Return Volatile.Read(_hostOpen)
        End Get
    End Property

    ''' <summary>True once the host set a speed (0x02 n, or load defaults).</summary>
    Public ReadOnly Property HostSpeedSet As Boolean

    Public Sub New(buffer As ClassWinkeySendBuffer, keyer As ClassSoftwareCwKeyer, upstream As Action(Of Byte),
                   keyImmediate As Action(Of Boolean), abort As Action)
        _buffer = buffer
        _keyer = keyer
        _upstream = upstream
        _keyImmediate = keyImmediate
        _abort = abort
        _settleTimer = New Timer(Sub(state) ProcessStatus(), Nothing, Timeout.Infinite, Timeout.Infinite)
    End Sub

    Public Sub Reset()
        SyncLock _sync
            _command = -1
            _args.Clear()
            _argsNeeded = 0
            _hostOpen = False
            _status.Reset()
        End SyncLock
    End Sub

    Public Sub Feed(bytes() As Byte, count As Integer)
        For i As Integer = 0 To Math.Min(count, bytes.Length) - 1
            Feed(bytes(i))
        Next
    End Sub

    Public Sub Feed(b As Byte)
        SyncLock _sync
            ' A poll (speed pot, NOP, status) is no input that holds the idle back.
            If _command >= 0 OrElse Not IsPoll(b) Then _status.NoteInput(_clock.ElapsedMilliseconds)
            If _command >= 0 Then
                _args.Add(b)
                ' The pointer command's length depends on its first argument.
                If _command = &H16 AndAlso _args.Count = 1 AndAlso b <> 0 Then _argsNeeded = 2
                ' The admin command's length depends on its sub-command.
                If _command = 0 AndAlso _args.Count = 1 Then _argsNeeded = 1 + AdminArgCount(b)
                If _args.Count >= _argsNeeded Then
                    Dim command As Integer = _command
                    _command = -1
                    Execute(command, _args.ToArray())
                    _args.Clear()
                End If
                Return
            End If
            If b >= &H20 AndAlso b < &H80 Then
                _buffer.AppendCharacter(Char.ToUpperInvariant(ChrW(b)))
                _status.NoteQueuedWork()
                _keyer.SignalWork()
                Return
            End If
            If b >= &H80 Then Return
            Dim needed As Integer = ArgCount(b)
            If needed = 0 Then
                Execute(b, New Byte() {})
            Else
                _command = b
                _argsNeeded = needed
            End If
        End SyncLock
        ProcessStatus()
    End Sub

    Private Shared Function IsPoll(b As Byte) As Boolean
        Return b = &H7 OrElse b = &H13 OrElse b = &H15 OrElse b = &H1F
    End Function

    Private Shared Function ArgCount(command As Byte) As Integer
        Select Case command
            Case &H0, &H1, &H2, &H3, &H6, &H9, &HB, &HC, &HD, &HE, &H10, &H11, &H12, &H14, &H16, &H17,
                 &H18, &H19, &H1A, &H1C, &H1D
                Return 1
            Case &H4, &H1B
                Return 2
            Case &H5
                Return 3
            Case &HF
                Return 15
            Case Else
                Return 0
        End Select
    End Function

    Private Shared Function AdminArgCount(subCommand As Byte) As Integer
        Select Case subCommand
            Case &H0, &H4, &HE, &HF, &H16, &H19
                Return 1
            Case &HD
                Return 256
            Case Else
                Return 0
        End Select
    End Function

    Private Sub Execute(command As Integer, args As Byte())
        Select Case command
            Case &H0
                ExecuteAdmin(args)
            Case &H2
                If args(0) > 0 Then _keyer.HostWpm = args(0) : _HostSpeedSet = True
            Case &H7
                _upstream(CByte(&H80 Or (_keyer.HostWpm And &H3F)))
            Case &H8
                _buffer.Backspace()
            Case &HE
                ' The mode register's bit 2 switches the serial echo.
                _keyer.SetSerialEcho((args(0) And 4) <> 0)
            Case &HA
                _buffer.Clear()
                _keyer.Abort()
                _abort?.Invoke()
            Case &HB
                _keyImmediate?.Invoke(args(0) <> 0)
            Case &HF
                If args(1) > 0 Then _keyer.HostWpm = args(1) : _HostSpeedSet = True
            Case &H15
                _upstream(_status.CurrentByte(_clock.ElapsedMilliseconds, _keyer.IsBusy OrElse _buffer.HasPending, False))
            Case &H16
                If args.Length > 1 Then ApplyPointerCommand(_buffer, args(0), args(1))
            Case &H1B
                _buffer.AppendCharacter(Char.ToUpperInvariant(ChrW(args(0))))
                _buffer.AppendCharacter(ChrW(1))
                _buffer.AppendCharacter(Char.ToUpperInvariant(ChrW(args(1))))
                _status.NoteQueuedWork()
                _keyer.SignalWork()
            Case &H1C
                _speedBeforeBuffered = _keyer.HostWpm
                _buffer.AppendSpeedSet(args(0))
            Case &H1E
                If _speedBeforeBuffered > 0 Then _buffer.AppendSpeedSet(_speedBeforeBuffered)
        End Select
    End Sub

    ''' <summary>The pointer command 0x16 on a send buffer: 1 overwrite from the place, 2 append
    ''' from it, 3 that many nulls (places from 1). The own keyer's live call edits use it too.</summary>
    Friend Shared Sub ApplyPointerCommand(buffer As ClassWinkeySendBuffer, subCommand As Integer, argument As Integer)
        Select Case subCommand
            Case 1 : buffer.PointerMoveOverwrite(argument)
            Case 2 : buffer.PointerMoveAppend(argument)
            Case 3 : buffer.PointerInsertNulls(argument)
        End Select
    End Sub

    Private Sub ExecuteAdmin(args As Byte())
        Select Case args(0)
            Case &H2
                Volatile.Write(_hostOpen, True)
                _upstream(HostVersion)
                RaiseEvent Diagnostic("host open")
            Case &H3
                Volatile.Write(_hostOpen, False)
                RaiseEvent Diagnostic("host close")
            Case &H4
                _upstream(args(1))
            Case &H5, &H6, &H9, &H15, &H18
                _upstream(0)
            Case &H17
                _upstream(HostVersion)
        End Select
    End Sub

    ''' <summary>
    ''' Sends the status byte when keying starts or ends; the idle report waits until the
    ''' host's input has settled.
    ''' </summary>
    Public Sub ProcessStatus()
        Dim notification As Integer
        Dim settleMs As Long
        SyncLock _sync
            Dim now As Long = _clock.ElapsedMilliseconds
            notification = _status.TakeNotification(now, _keyer.IsBusy OrElse _buffer.HasPending, False)
            settleMs = If(_status.CompletionPending, _status.SettleRemainingMs(now), -1)
        End SyncLock
        If notification >= 0 AndAlso HostOpen Then _upstream(CByte(notification))
        If settleMs > 0 Then _settleTimer.Change(settleMs + 1, Timeout.Infinite)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _settleTimer.Dispose()
    End Sub

End Class
End Namespace
