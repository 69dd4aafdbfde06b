Namespace CW1

''' <summary>
''' What the QSO consoles (DX Arena, the host simulator) drive a QSO engine through: function
''' keys, ESM, free text, band and mode, and the meters. ClassContestArenaEngine implements it.
''' </summary>
Public Interface IQsoTrainingEngine

    Event ConversationAppend(kind As QsoConversationKind, text As String)

    ReadOnly Property QsoCount As Integer
    ReadOnly Property RatePerHour As Integer
    ReadOnly Property BandActive As Boolean
    ReadOnly Property OperatorKeyDown As Boolean
    ReadOnly Property NoiseFloorOn As Boolean
    ReadOnly Property EffectiveRunMode As Boolean
    ReadOnly Property SecondF1SwitchesToRun As Boolean
    Property VfoHz As Long

    Function SendFunctionKeyAsync(index As Integer, keySet As QsoFunctionKeySet, fields As QsoEntryFieldsSnapshot, Optional onCompleted As Action = Nothing) As Task
    Function SendHisCallAndExchAsync(keySet As QsoFunctionKeySet, fields As QsoEntryFieldsSnapshot, Optional onCallSent As Action = Nothing) As Task
    Function SendTuAndLogAsync(keySet As QsoFunctionKeySet, fields As QsoEntryFieldsSnapshot) As Task
    Function SendFreeTextAsync(text As String) As Task
    Function EsmEnterAsync(keySet As QsoFunctionKeySet, fields As QsoEntryFieldsSnapshot, Optional onCallSent As Action = Nothing) As Task
    Function BuildEsmState(fields As QsoEntryFieldsSnapshot) As EsmState
    Sub AbortTransmissions()
    Function ChangeBand(meters As Integer, Optional hz As Long = 0) As Boolean
    Sub ToggleOperatingMode()
    Sub SwitchToRunForCq()
    Function TakeOperatorKeyedForMeter() As Boolean
    Function TakeSignalMeterAmplitude() As Single

End Interface

End Namespace
