Namespace CW1
''' <summary>Timing codes of the box decoder: a mark, a character gap, and a character gap already decoded.</summary>
Public Enum EnumPauseTypes
    Mark = 0
    CharGap = 1
    CharGapHistoric = 2
End Enum
End Namespace
