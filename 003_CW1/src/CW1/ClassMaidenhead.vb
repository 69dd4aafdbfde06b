Namespace CW1

''' <summary>Maidenhead grid locators (JN58TD): position, distance and the great-circle point at a distance and bearing.</summary>
Public Module ClassMaidenhead

    Private Const EarthRadiusKm As Double = 6371.0

    ''' <summary>The centre of a 4- or 6-character locator; False for anything else.</summary>
    Public Function TryToLatLon(locator As String, ByRef lat As Double, ByRef lon As Double) As Boolean
        lat = 0 : lon = 0
        Dim g = If(locator, "").Trim().ToUpperInvariant()
        If g.Length <> 4 AndAlso g.Length <> 6 Then Return False
        If g(0) < "A"c OrElse g(0) > "R"c OrElse g(1) < "A"c OrElse g(1) > "R"c Then Return False
        If Not Char.IsDigit(g(2)) OrElse Not Char.IsDigit(g(3)) Then Return False
        lon = (AscW(g(0)) - AscW("A"c)) * 20.0 - 180.0 + (AscW(g(2)) - AscW("0"c)) * 2.0
        lat = (AscW(g(1)) - AscW("A"c)) * 10.0 - 90.0 + (AscW(g(3)) - AscW("0"c)) * 1.0
        If g.Length = 6 Then
            If g(4) < "A"c OrElse g(4) > "X"c OrElse g(5) < "A"c OrElse g(5) > "X"c Then Return False
            lon += (AscW(g(4)) - AscW("A"c)) * (2.0 / 24.0) + 1.0 / 24.0
            lat += (AscW(g(5)) - AscW("A"c)) * (1.0 / 24.0) + 0.5 / 24.0
        Else
            lon += 1.0
            lat += 0.5
        End If
        Return True
    End Function

    ''' <summary>The 6-character locator of a position.</summary>
    Public Function FromLatLon(lat As Double, lon As Double) As String
        Dim x = Math.Min(Math.Max(lon + 180.0, 0), 359.9999)
        Dim y = Math.Min(Math.Max(lat + 90.0, 0), 179.9999)
        Dim field = ChrW(AscW("A"c) + CInt(Math.Floor(x / 20))) & ChrW(AscW("A"c) + CInt(Math.Floor(y / 10)))
        Dim square = CInt(Math.Floor((x Mod 20) / 2)).ToString() & CInt(Math.Floor(y Mod 10)).ToString()
        Dim subsquare = ChrW(AscW("A"c) + CInt(Math.Floor((x Mod 2) * 12))) & ChrW(AscW("A"c) + CInt(Math.Floor((y Mod 1) * 24)))
        Return field & square & subsquare
    End Function

    ''' <summary>Great-circle distance in km between two locators; -1 when either is invalid.</summary>
    Public Function DistanceKm(fromLocator As String, toLocator As String) As Double
        Dim lat1, lon1, lat2, lon2 As Double
        If Not TryToLatLon(fromLocator, lat1, lon1) OrElse Not TryToLatLon(toLocator, lat2, lon2) Then Return -1
        Dim p1 = lat1 * Math.PI / 180, p2 = lat2 * Math.PI / 180
        Dim dp = p2 - p1, dl = (lon2 - lon1) * Math.PI / 180
        Dim a = Math.Sin(dp / 2) ^ 2 + Math.Cos(p1) * Math.Cos(p2) * Math.Sin(dl / 2) ^ 2
        Return Math.Round(2 * EarthRadiusKm * Math.Asin(Math.Min(1, Math.Sqrt(a))))
    End Function

    ''' <summary>The point reached from a position by going a distance along a bearing (degrees from north).</summary>
    Public Sub DestinationPoint(lat As Double, lon As Double, km As Double, bearingDeg As Double, ByRef destLat As Double, ByRef destLon As Double)
        Dim d = km / EarthRadiusKm
        Dim b = bearingDeg * Math.PI / 180
        Dim p1 = lat * Math.PI / 180, l1 = lon * Math.PI / 180
        Dim p2 = Math.Asin(Math.Sin(p1) * Math.Cos(d) + Math.Cos(p1) * Math.Sin(d) * Math.Cos(b))
        Dim l2 = l1 + Math.Atan2(Math.Sin(b) * Math.Sin(d) * Math.Cos(p1), Math.Cos(d) - Math.Sin(p1) * Math.Sin(p2))
        destLat = p2 * 180 / Math.PI
        destLon = ((l2 * 180 / Math.PI) + 540) Mod 360 - 180
    End Sub

    ''' <summary>Whether a locator lies in Europe (fields from IL to LP: 40° W to 40° E, 30° N to 80° N).</summary>
    Public Function IsEuropean(locator As String) As Boolean
        Dim lat, lon As Double
        If Not TryToLatLon(locator, lat, lon) Then Return False
        Return lon >= -40 AndAlso lon < 40 AndAlso lat >= 30 AndAlso lat < 80
    End Function

End Module

End Namespace
