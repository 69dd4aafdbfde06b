Namespace CW1
''' <summary>What the straight-key decoder read: the text and the dot length it found.</summary>
Public Class ClassStraightKeyResult
    Public Property DecodedText As String = ""
    Public Property DotMicroseconds As Double
End Class
End Namespace
