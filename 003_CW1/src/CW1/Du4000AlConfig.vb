Namespace CW1
Public Class Du4000AlConfig
    Public Property Enabled As Boolean = False
    Public Property IpAddress As String = ""
    Public Property Port As Integer = 10001
End Class
End Namespace
