Namespace CW1
''' <summary>ClassTiming.PauseType as the audio decoder reads it; Audio marks a pause not yet classified.</summary>
Public Enum PauseType
    Audio = 0
    InterCharacter = 1
    CharacterPause = 2
    WordPause = 3
    InterWord = 3
    Newline = 4
End Enum
End Namespace
