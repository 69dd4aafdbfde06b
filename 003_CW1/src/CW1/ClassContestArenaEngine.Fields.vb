Imports System.Threading

Namespace CW1
Partial Public Class ClassContestArenaEngine

    ' ---- the band's audio and the scorer ----
    Private ReadOnly _bandAudio As New ClassContestBandAudio()
    Private _scorer As ClassContestScorer
    Private _serial As Integer = 1
    Private _loggedQsoSerialOnAir As Integer
    Private ReadOnly _logFrequencies As New Dictionary(Of QsoLogEntry, Long)()
    Private _logPartner As ClassQsoSimOperator

    ' ---- the user's own transmissions ----
    Private _lastOwnTxUtc As DateTime
    Private _lastOwnText As String = ""
    Private _lastOwnAction As QsoUserActionKind = QsoUserActionKind.Other
    Private _ownAbortGeneration As Integer
    Private _ownTxPumpRunning As Boolean
    Private _ownTxApplied As Boolean
    Private ReadOnly _ownTxStateLock As New Object()
    ''' <summary>The user keys or transmits now (the watches hold their ticks meanwhile).</summary>
    Private ReadOnly Property _userBusy As Boolean
        Get
            Return QsoUserBusy
        End Get
    End Property
    Private _userInput As String = ""
    Private _liveEditedCall As String
    Private _myCallDelivered As Boolean
    Private _tuDelivered As Boolean
    Private _deliveredLoggedCall As String = ""
    Private _macroHintShown As Boolean
    Private _paddleOversInDispatch As Integer
    Private _paddleOverIsOwnBoxEcho As Boolean
    Private _paddleOverIsLoggerEcho As Boolean
    Private _bluetoothTx As Boolean
    Private _lastRunModeSeen As Boolean = True

    ' ---- the partner's reactions and the watches ----
    Private _reactionGen As Integer
    Private _repeatWatchGen As Integer
    Private _repeatEnabled As Boolean = True
    Private _courtesyUntilUtc As DateTime
    Private _autoIdleWatchGen As Integer
    Private _autoIdleWatch As ClassQsoSimOperator
    Private _qsoMode As QsoTrainerMode
    Private _qsoStartUtc As DateTime
    Private _spOwnMark As DateTime
    Private _spUserMark As DateTime
    Private _spStationCts As CancellationTokenSource
    Private _splitBelowDisturb As Boolean

    ' ---- the user's side of the contest ----
    Private _rdxcUserIsRussian As Boolean
    Private _dokUserIsGerman As Boolean

    ' ---- VFO, rig and band ----
    Private _nextBand As ClassArenaBandPlan.BandEntry = ClassArenaBandPlan.Band20
    Private _nextVfoHz As Long = ClassArenaBandPlan.Band20.RunStartHz
    Private _vfoStepHz As Integer = 50
    Private _vfoChangeIsTuning As Boolean
    Private _rigOutsideSegment As Boolean
    Private _rigDialBandMeters As Integer
    Private _applyingRigTune As Boolean
    Private _awayFromKeptClearSinceUtc As DateTime = DateTime.MinValue
    Private _keptClearReleasedHz As Long
    Private _receiverHeld As Boolean
    Private _receiverHoldGen As Integer
    Private _spotsHandler As ClassArenaBand.StationTransmittingEventHandler

End Class
End Namespace
