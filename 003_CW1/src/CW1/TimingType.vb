Namespace CW1
''' <summary>ClassTiming.TimingType: 0 a keyed signal, 1 the pause after it.</summary>
Public Enum TimingType
    Signal = 0
    Pause = 1
End Enum
End Namespace
