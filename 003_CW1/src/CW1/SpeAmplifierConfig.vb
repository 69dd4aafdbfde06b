Namespace CW1
Public Class SpeAmplifierConfig
    Public Property Enabled As Boolean = False
    Public Property ComPort As String = ""
End Class
End Namespace
