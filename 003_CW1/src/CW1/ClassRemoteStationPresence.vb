Namespace CW1
''' <summary>One presence on a station's presence channel: who (Operator-ID) and in what role ("online", "host" ...).</summary>
Public Class ClassRemoteStationPresence
    Public Property Id As String = ""
    Public Property Role As String = ""
End Class
End Namespace
