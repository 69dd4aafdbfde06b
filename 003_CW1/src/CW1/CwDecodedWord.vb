' Plain data record for one decoded word: glyphs, carrier marks, text, time span, confidence and
' flags.
Namespace CW1
Public Class CwDecodedWord
    ''' <summary>
    ''' Both lists start as Nothing until assigned; Text alone starts empty.
    ''' </summary>
    Public Property DisplayGlyphs As List(Of CwDecodedGlyph)
    Public Property CarrierMarks As List(Of CwCarrierMark)
    Public Property Text As String = ""
    Public Property StartSec As Double
    Public Property EndSec As Double
    Public Property Confidence As Double
    Public Property WasRewritten As Boolean
    Public Property IsCallsign As Boolean
    Public Property DitMs As Double
    Public Property IsSynthetic As Boolean
    ' NaN when unknown.
    Public Property MarkFrequencyHz As Double = Double.NaN
End Class
End Namespace
