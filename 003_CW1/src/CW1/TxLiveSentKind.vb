Namespace CW1
''' <summary>How one sent group of the live TX results stands.</summary>
Public Enum TxLiveSentKind
    Pending
    Correct
    Matched
    Wrong
    Missing
    Unfinished
    Uncredited
    Withdrawn
    Replay
End Enum
End Namespace
