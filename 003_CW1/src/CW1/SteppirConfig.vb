' Holds serial settings for one device: off, 9600 baud, and model "Yagi 3-El" by default.
Namespace CW1
Public Class SteppIRConfig
    Public Property Enabled As Boolean = False
    Public Property ComPort As String = ""
    Public Property BaudRate As Integer = 9600
    Public Property Model As String = "Yagi 3-El"
End Class
End Namespace
