Namespace CW1
Public Class Kat500Config
    Public Property Enabled As Boolean = False
    Public Property ComPort As String = ""
    Public Property BaudRate As Integer = 38400
End Class
End Namespace
