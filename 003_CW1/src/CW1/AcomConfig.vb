' Holds settings for two amplifier types, each off by default with an empty port and name; one
' selects a model string, the other a numeric address.
Namespace CW1
Public Class AcomSConfig
    Public Property Enabled As Boolean = False
    Public Property ComPort As String = ""
    Public Property Model As String = "1200S"
    Public Property RemotePowerOn As Boolean = False
    Public Property Name As String = ""
End Class

Public Class Acom2000AConfig
    Public Property Enabled As Boolean = False
    Public Property ComPort As String = ""
    Public Property AmpAddress As Integer = 1
    Public Property RemotePowerOn As Boolean = False
    Public Property Name As String = ""
End Class
End Namespace
