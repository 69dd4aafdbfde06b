Imports System.Threading

Namespace CW1

''' <summary>
''' Serialises writes for one Remote-CAT peer through a bounded queue and a
''' dedicated writer task, so a peer that stops reading stalls that task
''' rather than the code that posts the data.
'''
''' <para>
''' The pump stops when the backlog exceeds a byte or message budget, or when
''' a write fails or times out. The first such fault is reported once through
''' the failure callback, after which the connection is closed.
''' </para>
''' </summary>
Friend NotInheritable Class ClassRemoteCatWritePump

  ''' <summary>
  ''' The deadline for a single write, used in the timeout fault message.
  ''' </summary>
  Friend Const WriteTimeoutMs As Integer = 500

  ''' <summary>Backlog byte budget per peer.</summary>
  Friend Const MaxBufferedBytes As Integer = 65536

  ''' <summary>Backlog message-count budget per peer.</summary>
  Private Const MaxBufferedMessages As Integer = 256

  Private ReadOnly _sync As New Object
  Private ReadOnly _queue As New Queue(Of Byte())
  Private ReadOnly _write As Action(Of Byte())
  Private ReadOnly _close As Action
  Private ReadOnly _failed As Action(Of String)
  Private _bufferedBytes As Integer
  Private _stopped As Boolean

  ''' <summary>The first backlog, write or deadline fault seen, which the
  ''' writer reports when it stops.</summary>
  Private _failure As String

  Friend ReadOnly Property Completion As Task

  ''' <summary>
  ''' <paramref name="write"/> and <paramref name="close"/> run on a dedicated
  ''' writer task. <paramref name="failed"/> receives the first fault; the
  ''' writer calls it and <paramref name="close"/> once and stops.
  ''' </summary>
  Friend Sub New(write As Action(Of Byte()), close As Action, failed As Action(Of String))
    _write = write
    _close = close
    _failed = failed
    ' LongRunning gives the blocking waits and writes their own thread.
    Completion = Task.Factory.StartNew(AddressOf Run, CancellationToken.None, TaskCreationOptions.LongRunning, TaskScheduler.Default)
  End Sub

  ''' <summary>Queues <paramref name="data"/> for order-preserving delivery,
  ''' stopping the pump on backlog overrun.</summary>
  Friend Sub Enqueue(data As Byte())
    ' Null or empty data is ignored and never faults the pump.
    If data Is Nothing OrElse data.Length = 0 Then Return
    SyncLock _sync
      If _stopped Then Return
      ' Checked as a subtraction so the sum cannot overflow. With 65,000 bytes held, a 600-byte
      ' message faults because 600 > 536. Bytes still being written count against the budget.
      If data.Length > MaxBufferedBytes - _bufferedBytes OrElse _queue.Count >= MaxBufferedMessages Then
        _failure = $"write backlog exceeded {MaxBufferedBytes} bytes/{MaxBufferedMessages} messages"
        StopLocked()
        Return
      End If
      ' Clone rather than retain the caller's array, so a caller that reuses
      ' its buffer cannot change data that is still queued.
      _queue.Enqueue(DirectCast(data.Clone(), Byte()))
      _bufferedBytes += data.Length
      Monitor.PulseAll(_sync)
    End SyncLock
  End Sub

  ''' <summary>Stops the pump and discards the backlog at once.</summary>
  Friend Sub [Stop]()
    SyncLock _sync
      StopLocked()
    End SyncLock
  End Sub

  ''' <summary>Marks the pump stopped, releases the backlog and wakes the
  ''' writer; the caller holds the lock.</summary>
  Private Sub StopLocked()
    _stopped = True
    _queue.Clear()
    Monitor.PulseAll(_sync)
  End Sub

  Private Sub Run()
    Try
      Do
        Dim data As Byte()
        SyncLock _sync
          While Not _stopped AndAlso _queue.Count = 0
            Monitor.Wait(_sync)
          End While
          If _stopped Then Return
          data = _queue.Dequeue()
        End SyncLock
        Try
          ' The write runs outside the lock, so a stalled peer never blocks Enqueue or Stop.
          _write(data)
        Catch ex As Exception
          SyncLock _sync
            ' Keeps only the first fault: a backlog overrun or Stop recorded earlier is not
            ' overwritten.
            If Not _stopped Then
              _failure = If(TypeOf ex Is TimeoutException,
                $"write timed out after {WriteTimeoutMs} ms (the other end may not be reading)",
                $"write failed: {ex.GetType().Name}: {ex.Message}")
              StopLocked()
            End If
          End SyncLock
        Finally
          SyncLock _sync
            ' The size is released only after the write ends, so the message in flight stays
            ' inside the byte budget until then.
            _bufferedBytes -= data.Length
          End SyncLock
        End Try
      Loop
    Finally
      Dim failure As String
      SyncLock _sync
        failure = _failure
        ' Stops again so that later Enqueue calls return at once, whatever way the loop ended.
        StopLocked()
      End SyncLock
      Try
        If failure IsNot Nothing Then _failed(failure)
      Finally
        ' Close runs even if the failure callback throws.
        _close()
      End Try
    End Try
  End Sub

End Class

End Namespace
