Namespace CW1

''' <summary>What Enter sends next in Enter Sends Message (ESM) mode.</summary>
Public Enum EsmActionKind
    None
    SendCq
    SendHisCallAndExch
    SendMyCall
    SendExch
    SendExchAndLog
    SendAgn
    SendTu
    SendTuAndLog
    SendB4
    LogOnly
End Enum

End Namespace
