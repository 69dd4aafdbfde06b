Namespace CW1
Partial Module TestDxArenaStationSet

    ''' <summary>
    ''' Every band runs at once on ONE session, with one StationSet on the master.
    ''' 20 m carries stations as BAND stations (its runners). The other bands carry
    ''' cluster-only CALLERS. Checks that the spots and the cluster reports cover
    ''' every band, and that 20 m's runners stay on the cluster after a change to 15 m.
    ''' </summary>
    Friend Async Function TestSpotsOfEveryBandAsync(check As Action(Of String, Boolean)) As Task
        Dim cqww = ClassContestDefinition.BuiltIns.Single(Function(c) c.Id = "cqww")
        Dim engine As New ClassContestArenaEngine(New QuietRouter)
        Dim cfg As ContestArenaSessionConfig = BandsConfig(cqww, 20, 14)
        Try
            engine.StartSession(cfg)
            Dim ss = engine.StationSet
            ' The cluster-fed bands fill in the BACKGROUND, long after StartSession
            ' returns. Wait for callers on 40 and 15 m before reading spots and counts.
            Await WaitForOtherBandsAsync(ss, 40, 15)
            Await Task.Delay(1500)
            Dim spots = engine.Spots.Spots
            ' A spot with BandMeters 0 belongs to the session's own band, here 20 m. Spots from
            ' the cluster-fed bands carry their band in meters.
            Dim sOther = spots.Where(Function(x) x.BandMeters > 0).ToList
            Dim s20 = spots.Where(Function(x) x.BandMeters = 0).ToList
            ' The check allows the other bands up to three fewer spots than their runners, and
            ' never more.
            Dim expected = (From b In cqww.Bands Where b <> 20).Sum(AddressOf RunnersOfBand)

            Dim cluster = ClassArenaClusterServer.ReportsFrom(engine, Nothing)
            ' Cluster reports carry a frequency rather than a band, so 15 m is picked by the band
            ' plan's range.
            Dim cluster15 = cluster.Where(Function(r) ClassArenaBandPlan.ByMeters(15).Contains(r.Hz)).ToList
            check($"Q5: the spots carry every band — {s20.Count} on 20 m (its band stations), {sOther.Count} on the other bands ({String.Join(", ", sOther.GroupBy(Function(x) x.BandMeters).Select(Function(g) $"{g.Key} M {g.Count}"))}), each inside its band; the cluster reports 15 m with S/N and speed (e.g. '{If(cluster15.Count > 0, ClassArenaClusterServer.FormatSkimmerLine("N0CALL-#", cluster15(0).Hz, cluster15(0).Callsign, cluster15(0).SnrDb, cluster15(0).Wpm, "", DateTime.UtcNow), "")}')",
                  s20.Count > 0 AndAlso sOther.Count <= expected AndAlso
                  sOther.Count >= expected - 3 AndAlso sOther.Count > 0 AndAlso
                  sOther.All(Function(x) ClassArenaBandPlan.ByMeters(x.BandMeters).Contains(x.Hz) AndAlso
                                         x.ReportWpm > 0 AndAlso x.ReportSnrDb > 0) AndAlso
                  s20.All(Function(x) ClassArenaBandPlan.ByMeters(20).Contains(x.Hz)) AndAlso
                  cluster15.Count > 0 AndAlso cluster15.All(Function(r) r.SnrDb > 0 AndAlso r.Wpm > 0))
            ' After a change to 15 m, 20 m's band stations must show up on the
            ' cluster as the other band.
            Dim caught15 = engine.Band.Stations.Select(Function(x) x.Persona.Callsign).ToHashSet()
            ' The 20 m stations must be read before this call, while engine.Band is still 20 m.
            engine.ChangeBand(15, 0L)
            ' Once 15 m is the session's band, the old band's spots carry 20 rather than 0.
            Dim ids20 = (From x In engine.Spots.Spots Where x.BandMeters = 20 Select x.Callsign).ToHashSet()
            check($"Q5 after 20 → 15 m: 20 m's runners are on the cluster as the other band ({ids20.Count} of {caught15.Count})",
                  caught15.All(Function(u) ids20.Contains(u)))
        Finally
            ' Stopping here keeps a failed check or an exception from leaving the session running.
            engine.StopSession()
        End Try

        ' A session without BANDS opens on ONE band only, so every spot is
        ' that band's.
        Dim noBands As New ClassContestArenaEngine(New QuietRouter)
        Try
            noBands.StartSession(New ContestArenaSessionConfig With {
                .Contest = cqww, .Style = QsoStyleDefinition.FromContest(cqww), .MyCall = "N0CALL",
                .Wpm = 28, .ToneHz = 600, .Mode = ContestArenaMode.PileUp, .DurationMinutes = 0,
                .HeadlessAudio = True, .NoiseEnabled = False, .BandEnabled = True})
            ' Thirty ticks are driven by hand with the session's own private config, instead of
            ' waiting on background filling.
            For i = 1 To 30 : noBands.StationSetTickOnce(GetPrivate(Of ContestArenaSessionConfig)(noBands, "_cfg")) : Next
            Await Task.Delay(1000)
            check("Q5 without BANDS: the spots are the one band's", noBands.Spots.Spots.All(Function(x) x.BandMeters = 0))
        Finally
            noBands.StopSession()
        End Try
    End Function

End Module
End Namespace
