Namespace CW1
Partial Module TestDxArenaStationSet

    ''' <summary>A plain station for the set's mechanics.</summary>
    Private Function MakePersona(callText As String) As QsoPersona
        Return P(callText)
    End Function

    ''' <summary>A band station removed from its band is gone: its member is free again, running
    ''' where the station was last seen.</summary>
    Private Sub OnStationRemoved(station As ClassArenaBandStation)
        Dim lease = station.SetLease
        If lease Is Nothing Then Return
        lease.NextPlace = New ArenaMemberPlace(ArenaMemberState.Running, lease.BandMeters, station.FrequencyHz)
        station.HasLeft = True
    End Sub

    ''' <summary>The runners a band carries in the stations-on-every-band configuration.</summary>
    Private Function RunnersOfBand(meters As Integer) As Integer
        Return ClassArenaBandPlan.ByMeters(meters).StationCountFor(BandsConfig(ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww"), meters, 14).Crowd, True)
    End Function

    ''' <summary>How much a band weighs when a band operator is picked: its everyday use.</summary>
    Private Function HqStampWeight(meters As Integer) As Double
        Return ClassArenaBandPlan.ByMeters(meters).EverydayUse
    End Function

End Module
End Namespace
