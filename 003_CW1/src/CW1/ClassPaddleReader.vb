Namespace CW1
''' <summary>Reads paddle marks into characters at the current speed: a mark up to two dots long
''' is a dot, a longer one a dash.</summary>
Friend NotInheritable Class ClassPaddleReader

    Private ReadOnly _marks As New List(Of Double)

    Public Sub Reset()
        _marks.Clear()
    End Sub

    Public Sub AddMark(durationUs As Double)
        _marks.Add(durationUs)
    End Sub

    ''' <summary>The character of the marks so far ("" for none, "*" for an unknown one); the marks are cleared.</summary>
    Public Function EndCharacter(ditUs As Double) As String
        If _marks.Count = 0 Then Return ""
        Dim c As Char
        Return If(TryEndCharacter(ditUs, c), c.ToString(), "*")
    End Function

    ''' <summary>True with the character when the marks so far make a known one; the marks are cleared.</summary>
    Public Function TryEndCharacter(ditUs As Double, ByRef c As Char) As Boolean
        If _marks.Count = 0 Then Return False
        Dim pattern = String.Concat(_marks.Select(Function(m) If(m <= ditUs * 2, "."c, "-"c)))
        _marks.Clear()
        Return ClassTrainerTxDecoder.TryGetCharacterByPattern(pattern, c)
    End Function

End Class
End Namespace
