Namespace CW1
''' <summary>What a keyed signal was read as; ClassTiming.DotDash holds it as an Integer.</summary>
Public Enum DotDash
    Ignored = 0
    Dot = 1
    Dash = 2
End Enum
End Namespace
