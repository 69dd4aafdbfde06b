Namespace CW1

''' <summary>What the operator's over was understood to be.</summary>
Public Enum QsoUserActionKind
    Cq
    Other
    MyCall
    HisCallOnly
    HisCallAndExchange
    ExchangeOnly
    Tu
    Agn
    QuestionMark
    CallQuery
    NrQuery
    Qrl
    HowCopy
    B4
    Qsy
End Enum

End Namespace
