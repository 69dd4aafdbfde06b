Namespace CW1

''' <summary>Where a simulated operator stands in its QSO.</summary>
Public Enum QsoOperatorState
    Idle
    Cqing
    AnsweredCq
    SentCall
    SentExchange
    SentInfo
    Waiting
    WaitingFillResend
    ListeningToUser
    Pot
    Done
    Gone
End Enum

End Namespace
