Namespace CW1
Public NotInheritable Class ClassSolarPosition

    ''' <summary>Solar elevation angle (degrees above the horizon) at a UTC instant and location.</summary>
    Public Shared Function ElevationDeg(ByVal latDeg As Double,
                                        ByVal lonDeg As Double,
                                        ByVal utc As DateTime) As Double
        ' Standard low-precision solar position:
        ' Fourier approximations of declination and the equation of time, hour angle from UTC.
        Dim hourUtc = utc.TimeOfDay.TotalHours
        ' This is the fractional year in radians; 1 January at 12:00 UTC gives 0.
        Dim g = 2.0 * Math.PI / 365.0 * (utc.DayOfYear - 1 + (hourUtc - 12.0) / 24.0)

        Dim decRad = 0.006918 - 0.399912 * Math.Cos(g) + 0.070257 * Math.Sin(g) -
                     0.006758 * Math.Cos(2 * g) + 0.000907 * Math.Sin(2 * g) -
                     0.002697 * Math.Cos(3 * g) + 0.00148 * Math.Sin(3 * g)

        Dim eqTimeMin = 229.18 * (0.000075 + 0.001868 * Math.Cos(g) - 0.032077 * Math.Sin(g) -
                                  0.014615 * Math.Cos(2 * g) - 0.040849 * Math.Sin(2 * g))

        ' The hour angle counts four minutes per degree of longitude, east positive. At longitude
        ' 0 with no equation-of-time offset, 12:00 UTC gives an hour angle of 0.
        Dim ha = ((hourUtc * 60.0 + eqTimeMin + 4.0 * lonDeg) / 4.0 - 180.0) * Math.PI / 180.0

        Dim phi = latDeg * Math.PI / 180.0
        Dim sinElev = Math.Sin(phi) * Math.Sin(decRad) + Math.Cos(phi) * Math.Cos(decRad) * Math.Cos(ha)
        ' The clamp keeps rounding just outside ±1 from making Acos return NaN.
        Dim trueElev = 90.0 - Math.Acos(Math.Max(-1.0, Math.Min(1.0, sinElev))) * 180.0 / Math.PI
        ' As seen: the air lifts the disc near the horizon, and the sun is up from its upper
        ' limb (half a degree across), so it rises at a true elevation of about -0.83°.
        Return trueElev + RefractionDeg(trueElev) + SemiDiameterDeg
    End Function

    ''' <summary>The sun's apparent radius in degrees.</summary>
    Private Const SemiDiameterDeg As Double = 0.266

    ''' <summary>Atmospheric refraction in degrees at a true elevation (the usual piecewise fit).</summary>
    Private Shared Function RefractionDeg(elevDeg As Double) As Double
        If elevDeg > 85.0 Then Return 0.0
        Dim t = Math.Tan(elevDeg * Math.PI / 180.0)
        Dim arcSec As Double
        If elevDeg > 5.0 Then
            arcSec = 58.1 / t - 0.07 / (t * t * t) + 0.000086 / Math.Pow(t, 5)
        ElseIf elevDeg > -0.575 Then
            arcSec = 1735.0 + elevDeg * (-518.2 + elevDeg * (103.4 + elevDeg * (-12.79 + elevDeg * 0.711)))
        Else
            arcSec = -20.772 / t
        End If
        Return arcSec / 3600.0
    End Function

    ''' <summary>Local solar hour (0-24, no DST) at a longitude for the given UTC instant.</summary>
    Public Shared Function LocalSolarHour(ByVal lonDeg As Double,
                                          ByVal utc As DateTime) As Double
        Dim hour = utc.TimeOfDay.TotalHours + lonDeg / 15.0
        ' VB Mod keeps the dividend's sign, so 01:00 UTC at -75° gives -4, which is moved to 20.
        hour = hour Mod 24.0
        If hour < 0 Then hour += 24.0
        Return hour
    End Function
End Class
End Namespace
