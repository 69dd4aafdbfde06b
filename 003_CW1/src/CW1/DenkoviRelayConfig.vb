' Holds relay board settings identified by a serial number string, plus a list of named relays,
' each with an interlock flag; the list starts empty, not null.
Namespace CW1
Public Class DenkoviRelayEntry
    Public Property Name As String = ""
    Public Property Interlock As Boolean = False
End Class

Public Class DenkoviRelayConfig
    Public Property Enabled As Boolean = False
    Public Property DeviceName As String = "Relays"
    Public Property SerialNumber As String = ""
    Public Property Relays As New List(Of DenkoviRelayEntry)
End Class
End Namespace
