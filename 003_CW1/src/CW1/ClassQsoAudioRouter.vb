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
    Public Event TransmissionStateChanged(isOwn As Boolean, active As Boolean)

    Private ReadOnly _sync As New Object()
    Private ReadOnly _ownKeyer As New ClassQsoOwnTxKeyer()
    Private _ownKeyerStarted As Task
    Private _ownQueue As Task = Task.CompletedTask
    Private _ownTransmissions As Integer
    Private _ownBusy As Boolean
    Private _abortGeneration As Integer
    Private _sidetoneKeyed As Boolean
    Private _externalKeyDown As Boolean
    Private _lastAbortKeyedWords As String = ""
    Private _partnerPlayer As ClassMorsePlayer
    Private _partnerAborted As Boolean
    Private _sink As QsoAudioSink = QsoAudioSink.Pc
    Private _boxSendCommand As Func(Of String, Task)
    Private _ownToneHz As Double = 600.0
    Private _ownWpm As Integer = 20
    Private _turnaroundMsOverride As Integer?

    Public Sub New()
        _ownKeyer.Sink = _sink
        _ownKeyer.ToneHz = _ownToneHz
        _ownKeyer.Wpm = _ownWpm
        AddHandler _ownKeyer.DiagnosticMessage, AddressOf OnKeyerDiagnostic
    End Sub

    ''' <summary>Where the own transmission sounds.</summary>
    Public Property Sink As QsoAudioSink
        Get
            Return _sink
        End Get
        Set(value As QsoAudioSink)
            _sink = value
            _ownKeyer.Sink = value
        End Set
    End Property

    ''' <summary>Writes one command to the Box (Box sink only).</summary>
    Public Property BoxSendCommand As Func(Of String, Task)
        Get
            Return _boxSendCommand
        End Get
        Set(value As Func(Of String, Task))
            _boxSendCommand = value
            _ownKeyer.BoxSendCommand = value
        End Set
    End Property

    ''' <summary>Asks the Box keyer for its state before the first message of a session.</summary>
    Public Property BoxKeyerShowQuery As Func(Of Task(Of String))
    ''' <summary>The Box's sidetone pitch; 0 when unknown, then the partner keeps its own pitch.</summary>
    Public Property BoxSidetoneHz As Integer

    ''' <summary>The own tone; a change reaches the running sidetone.</summary>
    Public Property OwnToneHz As Double
        Get
            Return _ownToneHz
        End Get
        Set(value As Double)
            _ownToneHz = value
            _ownKeyer.ToneHz = value
        End Set
    End Property

    Public Property OwnWpm As Integer
        Get
            Return _ownWpm
        End Get
        Set(value As Integer)
            _ownWpm = value
            _ownKeyer.Wpm = value
        End Set
    End Property

    ''' <summary>True when the simulation waits for the operator's over to end before it answers.</summary>
    Public Property PoliteHalfDuplex As Boolean = True
    ''' <summary>True when the router models the receiver (the partner's level); the arena models its own band.</summary>
    Public Property ReceiverModelEnabled As Boolean = True

    ''' <summary>The keyer's turnaround before a message, Nothing for its own default.</summary>
    Public Property TurnaroundMsOverride As Integer?
        Get
            Return _turnaroundMsOverride
        End Get
        Set(value As Integer?)
            _turnaroundMsOverride = value
            If value.HasValue Then _ownKeyer.TurnaroundMsOverride = value.Value
        End Set
    End Property

    ''' <summary>True while an own message is keyed or waits in the queue.</summary>
    Public ReadOnly Property IsOwnTransmitting As Boolean
        Get
            Return Volatile.Read(_ownBusy)
        End Get
    End Property

    ''' <summary>The words the last aborted own message had keyed in full.</summary>
    Public Overridable ReadOnly Property LastOwnAbortKeyedWords As String
        Get
            Return _lastAbortKeyedWords
        End Get
    End Property

    ''' <summary>True while the Box keys an own message, or did so within the last 250 ms.</summary>
    Public Overridable ReadOnly Property OwnBoxKeyingRecently As Boolean
        Get
            Return Sink = QsoAudioSink.Box AndAlso _ownKeyer.BoxKeyingWithin(250)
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
    Public Function StartOwnTxKeyerAsync() As Task
        Return EnsureKeyerAsync(Volatile.Read(_abortGeneration))
    End Function

    ''' <summary>Stops the own keyer and releases its session.</summary>
    Public Async Function StopOwnTxKeyerAsync() As Task
        SyncLock _sync
            If _ownKeyerStarted Is Nothing Then Return
            _ownKeyerStarted = Nothing
        End SyncLock
        _ownKeyer.Abort()
        Await _ownKeyer.StopAsync()
    End Function

    ''' <summary>The own keyer, started once per session (with the Box's state asked); False when an
    ''' abort came during the startup: the message that waited for it does not go out.</summary>
    Private Async Function EnsureKeyerAsync(generation As Integer) As Task(Of Boolean)
        Dim starting As Task
        SyncLock _sync
            If _ownKeyerStarted Is Nothing Then _ownKeyerStarted = StartKeyerAsync()
            starting = _ownKeyerStarted
        End SyncLock
        Await starting
        Return generation = Volatile.Read(_abortGeneration)
    End Function

    Private Async Function StartKeyerAsync() As Task
        Await _ownKeyer.StartAsync()
        If Sink = QsoAudioSink.Box AndAlso BoxKeyerShowQuery IsNot Nothing Then
            Dim shown = Await BoxKeyerShowQuery.Invoke()
            If Not String.IsNullOrEmpty(shown) Then RaiseEvent DiagnosticMessage("BOX KEYER: " & shown)
        End If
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
            If Not Await EnsureKeyerAsync(generation) Then Return False
            Dim whole = Await _ownKeyer.PlayMessageAsync(If(text, ""), If(callToken, ""), turnaroundGate)
            If Not whole Then _lastAbortKeyedWords = If(_ownKeyer.LastAbortKeyedWords, "")
            Return whole AndAlso generation = Volatile.Read(_abortGeneration)
        Finally
            EndOwn()
        End Try
    End Function

    ''' <summary>Puts a new call in place of the one the own message going out carries, as far as it
    ''' is not keyed yet; False when that cannot be.</summary>
    Public Function UpdateLiveCall(callsign As String) As Boolean
        Return _ownKeyer.UpdateLiveCall(callsign)
    End Function

    ''' <summary>Keys an own message after those already queued; False when an abort dropped it.</summary>
    Public Function QueueOwnAsync(text As String, turnaroundGate As Func(Of Boolean), callToken As String) As Task(Of Boolean)
        Dim generation = Volatile.Read(_abortGeneration)
        Dim result As Task(Of Boolean)
        SyncLock _sync
            CountOwn(1)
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
            CountOwn(-1)
            RaiseEvent TransmissionStateChanged(True, IsOwnTransmitting)
        End Try
    End Function

    Private Sub CountOwn(delta As Integer)
        Volatile.Write(_ownBusy, Interlocked.Add(_ownTransmissions, delta) > 0)
    End Sub

    Private Sub BeginOwn()
        CountOwn(1)
        SyncLock _sync
            _sidetoneKeyed = True
        End SyncLock
        RaiseEvent TransmissionStateChanged(True, IsOwnTransmitting)
    End Sub

    Private Sub EndOwn()
        CountOwn(-1)
        RaiseEvent TransmissionStateChanged(True, IsOwnTransmitting)
    End Sub

    ''' <summary>Plays the partner's text at its speed and pitch; on the Box as its announcement,
    ''' moved by the Box sidetone's offset from the own tone. False when aborted.</summary>
    Public Overridable Async Function PlayPartnerAsync(text As String, partner As QsoPersona) As Task(Of Boolean)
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
    Public Overridable Sub AbortAll()
        Interlocked.Increment(_abortGeneration)
        _ownKeyer.Abort()
        Volatile.Write(_ownBusy, False)
        FlushExternalOwnSound()
        AbortPartner()
        RaiseEvent TransmissionStateChanged(True, IsOwnTransmitting)
    End Sub

End Class
End Namespace
