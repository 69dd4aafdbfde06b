Namespace CW1
''' <summary>
''' One completed listening EXCHANGE attempt, as delivered to the app layer.
''' Plain transport-agnostic data - consumers build their own protocol messages from it.
''' </summary>
Public Class ListeningAttemptCompletedEventArgs
    Inherits EventArgs

    ''' <summary>1-based attempt number.</summary>
    Public Property Attempt As Integer = 0

    ''' <summary>Character-by-character match percentage (0-100).</summary>
    Public Property SimilarityPercent As Single = 0.0F

    ''' <summary>Response time in milliseconds.</summary>
    Public Property TimeMs As Long = 0

    ''' <summary>Exchange speed (words per minute).</summary>
    Public Property Wpm As Integer = 0

    ''' <summary>Tone frequency (Hz).</summary>
    Public Property Frequency As Integer = 0
End Class
End Namespace
