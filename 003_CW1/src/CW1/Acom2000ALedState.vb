Namespace CW1
Public Enum Acom2000ALedState
    Off
    Blinking
    Lit
End Enum
End Namespace
