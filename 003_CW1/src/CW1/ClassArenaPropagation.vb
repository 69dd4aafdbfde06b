Namespace CW1
''' <summary>Arena Mode propagation physics: great-circle paths between two
''' positions, a simple ionospheric layer model, and the band noise the
''' simulator plays.</summary>
Public NotInheritable Class ClassArenaPropagation

    ''' <summary>S-units of noise heard on a closed high band.</summary>
    Public Const ClosedBandNoiseSUnits As Double = 0.5

    ''' <summary>Cap on the MUF loss for short paths past the MUF (scatter), dB.</summary>
    Public Const ScatterDropDb As Double = 40.0

    ''' <summary>Paths shorter than this get the scatter cap.</summary>
    Public Const ScatterMaxKm As Double = 2500.0

    ''' <summary>Distance at which the VHF level reaches its floor.</summary>
    Public Const VhfReachKm As Double = 1000.0
    ''' <summary>Distance up to which VHF stays at full level.</summary>
    Public Const VhfNearKm As Double = 50.0
    Public Const VhfFloorDb As Double = -26.0

    ''' <summary>Largest station offset of the VHF level, dB.</summary>
    Public Const VhfStationSpreadDb As Double = 5.0

    ''' <summary>Geomagnetic north pole (dipole, epoch ~2020), degrees.</summary>
    Private Const NpLat As Double = 80.65
    Private Const NpLon As Double = -72.68
    ''' <summary>Geomagnetic south pole.</summary>
    Private Const SpLat As Double = -80.65
    Private Const SpLon As Double = 107.32

    ''' <summary>Km per degree of arc around the globe.</summary>
    Private Const KmPerDeg As Double = 111.195

    ''' <summary>Transmitting-antenna gain, dB, by HF band.</summary>
    Private Shared ReadOnly AntennaDb As New Dictionary(Of Integer, Double) From {
        {160, -16.0}, {80, -10.0}, {40, -5.0}, {30, -3.0},
        {20, 0.0}, {17, 0.0}, {15, 0.0}, {12, -1.0}, {10, -2.0}
    }

    ''' <summary>Loss per extra ground reflection, dB, by band.</summary>
    Private Shared ReadOnly HopLossDb As New Dictionary(Of Integer, Double) From {
        {160, 4.0}, {80, 3.0}, {40, 2.0}, {30, 2.0}, {20, 2.0},
        {17, 2.0}, {15, 2.0}, {12, 2.0}, {10, 2.0}
    }

    ''' <summary>Polar absorption factor per band, dB per 10 degrees of geomagnetic
    ''' latitude above 60, scaled by (1 + kp/3).</summary>
    Private Shared ReadOnly PolarK As New Dictionary(Of Integer, Double) From {
        {160, 10.0}, {80, 8.0}, {40, 6.0}, {30, 5.0}, {20, 4.0},
        {17, 3.0}, {15, 3.0}, {12, 2.0}, {10, 2.0}
    }

    ''' <summary>Grey-line enhancement per band, dB (low bands only).</summary>
    Private Shared ReadOnly GreyLineDb As New Dictionary(Of Integer, Double) From {
        {160, 3.0}, {80, 3.0}, {40, 2.0}
    }

    ''' <summary>Noise floor, S-units, by HF band.</summary>
    Private Shared ReadOnly NoiseTable As New Dictionary(Of Integer, (Tropics As Double, Europe As Double, Summer As Double)) From {
        {160, (7.0, 6.0, 7.0)}, {80, (6.0, 5.0, 6.0)}, {40, (5.0, 4.0, 5.0)},
        {30, (3.0, 3.0, 3.0)}, {20, (1.0, 1.5, 1.5)},
        {17, (1.0, 1.0, 1.0)}, {15, (1.0, 1.0, 1.0)}, {12, (1.0, 1.0, 1.0)}, {10, (1.0, 1.0, 1.0)}
    }

    ''' <summary>QRN scale by HF band.</summary>
    Private Shared ReadOnly QrnTable As New Dictionary(Of Integer, (Tropics As Double, Europe As Double, Summer As Double, Winter As Double)) From {
        {160, (1.5, 0.8, 0.7, 0.3)}, {80, (1.5, 0.8, 0.7, 0.3)}, {40, (1.2, 0.6, 0.4, 0.2)},
        {30, (0.4, 0.4, 0.2, 0.2)}, {20, (0.4, 0.4, 0.2, 0.2)},
        {17, (0.1, 0.1, 0.1, 0.1)}, {15, (0.1, 0.1, 0.1, 0.1)}, {12, (0.1, 0.1, 0.1, 0.1)}, {10, (0.1, 0.1, 0.1, 0.1)}
    }

    Private Shared ReadOnly NorthPole As Double() = UnitVec(NpLat, NpLon)
    Private Shared ReadOnly SouthPole As Double() = UnitVec(SpLat, SpLon)

    ''' <summary>Everything Arena propagation knows about one possible path.</summary>
    Public Structure PathResult
        ''' <summary>Openness 0..1 around the path's MUF.</summary>
        Public Open As Double
        ''' <summary>Received level above S9, dB, antenna gain included.</summary>
        Public LevelDb As Double
        Public Hops As Integer
        Public Km As Double
        Public MufMHz As Double
        ''' <summary>Total frequency-dependent D-layer absorption along the path, dB.
        ''' Polar penalty not included.</summary>
        Public AbsorptionDb As Double
        Public PolarDb As Double
        Public NearMuf As Boolean
        Public GreyLine As Boolean

        ''' <summary>The <see cref="LevelDb"/> in S-units.</summary>
        Public ReadOnly Property SUnits As Double
            Get
                Return SUnitsFor(LevelDb)
            End Get
        End Property
    End Structure

    ''' <summary>Evaluate the path for one band between two positions.</summary>
    Public Shared Function Evaluate(band As ClassArenaBandPlan.BandEntry,
                                    utc As Date, uLat As Double, uLon As Double,
                                    sLat As Double, sLon As Double,
                                    sfi As Double, kp As Double) As PathResult
        ' band.Meters must be a key of AntennaDb, HopLossDb and PolarK; any other key throws
        ' KeyNotFoundException further down.
        Dim hz As Double = band.CenterMHz

        Dim u As Double() = UnitVec(uLat, uLon)
        Dim s As Double() = UnitVec(sLat, sLon)
        Dim km As Double = AngleDeg(u, s) * KmPerDeg
        ' Example: 9000 km gives 3 hops of 3000 km. A 0 km path still counts as 1 hop.
        Dim hops As Integer = Math.Max(1, CInt(Math.Ceiling(km / 3800)))
        ' Example: hopKm 3000 gives deltaF2 of about 3.12. From 3500 km on it is capped at 3.4.
        Dim hopKm As Double = km / hops

        ' Longer hops meet the layer at a lower angle and so carry a higher MUF.
        Dim deltaF2 As Double = 1 + 2.4 * (Math.Min(1, hopKm / 3500)) ^ 0.8
        ' A single hop uses the mid-path foF2; longer paths the weaker of the two
        ' control points half a hop in from each end.
        Dim mufFrequency As Double
        If km <= 3800 Then
            mufFrequency = FoF2(Slerp(u, s, 0.5), utc, sfi) * deltaF2
        Else
            ' 1900 km is half of a 3800 km hop. Here km exceeds 3800, so l stays below 0.5.
            Dim l As Double = 1900 / km
            mufFrequency = Math.Min(FoF2(Slerp(u, s, l), utc, sfi),
                                    FoF2(Slerp(u, s, 1 - l), utc, sfi)) * deltaF2
        End If
        ' Above 1 means the band is past the MUF. NearMuf is set above 0.85.
        Dim ratio As Double = hz / mufFrequency
        ' This is a logistic in MUF/frequency: 0.5 at the MUF, about 0.73 when the MUF is 8% above
        ' the band, about 0.27 when it is 8% below.
        Dim open As Double = 1.0 / (1.0 + Math.Exp(-(mufFrequency / hz - 1.0) / 0.08))

        Dim mufLoss As Double = MufLossDb(ratio, km)

        ' Frequency-dependent D-layer absorption, scaled with solar flux.
        Dim secant As Double = DLayerSecant(hopKm)
        ' This is 1.0 at SFI 120 and 0.8 at SFI 70.
        Dim dayScale As Double = (1 + 0.005 * (sfi - 70)) / 1.25
        ' The frequency term is 1 at 3.53 MHz and about 0.097 at 14.03 MHz.
        Dim absorb As Double = 25 * dayScale * (secant / 3.5) _
            * (4.73 * 4.73) / ((hz + 1.2) * (hz + 1.2))
        ' Each end crosses the D-layer once. Each ground reflection in the loop crosses it twice,
        ' down and up. A single hop has no reflections and skips the loop.
        Dim absorbDb As Double = absorb * (DLayer(u, utc) + DLayer(s, utc))
        For j = 1 To hops - 1
            absorbDb += 2 * absorb * DLayer(Slerp(u, s, j / hops), utc)
        Next
        ' A flat per-hop cost on top.
        absorbDb += hops * 18.0 / ((hz + 1.2) * (hz + 1.2))

        ' Polar penalty: the highest geomagnetic latitude reached along the path.
        Dim maxGeom As Double = 0.0
        ' 25 samples, both ends included.
        For k = 0 To 24
            maxGeom = Math.Max(maxGeom, Math.Abs(GeomagLat(Slerp(u, s, k / 24))))
        Next
        ' Example: 20 m, a peak geomagnetic latitude of 70 and kp 3 give 4 * 1 * 2 = 8 dB.
        Dim polarDb As Double = PolarK(band.Meters) * Math.Max(0, maxGeom - 60) / 10 _
            * (1 + kp / 3)

        ' Grey line: one end at dawn or dusk while the other is in darkness.
        Dim greyDb As Double = 0.0
        Dim g As Double
        ' Only 160, 80 and 40 m have an entry. Every other band gets no grey-line bonus.
        If GreyLineDb.TryGetValue(band.Meters, g) Then
            Dim elU As Double = ClassSolarPosition.ElevationDeg(uLat, uLon, utc)
            Dim elS As Double = ClassSolarPosition.ElevationDeg(sLat, sLon, utc)
            ' The twilight end must have its sun between -6 and +2 degrees. The other end's sun
            ' must be below the horizon.
            If (elU >= -6 AndAlso elU <= 2 AndAlso elS < 0) OrElse
                    (elS >= -6 AndAlso elS <= 2 AndAlso elU < 0) Then
                greyDb = g
            End If
        End If

        ' Spreading loss, flat below 400 km.
        Dim levelDb As Double = 20 + AntennaDb(band.Meters) _
            - 20 * Math.Log10(Math.Max(km, 400) / 1000) _
            - absorbDb - HopLossDb(band.Meters) * (hops - 1) - mufLoss - polarDb + greyDb

        ' Example: 20 m over 1000 km with no losses ends at +20 dB. The 400 km floor caps the
        ' spreading gain at about +28 dB.
        Dim r As New PathResult
        r.Open = open
        r.LevelDb = levelDb
        r.Hops = hops
        r.Km = km
        r.MufMHz = mufFrequency
        r.AbsorptionDb = absorbDb
        r.PolarDb = polarDb
        r.NearMuf = (ratio > 0.85)
        r.GreyLine = (greyDb > 0)
        Return r
    End Function

    ''' <summary>The loss near and past the MUF, dB: 25 dB at the MUF, capped at
    ''' <see cref="ScatterDropDb"/> on short paths.</summary>
    Friend Shared Function MufLossDb(x As Double, km As Double) As Double
        ' The pieces join up: 25 dB at a ratio of 1.0 and 43 dB at 1.3. The 90 dB cap is reached
        ' near 1.69.
        If x <= 0.8 Then Return 0.0
        ' Short paths past the MUF go to scatter.
        If km < ScatterMaxKm Then
            ' This reaches the 40 dB cap at a ratio of about 1.05.
            Return Math.Min(ScatterDropDb, 25 * ((x - 0.8) / 0.2) ^ 2)
        End If
        If x <= 1 Then Return 25 * ((x - 0.8) / 0.2) ^ 2
        If x <= 1.3 Then Return 25 + 60 * (x - 1)
        Return Math.Min(90.0, 43 + 120 * (x - 1.3))
    End Function

    ''' <summary>Extra loss for a short path on a band that is mostly closed.</summary>
    Public Shared Function ClosedShortPathDb(path As PathResult) As Double
        If path.Open >= 0.5 OrElse path.Km >= ScatterMaxKm Then Return 0.0
        ' Open 0 costs 30 dB, falling linearly to 0 at Open 0.5.
        Return (0.5 - path.Open) * 60
    End Function

    ''' <summary>dB-above-S9 to S-units (6 dB an S point below S9).</summary>
    Public Shared Function SUnitsFor(levelDb As Double) As Double
        ' Example: -12 dB gives S7. Above S9 each dB adds one unit, capped at 29.
        If levelDb < 0 Then Return 9 + levelDb / 6
        Return 9 + Math.Min(20.0, levelDb)
    End Function

    ''' <summary>S-units to dB-above-S9.</summary>
    Public Shared Function LevelDbFor(sUnits As Double) As Double
        ' Inverse of SUnitsFor up to its cap: S7 gives -12 dB.
        If sUnits < 9 Then Return (sUnits - 9) * 6
        Return sUnits - 9
    End Function

    ''' <summary>dB-above-S9 to the simulator's amplitude scale.</summary>
    Public Shared Function AmplitudeFor(levelDb As Double) As Double
        ' SUnitsFor goes negative below -54 dB, hence the clamp at 0.
        Return ClassQsoContentGenerator.AmplitudeForSUnits(Math.Max(0, SUnitsFor(levelDb)))
    End Function

    ''' <summary>Arena's VHF/UHF level, dB above S9: full level out to
    ''' <see cref="VhfNearKm"/>, falling to <see cref="VhfFloorDb"/> at
    ''' <see cref="VhfReachKm"/>; <paramref name="stationDb"/> shifts it.</summary>
    Public Shared Function VhfLevelDb(km As Double, stationDb As Double) As Double
        ' Example: 525 km gives norm 0.5 and -13 dB. Anything within 50 km gives norm 0.
        Dim norm As Double = Math.Max(0, Math.Min(VhfReachKm, km) - VhfNearKm) / (VhfReachKm - VhfNearKm)
        ' The result stays within -26..0 dB whatever stationDb is.
        Return Math.Max(VhfFloorDb, Math.Min(0, VhfFloorDb * norm + stationDb))
    End Function

    ''' <summary>A smooth 'heard' factor 0..1.</summary>
    Public Shared Function Heard(path As PathResult, noiseSUnits As Double,
                                 Optional stationDb As Double = 0) As Double
        ' The factor is 1 when the signal in S-units is at or above the noise and 0 one S-unit
        ' below it, linear between, then scaled by Open.
        Return path.Open * Math.Max(0, Math.Min(1, 1 + (SUnitsFor(path.LevelDb + stationDb) - noiseSUnits)))
    End Function

    ''' <summary>The noise floor, S-units, at the position. A high band that is
    ''' closed (<paramref name="openness"/> below 0.05) gets
    ''' <see cref="ClosedBandNoiseSUnits"/>.</summary>
    Public Shared Function NoiseSUnits(band As ClassArenaBandPlan.BandEntry,
                                       utc As Date, uLat As Double, uLon As Double,
                                       Optional openness As Double = 1) As Double
        ' The lookup runs before the closed-band shortcut, so band.Meters must be a NoiseTable key
        ' even when that shortcut applies.
        Dim n As (Tropics As Double, Europe As Double, Summer As Double) = NoiseTable(band.Meters)
        If band.Meters <= 17 AndAlso openness < 0.05 Then Return ClosedBandNoiseSUnits
        Dim nightFactor As Double = NightShare(uLat, uLon, utc)
        Dim summer As Double = Summerness(uLat, utc)
        ' Tropics is the full-daylight value here. Europe and Summer are the winter and summer
        ' night values.
        Dim night As Double = n.Europe + (n.Summer - n.Europe) * summer
        Return n.Tropics + (night - n.Tropics) * nightFactor
    End Function

    ''' <summary>The impulse-noise (QRN) scale at the band and the instant,
    ''' by night share and season.</summary>
    Public Shared Function QrnScale(band As ClassArenaBandPlan.BandEntry,
                                    utc As Date, uLat As Double, uLon As Double) As Double
        Dim n As (Tropics As Double, Europe As Double, Summer As Double, Winter As Double) = QrnTable(band.Meters)
        Dim nightFactor As Double = NightShare(uLat, uLon, utc)
        Dim summer As Double = Summerness(uLat, utc)
        ' In winter the scale runs from Winter by day to Summer by night. In summer it runs from
        ' Europe by day to Tropics by night.
        Dim winterScale As Double = n.Winter + (n.Summer - n.Winter) * nightFactor
        Dim summerScale As Double = n.Europe + (n.Tropics - n.Europe) * nightFactor
        Return winterScale + (summerScale - winterScale) * summer
    End Function

    ''' <summary>QRM level 0..1 from the band's openness.</summary>
    Public Shared Function QrmLevelFor(openness As Double) As Single
        ' NaN would pass through Math.Max and Math.Min, so it is caught first.
        If Double.IsNaN(openness) Then Return 0.0F
        Return CType(Math.Max(0, Math.Min(1, openness)), Single)
    End Function

    ''' <summary>The band-noise bed gain for a floor of <paramref name="sUnits"/>
    ''' S-units: unity at S1, 6 dB louder per S-unit.</summary>
    Public Shared Function BedGainFor(sUnits As Double) As Single
        ' Example: S1 gives 1.0 and S7 about 2.0.
        Return CSng(Math.Pow(10, (sUnits - 1) / 20))
    End Function

    ' 0 in daylight to 1 once the sun is 6 degrees below the horizon.
    Private Shared Function NightShare(lat As Double, lon As Double, utc As Date) As Double
        Dim el As Double = ClassSolarPosition.ElevationDeg(lat, lon, utc)
        ' Example: -3 degrees gives 0.5.
        Return Math.Max(0, Math.Min(1, -el / 6))
    End Function

    ' 1 at midsummer, 0 in winter; opposite in the southern hemisphere.
    Private Shared Function Summerness(lat As Double, utc As Date) As Double
        ' Peaks on day 172. x exceeds 0.3 only within about 73 days of that day, so most of the
        ' year scores 0. Latitude 0 counts as northern.
        Dim x As Double = Math.Cos(2 * Math.PI * (utc.DayOfYear - 172) / 365) * If(lat < 0, -1, 1)
        Return Math.Max(0, Math.Min(1, (x - 0.3) / 0.7))
    End Function

    ''' <summary>Relative activity 0..1 by local solar hour.
    ''' <paramref name="contestOrPileUp"/> keeps activity high around the clock.</summary>
    Public Shared Function Activity(localSolarHour As Double, contestOrPileUp As Boolean) As Double
        ' Mod keeps the dividend's sign, so a negative hour leaves h negative. 24.5 maps to 0.
        Dim h As Integer = CInt(Math.Floor(localSolarHour)) Mod 24
        If contestOrPileUp Then
            ' In a contest only hours 1 to 5 drop, to 0.6.
            Return If(h >= 1 AndAlso h <= 5, 0.6, 1.0)
        End If
        If h <= 5 Then Return 0.15
        If h <= 8 Then Return 0.4
        If h <= 16 Then Return 0.6
        If h <= 22 Then Return 1.0
        Return 0.5 ' 23
    End Function

    ''' <summary>The share of a station's work per band (sums to 1): the band's
    ''' everyday use, gated by this hour's ionisation and absorption.</summary>
    Public Shared Function BandShares(lat As Double, lon As Double,
                                      utc As Date, sfi As Double) As Double()
        Dim bands As IReadOnlyList(Of ClassArenaBandPlan.BandEntry) = ClassArenaBandPlan.Bands
        Dim u As Double() = UnitVec(lat, lon)
        ' 3.4 is the same factor deltaF2 reaches on hops of 3500 km or more.
        Dim mufPeak As Double = FoF2(u, utc, sfi) * 3.4, d As Double = DLayer(u, utc)
        Dim w As Double() = New Double(bands.Count - 1) {}, sum As Double = 0.0
        For i = 0 To bands.Count - 1
            Dim a As Double = bands(i).CenterMHz
            Dim open As Double = 1.0 / (1.0 + Math.Exp(-(mufPeak / a - 1.0) / 0.1))
            ' A full D-layer at 3.53 MHz leaves exp(-6), about 0.0025.
            Dim gray As Double = Math.Exp(-d * 6 * (4.73 / (a + 1.2)) ^ 3)
            ' The square-root term is 1 at 14.03 MHz and favours higher bands.
            w(i) = bands(i).EverydayUse * open * gray * Math.Sqrt(a / 14.03)
            sum += w(i)
        Next
        ' All-zero weights are returned as they are, so the shares then sum to 0, not 1.
        If sum > 0 Then
            For i = 0 To w.Length - 1
                w(i) /= sum
            Next
        End If
        Return w
    End Function

    Private Shared Function FoF2(p As Double(), utc As Date, sfi As Double) As Double
        ' The clamp keeps rounding in the unit vector from making Asin return NaN.
        Dim lat As Double = Math.Asin(Math.Max(-1, Math.Min(1, p(2)))) * 180 / Math.PI
        Dim lon As Double = Math.Atan2(p(1), p(0)) * 180 / Math.PI
        ' Positive in local summer from latitude 30 poleward, and scaled down toward the equator.
        Dim sea As Double = Math.Cos(2 * Math.PI * (utc.DayOfYear - 172) / 365) _
                               * Math.Max(-1, Math.Min(1, lat / 30))
        ' Daytime ceiling and night floor, both rising with solar flux.
        Dim capDeg As Double = (4.0 + 0.045 * sfi) * (1 - 0.1 * sea)
        Dim flrDeg As Double = (2.0 + 0.015 * sfi) * (1 + 0.15 * sea)
        ' Example: SFI 100 with sea 0 gives 8.5 MHz by full day and 3.5 MHz at night.
        Dim f2 As Double = flrDeg + (capDeg - flrDeg) * Ionisation(lat, lon, utc)
        Dim geomLat As Double = Math.Abs(GeomagLat(p))
        ' Geomagnetic latitude from 60 to 75 cuts foF2 by up to 25%.
        Return f2 * (1 - 0.25 * Math.Max(0, Math.Min(1, (geomLat - 60) / 15)))
    End Function

    ' Ionisation 0..1 from the sun's elevation over the past six hours,
    ' decaying after sunset.
    Private Shared Function Ionisation(lat As Double, lon As Double, utc As Date) As Double
        Dim best As Double = 0.0
        ' 13 samples, every 30 minutes back to 6 hours, each weighted by exp(-tau/3).
        For k = 0 To 12
            Dim tau As Double = 0.5 * k
            Dim el As Double = ClassSolarPosition.ElevationDeg(lat, lon, utc.AddHours(-tau))
            ' This is 0 at -8 degrees elevation and 1 from 30 degrees up.
            Dim x As Double = Math.Max(0, Math.Min(1,
                Math.Sin((el + 8) * Math.PI / 180) / Math.Sin(38 * Math.PI / 180)))
            ' Example: full sun 3 hours ago and none now gives exp(-1), about 0.37.
            best = Math.Max(best, x ^ 0.5 * Math.Exp(-tau / 3))
        Next
        Return best
    End Function

    Private Shared Function DLayer(p As Double(), utc As Date) As Double
        Dim lat As Double = Math.Asin(Math.Max(-1, Math.Min(1, p(2)))) * 180 / Math.PI
        Dim lon As Double = Math.Atan2(p(1), p(0)) * 180 / Math.PI
        Dim best As Double = 0.0
        ' 7 samples over 3 hours with a 1-hour decay, so the D-layer fades much faster than the F2
        ' ionisation.
        For k = 0 To 6
            Dim tau As Double = 0.5 * k
            Dim el As Double = ClassSolarPosition.ElevationDeg(lat, lon, utc.AddHours(-tau))
            ' This is 0 at -3 degrees or below and reaches 1 only at 87 degrees.
            Dim x As Double = Math.Max(0, Math.Sin((el + 3) * Math.PI / 180)) ^ 0.5
            best = Math.Max(best, x * Math.Exp(-tau / 1.0))
        Next
        Return best
    End Function

    ''' <summary>Secant of the ray's angle through the D-layer for one hop
    ''' (reflection at 300 km, D-layer at 80 km, take-off angle at least 3 degrees).</summary>
    Private Shared Function DLayerSecant(hopKm As Double) As Double
        ' 12742 km is twice the earth radius of 6371 km, so d is half the hop's central angle in
        ' radians.
        Dim d As Double = hopKm / 12742
        ' 6671 km is the 300 km reflection height. th is the take-off elevation, floored at 3
        ' degrees.
        Dim th As Double = Math.Max(3 * Math.PI / 180, Math.Atan2(Math.Cos(d) - 6371.0 / 6671.0, Math.Sin(d)))
        ' 6451 km is the 80 km D-layer height. hopE is the sine of the ray's angle from vertical
        ' there.
        Dim hopE As Double = 6371 * Math.Cos(th) / 6451
        ' The floor keeps the secant at most 100. A zero-length hop gives 1.
        Return 1 / Math.Sqrt(Math.Max(0.0001, 1 - hopE * hopE))
    End Function

    Private Shared Function GeomagLat(p As Double()) As Double
        ' The poles are antipodal, so the nearer one is at most 90 degrees away and the result
        ' stays in 0..90.
        Return 90 - Math.Min(AngleDeg(p, NorthPole), AngleDeg(p, SouthPole))
    End Function

    Private Shared Function UnitVec(latDeg As Double, lonDeg As Double) As Double()
        Dim la As Double = latDeg * Math.PI / 180, lo As Double = lonDeg * Math.PI / 180
        ' x points to longitude 0 and z to the north pole.
        Return {Math.Cos(la) * Math.Cos(lo), Math.Cos(la) * Math.Sin(lo), Math.Sin(la)}
    End Function

    Private Shared Function AngleDeg(a As Double(), b As Double()) As Double
        Dim d As Double = a(0) * b(0) + a(1) * b(1) + a(2) * b(2)
        ' The clamp keeps rounding from making Acos return NaN.
        Return Math.Acos(Math.Max(-1, Math.Min(1, d))) * 180 / Math.PI
    End Function

    Private Shared Function Slerp(a As Double(), b As Double(), t As Double) As Double()
        Dim ang As Double = AngleDeg(a, b) * Math.PI / 180
        ' Coincident points return a itself and ignore t.
        If ang < 0.000000001 Then Return a
        Dim sn As Double = Math.Sin(ang)
        Dim wa As Double = Math.Sin((1 - t) * ang) / sn, wb As Double = Math.Sin(t * ang) / sn
        Return {wa * a(0) + wb * b(0), wa * a(1) + wb * b(1), wa * a(2) + wb * b(2)}
    End Function
End Class
End Namespace
