Namespace CW1
''' <summary>The element codes of a decoded character: 1 a dit, 2 a dah.</summary>
Public Enum EnumMorseElement
    Dit = 1
    Dah = 2
End Enum
End Namespace
