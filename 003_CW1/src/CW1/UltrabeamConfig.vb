Namespace CW1
Public Class UltrabeamConfig
    Public Property Enabled As Boolean = False
    Public Property ComPort As String = ""
End Class
End Namespace
