Namespace CW1
Public Class OmPowerConfig
    Public Property Enabled As Boolean = False
    Public Property IpAddress As String = ""
    Public Property Port As Integer = 10001
End Class
End Namespace
