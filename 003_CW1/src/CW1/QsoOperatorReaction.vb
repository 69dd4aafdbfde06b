' Carries one reaction as settable values, defaulting to no text, zero extra delay and every flag
' false.
Namespace CW1
Public Class QsoOperatorReaction
    ''' <summary>
    ''' Nothing, not an empty string, means no text was set.
    ''' </summary>
    Public Property ResponseText As String = Nothing
    Public Property ExtraDelayMs As Integer = 0
    Public Property QsoComplete As Boolean = False
    Public Property IsFillRequest As Boolean = False
    Public Property WaitsForUserOver As Boolean = False
    Public Property AbortedByStation As Boolean = False
End Class
End Namespace
