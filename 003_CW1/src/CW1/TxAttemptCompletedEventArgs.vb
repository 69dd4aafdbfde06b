' Carries one transmit attempt's category, attempt number, score, position, error count and
' spacing deviation to event handlers.
Option Strict On
Option Explicit On

Namespace CW1
Public Class TxAttemptCompletedEventArgs
    Inherits EventArgs

    Public Property Category As String = ""
    Public Property Attempt As Integer = 0
    Public Property Score As Integer = 0
    Public Property Position As Integer = 0
    Public Property Errors As Integer = 0
    Public Property SpacesDeviation As Integer = 0

End Class

End Namespace
