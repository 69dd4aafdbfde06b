Namespace CW1
''' <summary>Kind of one entry of the expected element stream of ClassMorseAlphabet.</summary>
Public Enum ExpectedElementType
    Signal
    IntraPause
    CharPause
    WordPause
End Enum
End Namespace
