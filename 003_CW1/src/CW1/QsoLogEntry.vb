' One logged QSO: the entered fields, a second set of call, RST, name and QTH values with an
' alternate QTH and a HasTruth flag, duplicate and not-in-log flags, the band, and per-field Ok
' results.
Namespace CW1
Public Class QsoLogEntry

    Public Property TimeUtc As DateTime
    Public Property Callsign As String = ""
    Public Property RstSent As String = ""
    Public Property SerialSent As Integer
    Public Property RstRcvd As String = ""
    Public Property OpName As String = ""
    Public Property Qth As String = ""
    Public Property Comment As String = ""

    ''' <summary>
    ''' These values sit beside the entered ones, so each can be compared with its Ok flag below.
    ''' </summary>
    Public Property TrueCall As String = ""
    Public Property TrueRst As String = ""
    Public Property TrueName As String = ""
    Public Property TrueQth As String = ""
    Public Property TrueQthAlt As String = ""
    Public Property HasTruth As Boolean

    Public Property StationAlreadyLogged As Boolean
    Public Property NotInPartnerLog As Boolean
    Public Property BandMeters As Integer

    Public Property CallOk As Boolean
    Public Property RstOk As Boolean
    Public Property NameOk As Boolean
    Public Property QthOk As Boolean

End Class
End Namespace
