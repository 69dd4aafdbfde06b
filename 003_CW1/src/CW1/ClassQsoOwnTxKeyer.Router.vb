Imports System.Threading

Namespace CW1
''' <summary>
''' The members of the own keyer that the QSO audio router calls: one keyed message at a time,
''' on the PC sidetone or written to the Box's WinKeyer, with the turnaround before it and an
''' abort that keeps the words keyed in full.
''' </summary>
Partial Public Class ClassQsoOwnTxKeyer

    Public Event DiagnosticMessage(message As Object)

    Private ReadOnly _routerSync As New Object()
    Private _pcPlayer As ClassMorsePlayer
    Private _aborted As Integer
    Private _boxKeyingUntilTicks As Long
    Private _started As Boolean

    ''' <summary>Where the message sounds: the PC sidetone or the Box.</summary>
    Public Property Sink As QsoAudioSink = QsoAudioSink.Pc
    Public Property Wpm As Integer = 20
    Public Property ToneHz As Double
        Get
            Return _toneHz
        End Get
        Set(value As Double)
            _toneHz = value
            ' A change reaches the sidetone that sounds now.
            If _sidetone IsNot Nothing Then _sidetone.Frequency = value
        End Set
    End Property
    Private _toneHz As Double = 600.0
    ''' <summary>The PC sidetone generator of the keying that sounds now (Nothing when none runs).</summary>
    Private _sidetone As ClassListenSidetoneGenerator
    ''' <summary>The pause between the end of reception and the first element, in ms.</summary>
    Public Property TurnaroundMsOverride As Integer = 0
    ''' <summary>Writes one command to the Box (Box sink only).</summary>
    Public Property BoxSendCommand As Func(Of String, Task)
    ''' <summary>The words the last aborted message had keyed in full.</summary>
    Public ReadOnly Property LastAbortKeyedWords As String = ""

    Public Function StartAsync() As Task
        _started = True
        Return Task.CompletedTask
    End Function

    Public Function StopAsync() As Task
        _started = False
        Abort()
        Return Task.CompletedTask
    End Function

    ''' <summary>True while the Box keys a message, or did so within the last ms.</summary>
    Public Function BoxKeyingWithin(ms As Integer) As Boolean
        Return TickCount64 <= Interlocked.Read(_boxKeyingUntilTicks) + ms
    End Function

    ''' <summary>Keys text (after the turnaround when turnaroundGate allows it); True when it went
    ''' out whole, False when aborted.</summary>
    Public Async Function PlayMessageAsync(text As String, callToken As String, turnaroundGate As Func(Of Boolean)) As Task(Of Boolean)
        Dim generation = Volatile.Read(_aborted)
        Dim message = If(text, "").Trim().ToUpperInvariant()
        _LastAbortKeyedWords = ""
        If message.Length = 0 Then Return True
        If TurnaroundMsOverride > 0 AndAlso (turnaroundGate Is Nothing OrElse turnaroundGate()) Then
            Await Task.Delay(TurnaroundMsOverride)
        End If
        If generation <> Volatile.Read(_aborted) Then Return False
        Dim watch = Stopwatch.StartNew()
        Dim durationMs = ClassMorsePlayer.EstimateBoxPlaybackDurationMs(message, Math.Max(5, Wpm))
        If Sink = QsoAudioSink.Box AndAlso BoxSendCommand IsNot Nothing Then
            Interlocked.Exchange(_boxKeyingUntilTicks, TickCount64 + durationMs)
            Await BoxSendCommand.Invoke($"SENDWPMFREQ:{Math.Max(5, Wpm)}:{CInt(Math.Round(ToneHz))}:{message}")
            While watch.ElapsedMilliseconds < durationMs AndAlso generation = Volatile.Read(_aborted)
                Await Task.Delay(20)
            End While
        Else
            Dim player As ClassMorsePlayer
            SyncLock _routerSync
                If _pcPlayer Is Nothing Then _pcPlayer = New ClassMorsePlayer()
                player = _pcPlayer
            End SyncLock
            player.Frequency = ToneHz
            Try
                Await player.PlayTextAsync(message, Math.Max(5, Wpm), -1, False)
            Catch ex As Exception
                RaiseEvent DiagnosticMessage("OWN TX: " & ex.Message)
            End Try
        End If
        If generation = Volatile.Read(_aborted) Then Return True
        Interlocked.Exchange(_boxKeyingUntilTicks, 0L)
        ' The words whose time had passed when the abort came count as keyed.
        Dim keyedMs = watch.ElapsedMilliseconds
        Dim words = message.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim keyed As New List(Of String)
        Dim sent = ""
        For Each w In words
            Dim next_ = If(sent.Length = 0, w, sent & " " & w)
            If ClassMorsePlayer.EstimateBoxPlaybackDurationMs(next_, Math.Max(5, Wpm)) > keyedMs Then Exit For
            sent = next_
            keyed.Add(w)
        Next
        _LastAbortKeyedWords = String.Join(" ", keyed)
        Return False
    End Function

    ''' <summary>Ends what is keyed now.</summary>
    Public Sub Abort()
        Interlocked.Increment(_aborted)
        Dim player = _pcPlayer
        If player IsNot Nothing Then player.StopPlayback()
        If Sink = QsoAudioSink.Box AndAlso BoxSendCommand IsNot Nothing AndAlso BoxKeyingWithin(0) Then
            Dim unused = BoxSendCommand.Invoke("STOP:ALL")
        End If
    End Sub
End Class
End Namespace
