' Copies the QSO entry fields; RST sent defaults to "599", the other text fields to empty, never
' null.
Namespace CW1
Public Class QsoEntryFieldsSnapshot

    Public Property Callsign As String = ""
    Public Property RstSent As String = "599"
    Public Property RstRcvd As String = ""
    Public Property OpName As String = ""
    Public Property Qth As String = ""
    Public Property Comment As String = ""
    Public Property SerialSent As Integer
    Public Property CursorInExchange As Boolean

End Class
End Namespace
