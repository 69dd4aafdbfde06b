' Plain record of one callsign lookup result, with every property starting as an empty string,
' zero or False until set.
Namespace CW1
Public Class CtyMatch
    Public Property DxccName As String = ""
    Public Property DxccPrefix As String = ""
    Public Property CqZone As Integer = 0
    Public Property ItuZone As Integer = 0
    Public Property Continent As String = ""
    Public Property LatDeg As Double = 0
    Public Property LonDeg As Double = 0
    ''' <summary>
    ''' LatDeg and LonDeg default to 0, so only this flag separates an unset position from a real
    ''' one at 0,0.
    ''' </summary>
    Public Property HasLocation As Boolean = False
    Public Property HomeCall As String = ""
    Public Property IsPortable As Boolean = False
    Public Property NoDxcc As Boolean = False
    Public Property Resolved As Boolean = False
End Class
End Namespace
