Namespace CW1
''' <summary>
''' Collects the dits and dahs of one character and looks the character up.
''' </summary>
Public Class MorseTable
    Private ReadOnly _pattern As New Text.StringBuilder()

    Public Sub RecordDit()
        _pattern.Append("."c)
    End Sub

    Public Sub RecordDah()
        _pattern.Append("-"c)
    End Sub

    ''' <summary>The character of the recorded elements, or "*" when none fits; the elements are cleared.</summary>
    Public Function RetrieveSymbol() As String
        Dim symbol = ClassCwMorseCode.CharForPattern(_pattern.ToString())
        _pattern.Clear()
        Return If(symbol, "*")
    End Function
End Class
End Namespace
