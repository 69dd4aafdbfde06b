' Holds PC shutdown settings: off by default, with a 30-second delay.
Namespace CW1
Public Class ShutdownPcConfig
    Public Property Enabled As Boolean = False
    Public Property DelaySeconds As Integer = 30
End Class
End Namespace
