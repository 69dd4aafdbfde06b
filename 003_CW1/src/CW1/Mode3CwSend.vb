Namespace CW1
''' <summary>
''' One text the Keyer plays through the PC sidetone (its third route, used when neither the
''' remote route nor a Box takes the CW), queued with the speed it was sent at.
''' </summary>
Public Class Mode3CwSend
    Public Property Text As String = ""
    Public Property Wpm As Integer
End Class
End Namespace
