Namespace CW1
Public Class JumaConfig
    Public Property Enabled As Boolean = False
    Public Property ComPort As String = ""
    Public Property Model As String = "PA1000"
End Class
End Namespace
