' Holds network settings for a rotator and turns the free-text park azimuth into a normalized
' heading in degrees.
Imports System.Globalization
Imports Newtonsoft.Json

Namespace CW1
Public Class RotatorConfig
    Public Property Enabled As Boolean = False
    Public Property IpAddress As String = "127.0.0.1"
    Public Property Port As Integer = 12000
    Public Property Name As String = ""
    ''' <summary>Park azimut: celé alebo desatinné číslo (napr. 180.5 °); prázdne = bez parkovania.</summary>
    Public Property ParkAzimuth As String = ""

    ''' <summary>
    ''' Newtonsoft.Json skips this derived value; it returns Nothing for blank or unparsable text.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property ParkAzimuthDegrees As Double?
        Get
            ' A comma becomes a point, so 180,5 parses as 180.5.
            Dim s = (If(ParkAzimuth, "")).Trim().Replace(","c, "."c)
            If s.Length = 0 Then Return Nothing
            Dim d As Double
            If Not Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return Nothing
            ' Mod keeps the sign, so -90 becomes 270 and 450 becomes 90.
            d = d Mod 360.0
            If d < 0 Then d += 360.0
            Return d
        End Get
    End Property
End Class
End Namespace
