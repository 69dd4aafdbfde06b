' Plain data holder for one decoded glyph: its text, index, start and end times, dit length and
' carrier marks.
Namespace CW1
    Public Class CwDecodedGlyph
        Public Property Text As String
        Public Property TextIndex As Integer
        Public Property StartSec As Double
        Public Property EndSec As Double
        Public Property DitMs As Double
        Public Property CarrierMarks As List(Of CwCarrierMark)
    End Class
End Namespace
