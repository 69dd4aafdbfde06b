Namespace CW1
''' <summary>
''' A frame, or an unsolicited byte of the forward or of the reflected power LED range.
''' </summary>
Public Enum Acom2000AMessageKind
    Frame
    ForwardLed
    ReflectedLed
End Enum
End Namespace
