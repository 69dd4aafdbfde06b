Namespace CW1
''' <summary>ClassTiming.PauseType of a pause: inside a character, between characters, between words.</summary>
Public Enum TimingPauseType
    Intra = 1
    [Char] = 2
    Word = 3
End Enum
End Namespace
