Namespace CW1
Public Enum AmpBargraphKind
    Power
    Swr
End Enum
End Namespace
