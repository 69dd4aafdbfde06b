Namespace CW1
''' <summary>
''' The Icom scope modes in the order of the CI-V mode byte (27 14): 00 centre, 01 fixed,
''' 02 scroll-centre, 03 scroll-fixed.
''' </summary>
Public Enum ScopeMode As Byte
    Center = 0
    Fixed = 1
    ScrollCenter = 2
    ScrollFixed = 3
End Enum
End Namespace
