Imports System.Threading

Namespace CW1
''' <summary>
''' Routes the sound of a QSO program: the operator's own transmissions go out through the own
''' keyer (the PC sidetone or the Box's WinKeyer), the partner's replies through the PC speaker or
''' the Box's pitched announcement. Own messages queue one after the other; an abort ends what is
''' keyed and drops what waits.
''' </summary>
Public Class ClassQsoAudioRouter

    Public Event DiagnosticMessage(message As String)
    Public Event TransmissionStateChanged()

    Private ReadOnly _sync As New Object()
    Private _keyer As ClassQsoOwnTxKeyer
    Private _ownQueue As Task = Task.CompletedTask
    Private _ownTransmissions As Integer
    Private _abortGeneration As Integer
    Private _sidetoneKeyed As Boolean
    Private _externalKeyDown As Boolean
    Private _lastAbortKeyedWords As String = ""
    Private _partnerPlayer As ClassMorsePlayer
    Private _partnerAborted As Boolean

    ''' <summary>Where the own transmission sounds.</summary>
    Public Property Sink As QsoAudioSink = QsoAudioSink.Pc
    ''' <summary>Writes one command to the Box (Box sink only).</summary>
    Public Property BoxSendCommand As Func(Of String, Task)
    ''' <summary>Asks the Box keyer for its state before the first message of a session.</summary>
    Public Property BoxKeyerShowQuery As Func(Of Task(Of String))
    ''' <summary>The Box's sidetone pitch; 0 when unknown, then the partner keeps its own pitch.</summary>
    Public Property BoxSidetoneHz As Integer
    Public Property OwnToneHz As Double = 600.0
    Public Property OwnWpm As Integer = 20
    ''' <summary>True when the simulation waits for the operator's over to end before it answers.</summary>
    Public Property PoliteHalfDuplex As Boolean = True
    ''' <summary>True when the router models the receiver (the partner's level); the arena models its own band.</summary>
    Public Property ReceiverModelEnabled As Boolean = True
    ''' <summary>The keyer's turnaround before a message, Nothing for its own default.</summary>
    Public Property TurnaroundMsOverride As Integer?

    ''' <summary>True while an own message is keyed or waits in the queue.</summary>
    Public ReadOnly Property IsOwnTransmitting As Boolean
        Get
            Return Volatile.Read(_ownTransmissions) > 0
        End Get
    End Property

    ''' <summary>The words the last aborted own message had keyed in full.</summary>
    Public ReadOnly Property LastOwnAbortKeyedWords As String
        Get
            Return _lastAbortKeyedWords
        End Get
    End Property

    ''' <summary>True while the Box keys an own message, or did so within the last 250 ms.</summary>
    Public Overridable ReadOnly Property OwnBoxKeyingRecently As Boolean
        Get
            Dim k = _keyer
            Return Sink = QsoAudioSink.Box AndAlso k IsNot Nothing AndAlso k.BoxKeyingWithin(250)
        End Get
    End Property

    ''' <summary>True while the own sidetone sounds (an own message or an externally keyed segment).</summary>
    Public ReadOnly Property OwnSidetoneKeyDown As Boolean
        Get
            Return _externalKeyDown OrElse IsOwnTransmitting
        End Get
    End Property

    ''' <summary>Whether the own sidetone was keyed since the last call; clears the mark.</summary>
    Public Overridable Function TakeOwnSidetoneKeyed() As Boolean
        SyncLock _sync
            Dim was = _sidetoneKeyed OrElse OwnSidetoneKeyDown
            _sidetoneKeyed = False
            Return was
        End SyncLock
    End Function

    ''' <summary>A segment of the operator's own keying that another device keyed (the Box's
    ''' paddle): marks the sidetone for the meter.</summary>
    Public Overridable Sub PlayExternalOwnSegment(keyDown As Boolean, durationMs As Double)
        SyncLock _sync
            _externalKeyDown = keyDown
            If keyDown Then _sidetoneKeyed = True
        End SyncLock
    End Sub

    ''' <summary>Ends the externally keyed own sound.</summary>
    Public Overridable Sub FlushExternalOwnSound()
        SyncLock _sync
            _externalKeyDown = False
        End SyncLock
    End Sub

    ''' <summary>Starts the own keyer for the session (on the Box: rig outputs gated off).</summary>
    Public Async Function StartOwnTxKeyerAsync() As Task
        Await EnsureKeyerAsync(Volatile.Read(_abortGeneration))
    End Function

    ''' <summary>Stops the own keyer and releases its session.</summary>
    Public Async Function StopOwnTxKeyerAsync() As Task
        Dim k As ClassQsoOwnTxKeyer
        SyncLock _sync
            k = _keyer
            _keyer = Nothing
        End SyncLock
        If k Is Nothing Then Return
        RemoveHandler k.DiagnosticMessage, AddressOf OnKeyerDiagnostic
        k.Abort()
        Await k.StopAsync()
    End Function

    Private Async Function EnsureKeyerAsync(generation As Integer) As Task(Of ClassQsoOwnTxKeyer)
        Dim k As ClassQsoOwnTxKeyer
        Dim created As Boolean = False
        SyncLock _sync
            If _keyer Is Nothing Then
                _keyer = New ClassQsoOwnTxKeyer() With {
                    .Sink = Sink, .Wpm = OwnWpm, .ToneHz = OwnToneHz,
                    .TurnaroundMsOverride = TurnaroundMsOverride, .BoxSendCommand = BoxSendCommand}
                created = True
            End If
            k = _keyer
        End SyncLock
        If created Then
            AddHandler k.DiagnosticMessage, AddressOf OnKeyerDiagnostic
            Await k.StartAsync()
            If Sink = QsoAudioSink.Box AndAlso BoxKeyerShowQuery IsNot Nothing Then
                Dim shown = Await BoxKeyerShowQuery.Invoke()
                If Not String.IsNullOrEmpty(shown) Then RaiseEvent DiagnosticMessage("BOX KEYER: " & shown)
            End If
        End If
        ' An abort during the startup awaits is kept: the message that waited for it does not go out.
        If generation <> Volatile.Read(_abortGeneration) Then Return Nothing
        k.Wpm = OwnWpm
        k.ToneHz = OwnToneHz
        Return k
    End Function

    Private Sub OnKeyerDiagnostic(message As Object)
        RaiseEvent DiagnosticMessage(CStr(message))
    End Sub

    ''' <summary>Keys an own message now; True when it went out whole, False when aborted.</summary>
    Public Overridable Async Function PlayOwnAsync(text As String, Optional turnaroundGate As Func(Of Boolean) = Nothing,
                                                   Optional callToken As String = "") As Threading.Tasks.Task(Of Boolean)
        Dim generation = Volatile.Read(_abortGeneration)
        BeginOwn()
        Try
            Dim k = Await EnsureKeyerAsync(generation)
            If k Is Nothing OrElse generation <> Volatile.Read(_abortGeneration) Then Return False
            Dim whole = Await k.PlayMessageAsync(If(text, ""), If(callToken, ""), turnaroundGate)
            If Not whole Then _lastAbortKeyedWords = If(k.LastAbortKeyedWords, "")
            Return whole AndAlso generation = Volatile.Read(_abortGeneration)
        Finally
            EndOwn()
        End Try
    End Function

    ''' <summary>Keys an own message after those already queued; False when an abort dropped it.</summary>
    Public Function QueueOwnAsync(text As String, turnaroundGate As Func(Of Boolean), callToken As String) As Task(Of Boolean)
        Dim generation = Volatile.Read(_abortGeneration)
        Dim result As Task(Of Boolean)
        SyncLock _sync
            Interlocked.Increment(_ownTransmissions)
            Dim previous = _ownQueue
            result = QueuedAsync(previous, text, turnaroundGate, callToken, generation)
            _ownQueue = result
        End SyncLock
        Return result
    End Function

    Private Async Function QueuedAsync(previous As Task, text As String, turnaroundGate As Func(Of Boolean),
                                       callToken As String, generation As Integer) As Task(Of Boolean)
        Try
            Try
                Await previous
            Catch ex As Exception
                ' A failed message before this one does not stop the queue.
            End Try
            If generation <> Volatile.Read(_abortGeneration) Then Return False
            Return Await PlayOwnAsync(text, turnaroundGate, callToken)
        Finally
            Interlocked.Decrement(_ownTransmissions)
            RaiseEvent TransmissionStateChanged()
        End Try
    End Function

    Private Sub BeginOwn()
        Interlocked.Increment(_ownTransmissions)
        SyncLock _sync
            _sidetoneKeyed = True
        End SyncLock
        RaiseEvent TransmissionStateChanged()
    End Sub

    Private Sub EndOwn()
        Interlocked.Decrement(_ownTransmissions)
        RaiseEvent TransmissionStateChanged()
    End Sub

    ''' <summary>Plays the partner's text at its speed and pitch; on the Box as its announcement,
    ''' moved by the Box sidetone's offset from the own tone. False when aborted.</summary>
    Public Async Function PlayPartnerAsync(text As String, partner As QsoPersona) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(text) Then Return True
        Dim wpm = If(partner IsNot Nothing, partner.Wpm, OwnWpm)
        Dim tone = If(partner IsNot Nothing, partner.ToneHz, OwnToneHz)
        _partnerAborted = False
        If Sink = QsoAudioSink.Box AndAlso BoxSendCommand IsNot Nothing Then
            Dim hz = If(BoxSidetoneHz > 0, BoxSidetoneHz + (tone - OwnToneHz), tone)
            Await BoxSendCommand.Invoke($"ANNOUNCEWPMFREQ:{wpm}:{CInt(Math.Round(hz))}:{text.Trim().ToUpperInvariant()}")
            Return Not _partnerAborted
        End If
        Dim player As ClassMorsePlayer
        SyncLock _sync
            If _partnerPlayer Is Nothing Then _partnerPlayer = New ClassMorsePlayer()
            player = _partnerPlayer
        End SyncLock
        player.Frequency = tone
        Await player.PlayTextAsync(text.Trim().ToUpperInvariant(), wpm, -1, False)
        Return Not _partnerAborted
    End Function

    ''' <summary>Cuts the partner's reply short.</summary>
    Public Sub AbortPartner()
        _partnerAborted = True
        Dim player = _partnerPlayer
        If player IsNot Nothing Then player.StopPlayback()
    End Sub

    ''' <summary>Ends the own message that is keyed, drops those queued, and cuts the partner.</summary>
    Public Sub AbortAll()
        Interlocked.Increment(_abortGeneration)
        Dim k = _keyer
        If k IsNot Nothing Then k.Abort()
        FlushExternalOwnSound()
        AbortPartner()
        RaiseEvent TransmissionStateChanged()
    End Sub

End Class
End Namespace
