Namespace CW1
Partial Class FormContestArena

    ' Values the window's layout and timing share (the designer places controls with them too).
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_RBUTTONDOWN As Integer = &H204
    Private Const WM_MBUTTONDOWN As Integer = &H207
    Private Const WM_PARENTNOTIFY As Integer = &H210
    Private Shared ReadOnly HWND_TOP As IntPtr = IntPtr.Zero
    Private Const BwStepHz As Integer = 50
    Private Const PitchMinHz As Integer = 300
    Private Const PitchMaxHz As Integer = 1200
    Private Const VfoRepeatIntervalMs As Integer = 60
    Private Const RestackDelayMs As Integer = 150
    Private Const KeyboardBackWindowMs As Integer = 600
    Private Const CqRepeatMinSeconds As Double = 0.1
    Private Const CqRepeatMaxSeconds As Double = 30

    Private ReadOnly _engine As New ClassContestArenaEngine()
    Private ReadOnly _toolTip As New ToolTip()
    Private ReadOnly _bandLockTip As New ToolTip()
    Private ReadOnly _hiddenWithArena As New List(Of Form)
    Private ReadOnly _windowOrder As New List(Of Form)
    Private ReadOnly _myAutoValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _bandControlHints As New Dictionary(Of Control, String)
    Private ReadOnly _durationChoices As Integer() = {0, 3, 5, 10, 15, 30, 60}
    Private _styles As New List(Of QsoStyleDefinition)
    ' The selected style is a QSO style (not a contest).
    Private _styleIsQso As Boolean
    Private _settings As New ContestArenaSettings
    Private _macroSettings As QsoTrainerSettings
    Private _decodingForm As FormDecoding
    Private _loggerLink As ClassArenaLoggerLink
    Private _waterfall As FormContestArenaWaterfall
    Private _checkWindow As FormContestArenaCheck
    Private _clusterWindow As FormContestArenaCluster
    Private _fkeyButtons As ClassTrainerConsoleKeycapButton() = {}
    Private _clockTimer As Timer
    Private _sMeterTimer As Timer
    Private _cqRepeatTimer As Timer
    Private _lookAgainTimer As Timer
    Private _restackTimer As Timer
    Private _logOwner As ClassContestArenaEngine

    Private _wpm As Integer = 25
    Private _cqRepeatSeconds As Double = 3
    Private _cqRepeatDueUtc As Date = Date.MaxValue
    Private _preferredLogHeight As Integer
    Private _logShare As Double
    Private _logShareCarry As Double
    Private _logShareClientHeight As Integer
    Private _selectedBandMeters As Integer = 20
    Private _timeHour As Integer?
    Private _timeMonth As Integer?
    Private _entryHome As (Integer, Integer, Integer, Integer, Integer, Integer)?
    Private _bandLockShown As Boolean?
    Private _pileUpFamilyIsQso As Boolean?
    Private _preCompetitionPileSettings As Integer()
    Private _previewKey As String
    Private _previewConditions As ClassArenaBandConditions
    Private _rowLockTipOver As Control
    Private _bandLockTipOver As Control
    Private _opModeLockTipOver As Control
    Private _keyboardBackUntilUtc As Date = Date.MinValue
    Private _runEndInputUntilUtc As Date = Date.MinValue
    Private _lastPublicationOfferId As String = ""
    Private _prefilledZone As String = ""
    Private _keyboardEditRevision As Integer
    Private _keyboardSendGeneration As Integer

    Private _applyingAutoFields As Boolean
    Private _arenaMinimized As Boolean
    Private _bandChosenByOperator As Boolean
    Private _bandCustomChosen As Boolean
    Private _callTypedByUser As Boolean
    Private _closingArena As Boolean
    Private _competitionPaddle As Boolean
    Private _competitionSelected As Boolean
    Private _esmEnabled As Boolean
    Private _fittingLog As Boolean
    Private _locTyped As Boolean
    Private _loggerRunSeen As Boolean
    Private _loggerStarting As Boolean
    Private _myNumberShowsFoc As Boolean
    Private _opModeShown As Boolean
    Private _populatingAudioOutput As Boolean
    Private _preLoggerAutoLog As Boolean
    Private _publicationPromptPending As Boolean
    Private _rosterEnsureRunning As Boolean
    Private _runRowClosedUp As Boolean
    Private _showingLoc As Boolean
    Private _startHintShown As Boolean
    Private _startingSession As Boolean
    ' The start in flight while _startingSession is set.
    Private _sessionStart As Task(Of Boolean)
    Private _stationPanelExpanded As Boolean
    Private _straightKeyEnabled As Boolean
    ''' <summary>The paddle readout holds a finished own over.</summary>
    Private _paddleOverShown As Boolean
    Private Const PaddleReadoutChars As Integer = 512
    Private _suppressBandConditionEvents As Boolean
    Private _suppressKeyboardEvents As Boolean
    Private _syncingBandCombo As Boolean
    Private _syncingOpMode As Boolean

    ''' <summary>The engine the window drives.</summary>
    Private ReadOnly Property ActiveEngine As ClassContestArenaEngine
        Get
            Return _engine
        End Get
    End Property
End Class
End Namespace
