Namespace CW1
''' <summary>
''' Status reporter of the WinKey.
'''
''' Reports upstream:
'''   - idle              -> 0xC0
'''   - any work pending  -> 0xC4 (busy)
''' A busy->idle edge is reported only once input has settled.
'''
''' Pure decision logic with no I/O, so it can be unit tested in isolation.
''' </summary>
Friend NotInheritable Class ClassWinkeyStatusReporter

    ''' <summary>
    ''' A busy->idle edge is held back until no serial input has arrived for this long.
    ''' </summary>
    Friend Const InputSettleMs As Long = 100
    Friend Const IdleByte As Byte = &HC0
    Friend Const BusyByte As Byte = &HC4

    Private _reportedBusy As Boolean                    ' have we told the host "busy" and not yet "idle"?
    Private _workPending As Boolean                     ' work was queued since the last notification
    ''' <summary>
    ''' Starts one window in the past, so input counts as settled at time 0: 0 - (-100) = 100, which
    ''' is not below 100.
    ''' </summary>
    Private _lastInputMs As Long = -InputSettleMs   ' time (monotonic ms) of the last serial input

    Public Sub Reset()
        _reportedBusy = False
        _workPending = False
        _lastInputMs = -InputSettleMs
    End Sub

    ''' <summary>
    ''' Record that serial input just arrived.
    ''' </summary>
    ''' <param name="nowMs">The monotonic time, in milliseconds, at present</param>
    Public Sub NoteInput(nowMs As Long)
        _lastInputMs = nowMs
    End Sub

    ''' <summary>
    ''' Record that work was just queued.
    ''' </summary>
    Public Sub NoteQueuedWork()
        _workPending = True
    End Sub

    ' The byte STATUS would sample RIGHT NOW. Does not commit the busy->idle edge.
    Public Function CurrentByte(nowMs As Long, sending As Boolean, inputPending As Boolean) As Byte
        ' After busy is reported, the byte stays busy until input has settled, so the host sees no
        ' idle between close bursts.
        If sending OrElse _workPending OrElse (_reportedBusy AndAlso Not InputSettled(nowMs, inputPending)) Then
            Return BusyByte
        Else
            Return IdleByte
        End If
    End Function

    ' Commit a status transition. Returns the unsolicited status byte that transition emits,
    ' or -1 for none:
    '   * idle -> busy is reported straight away;
    '   * busy -> idle first waits out the settle window and any serial input.
    Public Function TakeNotification(nowMs As Long, sending As Boolean, inputPending As Boolean) As Integer
        ' Each call clears the pending-work flag. Busy is emitted once per busy period, and later
        ' calls return -1 until idle is reported.
        If sending OrElse _workPending Then
            _workPending = False
            If Not _reportedBusy Then
                _reportedBusy = True
                Return BusyByte
            End If
        ElseIf _reportedBusy AndAlso InputSettled(nowMs, inputPending) Then
            _reportedBusy = False
            Return IdleByte
        End If
        Return -1
    End Function

    ' Is a busy->idle report still owed?
    Public ReadOnly Property CompletionPending() As Boolean
        Get
            Return _reportedBusy
        End Get
    End Property

    ' Milliseconds from now until the settle window runs out unless more input arrives.
    Public Function SettleRemainingMs(nowMs As Long) As Long
        ' Example: last input at 1000 and now 1030 gives 70. The result is never negative.
        Return Math.Max(CLng(0), _lastInputMs + InputSettleMs - nowMs)
    End Function

    Private Function InputSettled(nowMs As Long, inputPending As Boolean) As Boolean
        ' Input counts as settled exactly at the window's end: input at 1000 is settled at 1100.
        Return Not inputPending AndAlso Not (nowMs - _lastInputMs < InputSettleMs)
    End Function

End Class
End Namespace
