Namespace CW1
Public Class Kpa500Config
    Public Property Enabled As Boolean = False
    Public Property ComPort As String = ""
End Class
End Namespace
