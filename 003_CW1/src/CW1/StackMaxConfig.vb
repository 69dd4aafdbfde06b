' Holds serial-port device settings, off by default, with an empty port and name.
Namespace CW1
Public Class StackMaxConfig
    Public Property Enabled As Boolean = False
    Public Property ComPort As String = ""
    Public Property Name As String = ""
End Class
End Namespace
