Namespace CW1
''' <summary>The colour tone a live TX result is drawn in.</summary>
Public Enum TxLiveTone
    Normal
    Muted
    Warning
    [Error]
    Uncredited
    Withdrawn
End Enum
End Namespace
