Namespace CW1
Public Class Rf2ksConfig
    Public Property Enabled As Boolean = False
    Public Property IpAddress As String = ""
    Public Property Port As Integer = 8080
End Class
End Namespace
