Namespace CW1
''' <summary>How one character of the live TX results stands.</summary>
Public Enum TxLiveCharState
    Pending
    Correct
    Ok
    Matched
    Wrong
    Skipped
    Uncredited
End Enum
End Namespace
