Namespace CW1
''' <summary>ClassTiming.PauseType as the audio decoders read it: Audio a pause not yet classified, then
''' the gap after a character (2) and after a word (3), and a new line.</summary>
Public Enum PauseType
    Audio = 0
    CharacterPause = 2
    InterCharacter = 2
    WordPause = 3
    InterWord = 3
    Newline = 4
End Enum
End Namespace
