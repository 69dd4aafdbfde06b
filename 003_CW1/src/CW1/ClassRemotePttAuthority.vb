Imports System.Threading

Namespace CW1
''' <summary>
''' The one owner of the PTT in a remote session. An intent to transmit keys the rig (on the
''' host) or asks the host for it with a verb (on the operator's side), opens the microphone gate
''' in voice modes when the mic policy is Auto, and ends at the latest after the PTT time limit.
''' On the host a release first lets the audio already on its way drain (ReleaseDrainMs), unless
''' ImmediateRelease is set.
''' </summary>
Public NotInheritable Class ClassRemotePttAuthority

    Public Const ReleaseDrainMs As Integer = 250

    Public Event AuthorityStateChanged(isKeyed As Boolean, source As PttSource)

    Private ReadOnly _isHost As Func(Of Boolean)
    Private ReadOnly _context As SynchronizationContext
    Private ReadOnly _getMode As Func(Of String)
    Private ReadOnly _getMaxSeconds As Func(Of Integer)
    Private ReadOnly _getMicPolicy As Func(Of MicPolicy)
    Private ReadOnly _setRigPtt As Action(Of Boolean)
    Private ReadOnly _setMicGate As Action(Of Boolean)
    Private ReadOnly _isPeerReady As Func(Of Boolean?)
    Private ReadOnly _sendVerb As Action(Of String)
    Private ReadOnly _log As Action(Of String, String)
    Private ReadOnly _sync As New Object()
    Private _keyed As Boolean
    Private _source As PttSource
    Private _generation As Integer
    Private _limitTimer As Timer

    Public Sub New(isHost As Func(Of Boolean), context As SynchronizationContext, getMode As Func(Of String),
                   getMaxSeconds As Func(Of Integer), getMicPolicy As Func(Of MicPolicy), setRigPtt As Action(Of Boolean),
                   setMicGate As Action(Of Boolean), isPeerReady As Func(Of Boolean?), sendVerb As Action(Of String),
                   log As Action(Of String, String))
        _isHost = isHost
        _context = context
        _getMode = getMode
        _getMaxSeconds = getMaxSeconds
        _getMicPolicy = getMicPolicy
        _setRigPtt = setRigPtt
        _setMicGate = setMicGate
        _isPeerReady = isPeerReady
        _sendVerb = sendVerb
        _log = log
    End Sub

    ''' <summary>Unkeys the rig the moment a release arrives, without draining the audio first.</summary>
    Public Property ImmediateRelease As Boolean

    Public ReadOnly Property IsKeyed As Boolean
        Get
            Return _keyed
        End Get
    End Property

    Public Sub HandleIntentOn(mode As String)
        Dim isHost = _isHost()
        SyncLock _sync
            If _keyed Then Return
            If Not isHost AndAlso _isPeerReady() = False Then
                _log("PTT", "No PTT: the station is not connected.")
                Return
            End If
            _keyed = True
            _generation += 1
            _source = If(isHost, PttSource.Remote, PttSource.Local)
        End SyncLock
        Dim voice = Not If(If(String.IsNullOrEmpty(mode), _getMode(), mode), "").ToUpperInvariant().StartsWith("CW")
        If voice AndAlso _getMicPolicy() = MicPolicy.Auto Then _setMicGate(True)
        If isHost Then _setRigPtt(True) Else _sendVerb("PTT:ON")
        Dim generation = _generation
        _limitTimer?.Dispose()
        _limitTimer = New Timer(Sub(state) If _generation = generation Then ForceReleaseAll("time limit"),
                                Nothing, _getMaxSeconds() * 1000L, Timeout.Infinite)
        Raise(True, _source)
    End Sub

    ''' <summary>Ends the transmission; immediate skips the host's drain.</summary>
    Public Sub HandleIntentOff(immediate As Boolean)
        Dim generation As Integer
        SyncLock _sync
            If Not _keyed Then Return
            generation = _generation
        End SyncLock
        _setMicGate(False)
        If Not _isHost() Then
            _sendVerb("PTT:OFF")
            Unkey(generation, False)
        ElseIf immediate OrElse ImmediateRelease Then
            Unkey(generation, True)
        Else
            Task.Delay(ReleaseDrainMs).ContinueWith(Sub(t) Unkey(generation, True))
        End If
    End Sub

    ''' <summary>Unkeys everything at once, e.g. when the session ends.</summary>
    Public Sub ForceReleaseAll(reason As String)
        Dim generation As Integer
        SyncLock _sync
            If Not _keyed Then Return
            generation = _generation
        End SyncLock
        _log("PTT", "PTT released: " & reason)
        _setMicGate(False)
        If Not _isHost() Then _sendVerb("PTT:OFF")
        Unkey(generation, _isHost())
    End Sub

    Private Sub Unkey(generation As Integer, rig As Boolean)
        Dim source As PttSource
        SyncLock _sync
            If Not _keyed OrElse _generation <> generation Then Return
            _keyed = False
            _generation += 1
            source = _source
        End SyncLock
        _limitTimer?.Dispose()
        _limitTimer = Nothing
        If rig Then _setRigPtt(False)
        Raise(False, source)
    End Sub

    Private Sub Raise(isKeyed As Boolean, source As PttSource)
        If _context Is Nothing Then
            RaiseEvent AuthorityStateChanged(isKeyed, source)
        Else
            _context.Post(Sub(state) RaiseEvent AuthorityStateChanged(isKeyed, source), Nothing)
        End If
    End Sub

End Class
End Namespace
