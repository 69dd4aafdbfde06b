Namespace CW1
''' <summary>The trainer's Morse table for keyed characters: a character's dot/dash pattern and
''' back.</summary>
Public Module ClassTrainerTxDecoder

    ''' <summary>The pattern of a character (".-" for A), "" for one the trainer does not know.</summary>
    Public Function GetPattern(c As Char) As String
        Return PatternForChar(c.ToString())
    End Function

    Public Function IsKnownCharacter(c As Char) As Boolean
        Return GetPattern(c).Length > 0
    End Function

    ''' <summary>The character keyed with this pattern.</summary>
    Public Function TryGetCharacterByPattern(pattern As String, ByRef c As Char) As Boolean
        Dim text = CharForPattern(pattern)
        If String.IsNullOrEmpty(text) Then Return False
        c = text(0)
        Return True
    End Function

End Module
End Namespace
