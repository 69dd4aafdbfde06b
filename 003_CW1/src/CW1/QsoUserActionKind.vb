Namespace CW1

''' <summary>What the operator's over was understood to be.</summary>
Public Enum QsoUserActionKind
    Other
    Cq
    MyCall
    HisCallOnly
    HisCallAndExchange
    ExchangeOnly
    Tu
    Agn
    QuestionMark
    CallQuery
    NrQuery
    HowCopy
    B4
    Qrl
    Qsy
End Enum

End Namespace
