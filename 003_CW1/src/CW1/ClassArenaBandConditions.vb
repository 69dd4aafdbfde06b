Namespace CW1
Public NotInheritable Class ClassArenaBandConditions

    Private Shared _mix As IReadOnlyList(Of MixKey)
    Private Shared ReadOnly _mixLock As New Object()
    ''' <summary>
    ''' Keys are trimmed callsigns compared case-insensitively. Unlocated results are cached too,
    ''' and entries are never removed.
    ''' </summary>
    Private Shared ReadOnly _locateCache As New Concurrent.ConcurrentDictionary(Of String, (Known As Boolean, Key As String, Lat As Double, Lon As Double))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>One location cell of the station mix, weighted by its share of the located calls.</summary>
    Public NotInheritable Class MixKey
        Public ReadOnly Property Key As String
        Public ReadOnly Property LatDeg As Double
        Public ReadOnly Property LonDeg As Double
        Public ReadOnly Property Weight As Double
        Friend Sub New(key As String, lat As Double, lon As Double, weight As Double)
            Me.Key = key : Me.LatDeg = lat : Me.LonDeg = lon : Me.Weight = weight
        End Sub
    End Class

    ''' <summary>Rolls a station's signal level in dB: a flat weak range for portable
    ''' stations, otherwise a split into loud, mid, weak and faint groups.</summary>
    Public Shared Function RollStationDb(rnd As Random, weakPile As Boolean, Optional portable As Boolean = False) As Double

        If portable Then
            ' Portable stations always land in the faint range, -12..-4 dB.
            Return -12.0 + 8 * rnd.NextDouble()
        End If

        Dim u = rnd.NextDouble()
        Dim pSplat As Double = If(weakPile, 0.1, 0.2)
        Dim pMid As Double = If(weakPile, 0.35, 0.55)
        Dim pWeak As Double = If(weakPile, 0.65, 0.8)

        ' Loud is 8..15 dB, mid 2..8, weak -4..2, faint -12..-4. A weak pile splits 10/25/30/35
        ' percent, otherwise 20/35/25/20.
        If u < pSplat Then Return 8.0 + 7 * rnd.NextDouble()
        If u < pMid Then Return 2.0 + 6 * rnd.NextDouble()
        If u < pWeak Then Return -4.0 + 6 * rnd.NextDouble()
        Return -12.0 + 8 * rnd.NextDouble()
    End Function

    Public Shared ReadOnly Property StationMix As IReadOnlyList(Of MixKey)
        Get
            SyncLock _mixLock
                ' The mix is built once from the callsigns seen at first use. Later changes to
                ' that list are not picked up.
                If _mix Is Nothing Then _mix = BuildMix(ClassQsoContentGenerator.Instance.Callsigns)
                Return _mix
            End SyncLock
        End Get
    End Property

    ''' <summary>Pure aggregation: every located callsign becomes a MixKey cell with
    ''' its weight (n / located-total). Unlocatable calls are dropped.</summary>
    Friend Shared Function BuildMix(calls As IEnumerable(Of String)) As IReadOnlyList(Of MixKey)

        Dim cells As New Dictionary(Of String, (Lat As Double, Lon As Double, Count As Integer))
        Dim located As Integer = 0
        For Each c In calls
            Dim p = Locate(c)
            If Not p.Known Then Continue For
            Dim cur As (Lat As Double, Lon As Double, Count As Integer) = Nothing
            If cells.TryGetValue(p.Key, cur) Then
                cells(p.Key) = (cur.Lat, cur.Lon, cur.Count + 1)
            Else
                cells(p.Key) = (p.Lat, p.Lon, 1)
            End If
            located += 1
        Next

        Dim l As New List(Of MixKey)
        For Each kv In cells
            ' Weights sum to 1. Example: 3 of 10 located calls in one cell give 0.3. Max guards
            ' the division when nothing is located.
            l.Add(New MixKey(kv.Key, kv.Value.Lat, kv.Value.Lon, kv.Value.Count / Math.Max(1, located)))
        Next
        Return l
    End Function

    ''' <summary>The centre of each US call district, by its digit.</summary>
    Private Shared ReadOnly UsDistricts As New Dictionary(Of Char, (Lat As Double, Lon As Double)) From {
        {"1"c, (43.0, -71.5)}, {"2"c, (41.5, -74.5)}, {"3"c, (40.0, -77.0)}, {"4"c, (33.5, -84.0)},
        {"5"c, (32.5, -97.5)}, {"6"c, (37.0, -120.0)}, {"7"c, (44.0, -114.0)}, {"8"c, (40.5, -82.5)},
        {"9"c, (41.5, -88.0)}, {"0"c, (41.0, -98.0)}}

    Public Shared Function Locate(callsign As String) As (Known As Boolean, Key As String, Lat As Double, Lon As Double)
        If String.IsNullOrWhiteSpace(callsign) Then Return (False, "", 0, 0)
        Return _locateCache.GetOrAdd(callsign.Trim(),
            Function(c)
                Dim m = ClassCtyDat.Instance.Resolve(c)
                If m Is Nothing OrElse Not m.HasLocation Then Return (False, "", 0.0, 0.0)
                Dim lat = m.LatDeg, lon = m.LonDeg
                ' The USA spans a continent: its call district (W6 California, W1 New England ...)
                ' places a call better than the country's centre.
                Dim area = Text.RegularExpressions.Regex.Match(If(m.HomeCall, ""), "^[AKNW][A-Z]?(\d)")
                Dim district As (Lat As Double, Lon As Double) = Nothing
                If m.DxccPrefix = "K" AndAlso area.Success AndAlso UsDistricts.TryGetValue(area.Groups(1).Value(0), district) Then
                    lat = district.Lat
                    lon = district.Lon
                End If
                ' The key rounds to 0.01 degrees, so nearby calls share one cell. That cell keeps
                ' the coordinates of the first call seen.
                Return (True, $"{lat:0.00},{lon:0.00}", lat, lon)
            End Function)
    End Function

    Public ReadOnly Property UserLat As Double
    Public ReadOnly Property UserLon As Double
    Public ReadOnly Property Clock As ClassArenaClock
    Public ReadOnly Property Sun As ClassArenaSolarService.SunState
    Public ReadOnly Property ContestOrPileUp As Boolean

    ''' <summary>The liveliness at which a band reaches full occupancy. Below it the
    ''' fill scales down linearly to nothing.</summary>
    Public Const FullBandLiveliness As Double = 0.18

    ''' <summary>A band's fill from its liveliness, clamped to 0..1.</summary>
    Public Shared Function FillFor(liveliness As Double) As Double
        ' Example: liveliness 0.09 gives 0.5. Any value of 0.18 or more gives 1, and negative
        ' values give 0.
        Return Math.Min(1.0, Math.Max(0.0, liveliness / FullBandLiveliness))
    End Function

    ''' <summary>Path results per {station cell, band, bucket}.</summary>
    Private ReadOnly _paths As New Concurrent.ConcurrentDictionary(Of (String, Integer, Long), ClassArenaPropagation.PathResult)

    ''' <summary>Per-band shares per {station cell, bucket}.</summary>
    Private ReadOnly _shares As New Concurrent.ConcurrentDictionary(Of (String, Long), Double())
    ''' <summary>
    ''' The first call never matches this value, so it always prunes.
    ''' </summary>
    Private _prunedForBucket As Long = Long.MinValue

    ''' <summary>Per-band statistics per bucket: level, activity, the best one-hop
    ''' level (or Nothing if none) and the noise level in S-units.</summary>
    Private ReadOnly _bandStats As New Concurrent.ConcurrentDictionary(Of (Integer, Long), (Level As Double, Activity As Double, OneHopDb As Double?, NoiseS As Double))

    Private Function ShareAt(band As ClassArenaBandPlan.BandEntry, key As String, lat As Double, lon As Double, bucket As Long) As Double
        Dim shares = _shares.GetOrAdd((key, bucket), Function(k) ClassArenaPropagation.BandShares(lat, lon, BucketTime(bucket), Sun.Sfi))
        Dim bands = ClassArenaBandPlan.Bands
        For i = 0 To bands.Count - 1
            ' Bands are matched by reference, and shares lines up index for index with Bands. A
            ' band entry that is not the same instance from ClassArenaBandPlan.Bands gets 0.
            If bands(i) Is band Then Return shares(i)
        Next
        Return 0.0
    End Function

    ''' <summary>Drops cached entries more than one bucket away from the given one,
    ''' at most once per bucket.</summary>
    Private Sub PruneBuckets(bucket As Long)
        ' Interlocked.Exchange returns the previous bucket, so only the first caller to see a new
        ' bucket prunes. Entries one bucket either side survive, so a clock near a boundary keeps
        ' its neighbours.
        If Threading.Interlocked.Exchange(_prunedForBucket, bucket) <> bucket Then
            For Each k In _paths.Keys
                If Math.Abs(k.Item3 - bucket) > 1 Then
                    Dim removedPath As ClassArenaPropagation.PathResult = Nothing
                    _paths.TryRemove(k, removedPath)
                End If
            Next
            For Each k In _shares.Keys
                If Math.Abs(k.Item2 - bucket) > 1 Then
                    Dim removedShares As Double() = Nothing
                    _shares.TryRemove(k, removedShares)
                End If
            Next
            For Each k In _bandStats.Keys
                If Math.Abs(k.Item2 - bucket) > 1 Then
                    Dim removedStats As (Level As Double, Activity As Double, OneHopDb As Double?, NoiseS As Double) = Nothing
                    _bandStats.TryRemove(k, removedStats)
                End If
            Next
        End If
    End Sub

    ''' <summary>The share of a band that a callsign's location holds in the current
    ''' bucket. Unlocated calls get a uniform 0.1.</summary>
    Public Function ShareFor(band As ClassArenaBandPlan.BandEntry, callsign As String) As Double
        Dim x = Locate(callsign)
        ' Through ShareFactor, this uniform 0.1 becomes 0.3.
        If Not x.Known Then Return 0.1
        Return ShareAt(band, x.Key, x.Lat, x.Lon, BucketOf(Clock.UtcNow))
    End Function

    ''' <summary>Maps a nominal share to the factor used for admission: three times
    ''' the share, saturating at 1.</summary>
    Public Shared Function ShareFactor(share As Double) As Double
        ' Example: share 0.2 gives 0.6. Shares of one third or more saturate at 1.
        Return Math.Min(1.0, share * 3)
    End Function

    Public Sub New(userLat As Double, userLon As Double, clock As ClassArenaClock, sun As ClassArenaSolarService.SunState, contestOrPileUp As Boolean)
        _UserLat = userLat
        _UserLon = userLon
        _Clock = clock
        _Sun = sun
        _ContestOrPileUp = contestOrPileUp
    End Sub

    ''' <summary>The conditions for a sun state and a clock at the user's point.</summary>
    Public Shared Function FromState(sun As ClassArenaSolarService.SunState, clock As ClassArenaClock, userLat As Double, userLon As Double, contestOrPileUp As Boolean) As ClassArenaBandConditions
        Return New ClassArenaBandConditions(userLat, userLon, clock, sun, contestOrPileUp)
    End Function

    ''' <summary>The user's position: from a typed locator if valid, else from the
    ''' callsign's location.</summary>
    Public Shared Function UserPoint(myCall As String, myLocator As String, locatorTyped As Boolean) As (Known As Boolean, Lat As Double, Lon As Double, Locator As String, Source As String)
        Dim lat As Double, lon As Double
        If locatorTyped AndAlso ClassMaidenhead.TryToLatLon(myLocator, lat, lon) Then
            Return (True, lat, lon, myLocator.Trim().ToUpperInvariant(), "TYPED")
        End If
        Dim p = Locate(myCall)
        If p.Known Then
            ' Only the first four locator characters are kept when the position comes from the
            ' callsign.
            Return (True, p.Lat, p.Lon, ClassMaidenhead.FromLatLon(p.Lat, p.Lon).Substring(0, 4), String.Format("FROM {0}", If(myCall, "").Trim().ToUpperInvariant()))
        End If
        Return (False, 0.0, 0.0, "", "UNKNOWN")
    End Function

    ''' <summary>The five-minute bucket of a UTC time.</summary>
    Public Shared Function BucketOf(utc As Date) As Long
        ' Integer division of non-negative ticks floors. Example: 00:07 falls in the 00:05 to
        ' 00:10 bucket.
        Return utc.Ticks \ TimeSpan.FromMinutes(5).Ticks
    End Function
    ''' <summary>UTC center of a bucket.</summary>
    Private Shared Function BucketTime(bucket As Long) As Date
        ' Example: the 00:05 bucket is evaluated at 00:07:30 UTC.
        Return New Date(bucket * TimeSpan.FromMinutes(5).Ticks + TimeSpan.FromMinutes(2.5).Ticks, DateTimeKind.Utc)
    End Function

    Public Function PathTo(band As ClassArenaBandPlan.BandEntry, key As String, lat As Double, lon As Double) As ClassArenaPropagation.PathResult
        ' PathTo does not prune. Only BandStats does.
        Dim b = BucketOf(Clock.UtcNow)
        Return _paths.GetOrAdd((key, band.Meters, b), Function(k) ClassArenaPropagation.Evaluate(band, BucketTime(b), UserLat, UserLon, lat, lon, Sun.Sfi, Sun.Kp))
    End Function

    ''' <summary>(Level, Activity, one-hop level, noise S-level), computed once per band
    ''' per bucket, then shared.</summary>
    Public Function BandStats(band As ClassArenaBandPlan.BandEntry) As (Level As Double, Activity As Double, OneHopDb As Double?, NoiseS As Double)
        Dim b = BucketOf(Clock.UtcNow)
        PruneBuckets(b)
        ' A ConcurrentDictionary factory may run more than once under contention, but only one
        ' result is stored.
        Return _bandStats.GetOrAdd((band.Meters, b), Function(k) ComputeBandStats(band, b))
    End Function

    Private Function ComputeBandStats(band As ClassArenaBandPlan.BandEntry, bucket As Long) As (Level As Double, Activity As Double, OneHopDb As Double?, NoiseS As Double)
        Dim t = BucketTime(bucket)
        Dim noiseS = ClassArenaPropagation.NoiseSUnits(band, t, UserLat, UserLon, 1.0)
        Dim oneHopDb = BestOneHopDb(band, t)
        Dim w As Double = 0, acc As Double = 0, act As Double = 0
        For Each s In StationMix
            ' This uses the same key as PathTo, so later per-call lookups reuse these results.
            Dim p = _paths.GetOrAdd((s.Key, band.Meters, bucket),
                Function(x) ClassArenaPropagation.Evaluate(band, t, UserLat, UserLon, s.LatDeg, s.LonDeg, Sun.Sfi, Sun.Kp))
            ' Level uses the plain heard value, while activity below uses the scatter-lifted one.
            Dim h = ClassArenaPropagation.Heard(p, noiseS, 0.0)
            w += s.Weight : acc += s.Weight * h
            act += s.Weight * HeardWithScatter(p, oneHopDb, noiseS, 0.0) *
                   ClassArenaPropagation.Activity(ClassSolarPosition.LocalSolarHour(s.LonDeg, t), ContestOrPileUp) *
                   ShareAt(band, s.Key, s.LatDeg, s.LonDeg, bucket)
        Next
        Dim level = If(w > 0, acc / w, 0.0)
        Dim activity = If(w > 0, act / w, 0.0)
        ' Stations were judged against the noise at level 1.0. The noise is then recomputed from
        ' the band's own level, and only that value is returned.
        noiseS = ClassArenaPropagation.NoiseSUnits(band, t, UserLat, UserLon, level)
        Return (level, activity, oneHopDb, noiseS)
    End Function

    ''' <summary>Heard probability of a path, lifted by one-hop scatter on a closed
    ''' short path when the scatter level beats the direct level.</summary>
    Friend Shared Function HeardWithScatter(p As ClassArenaPropagation.PathResult, oneHopDb As Double?, noise As Double, Optional stationDb As Double = 0) As Double
        Dim heard = ClassArenaPropagation.Heard(p, noise, stationDb)
        ' LevelAtUser tests the same conditions (closed below 0.5, under 2500 km, a one-hop level
        ' present, and 40 dB below it), so change both together.
        If p.Open >= 0.5 OrElse p.Km >= 2500 OrElse Not oneHopDb.HasValue Then Return heard
        Dim directDb = p.LevelDb - ClassArenaPropagation.ClosedShortPathDb(p)
        Dim scatterDb = oneHopDb.Value - 40
        If scatterDb <= directDb Then Return heard
        ' A scatter signal at the noise S-level gives 1, and one S-unit below noise gives 0. The
        ' result never lowers the plain heard value.
        Return Math.Max(heard, Math.Max(0.0, Math.Min(1.0, 1.0 + (ClassArenaPropagation.SUnitsFor(scatterDb + stationDb) - noise))))
    End Function

    ''' <summary>The loudest open one-hop level around the user, probed at three
    ''' distances and eight bearings; Nothing if no such path is open.</summary>
    Private Function BestOneHopDb(band As ClassArenaBandPlan.BandEntry, t As Date) As Double?
        Dim best As Double? = Nothing
        ' Three distances by eight bearings makes 24 uncached Evaluate calls per band per bucket.
        Dim km2s = {1600.0, 2400.0, 3300.0}
        For Each km In km2s
            For bearing = 0 To 315 Step 45
                Dim lat As Double, lon As Double
                ClassMaidenhead.DestinationPoint(UserLat, UserLon, km, bearing, lat, lon)
                Dim p = ClassArenaPropagation.Evaluate(band, t, UserLat, UserLon, lat, lon, Sun.Sfi, Sun.Kp)
                ' This test is strictly above 0.5, while the scatter checks treat 0.5 as open.
                If p.Open > 0.5 AndAlso p.Hops = 1 Then
                    If Not best.HasValue OrElse p.LevelDb > best.Value Then best = p.LevelDb
                End If
            Next
        Next
        Return best
    End Function

    ''' <summary>The level of a callsign's signal at the user, or Nothing if the call
    ''' cannot be located. A closed short path may be heard by scatter instead.</summary>
    Public Function LevelAtUser(band As ClassArenaBandPlan.BandEntry, callsign As String, Optional ByRef path As ClassArenaPropagation.PathResult = Nothing, Optional ByRef scatter As Boolean = False) As Double?
        scatter = False
        Dim x = Locate(callsign)
        If Not x.Known Then Return Nothing
        path = PathTo(band, x.Key, x.Lat, x.Lon)
        ' This is the direct level after the closed short-path penalty. It is returned unless
        ' scatter beats it.
        Dim directDb = path.LevelDb - ClassArenaPropagation.ClosedShortPathDb(path)
        Dim stats = BandStats(band)
        If path.Open < 0.5 AndAlso path.Km < 2500 AndAlso stats.OneHopDb.HasValue Then
            Dim scatterDb = stats.OneHopDb.Value - 40
            If scatterDb > directDb Then
                scatter = True : Return scatterDb
            End If
        End If
        Return directDb
    End Function

    ''' <summary>A station's admission to a band, 0..1: how well he is heard, how
    ''' likely he is active at his local hour, and the share of the band his location
    ''' holds.</summary>
    Public Function Acceptance(band As ClassArenaBandPlan.BandEntry, callsign As String) As Double
        Dim x = Locate(callsign)
        ' Unlocated calls get a small fixed admission instead of a computed one.
        If Not x.Known Then Return 0.05
        Dim p = PathTo(band, x.Key, x.Lat, x.Lon)
        Dim stats = BandStats(band)
        Dim e = ClassArenaContestEntrants.Find(callsign, Nothing)
        Dim level = HeardWithScatter(p, stats.OneHopDb, stats.NoiseS, ClassArenaContestEntrants.TypicalStationDb(e))
        Dim act = ClassArenaPropagation.Activity(ClassSolarPosition.LocalSolarHour(x.Lon, Clock.UtcNow), ContestOrPileUp)
        ' A tier>0 entrant is a known operator: if a real contest is on he is active regardless of the hour.
        If e IsNot Nothing AndAlso e.Tier > 0 AndAlso ContestOrPileUp Then act = Math.Max(act, 0.8)
        ' Heard, activity and the share factor each lie in 0..1, so their product does too.
        Return level * act * ShareFactor(ShareAt(band, x.Key, x.Lat, x.Lon, BucketOf(Clock.UtcNow)))
    End Function

    ''' <summary>The path between two callsigns, or Nothing if either cannot be located.</summary>
    Public Function PathBetween(band As ClassArenaBandPlan.BandEntry, callA As String, callB As String) As ClassArenaPropagation.PathResult?
        Dim a = Locate(callA) : Dim b = Locate(callB)
        If Not a.Known OrElse Not b.Known Then Return Nothing
        ' This uses the exact current time rather than the bucket centre and is not cached.
        Return ClassArenaPropagation.Evaluate(band, Clock.UtcNow, a.Lat, a.Lon, b.Lat, b.Lon, Sun.Sfi, Sun.Kp)
    End Function

    ''' <summary>The first allowed band, in preference order, whose activity is within
    ''' 90% of the busiest; 20 if none is allowed.</summary>
    Public Function BusiestBand(allowed As IEnumerable(Of Integer), contest As Boolean) As Integer
        Dim order = {20, 40, 80, 15, 10, 160, 30, 17, 12}
        Dim busy As New Dictionary(Of Integer, Double)
        For Each m In order
            If allowed.Contains(m) Then
                Dim bd = ClassArenaBandPlan.ByMeters(m)
                busy(m) = BandStats(bd).Activity
            End If
        Next
        ' With no allowed band in the order list, 20 is returned.
        If busy.Count = 0 Then Return 20
        Dim peak = busy.Values.Max()
        ' The pick depends on busy being walked in preference order. Example: 20 m at 0.50 and 40
        ' m at 0.54 give a cut of 0.486, so 20 wins. If every band is at 0, the first allowed band
        ' in the order wins.
        Return busy.First(Function(kv) kv.Value >= peak * 0.9).Key
    End Function


    ''' <summary>The weight of a station heard levelDb over the noise: 0 at the floor, near 1 once
    ''' it is well heard.</summary>
    Public Shared Function HeardAt(levelDb As Double) As Double
        Return 1.0 - Math.Exp(-Math.Max(0.0, levelDb) / 6.0)
    End Function

End Class
End Namespace
