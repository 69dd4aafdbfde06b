Namespace CW1

''' <summary>Where a simulated operator stands in its QSO.</summary>
Public Enum QsoOperatorState
    ' 0: the station waits in silence for the operator's over (after a bare call).
    ListeningToUser
    Idle
    Cqing
    AnsweredCq
    SentCall
    SentExchange
    SentInfo
    WaitingFillResend
    Pot
    Done
    Gone
    ' The station that answered the CQ waits for the reply: the same state.
    Waiting = AnsweredCq
End Enum

End Namespace
