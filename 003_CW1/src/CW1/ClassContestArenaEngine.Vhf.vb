Namespace CW1
''' <summary>The VHF locator contests: a caller's signal follows its distance from MY LOC.</summary>
Partial Public Class ClassContestArenaEngine

    ''' <summary>A VHF caller's level by its distance from MY LOC (full strength to 50 km, the
    ''' floor from 1000 km, a station's own strength shifting it at most VhfStationSpreadDb): amplitude, dB and the
    ''' distance; Nothing when either locator is missing.</summary>
    Friend Function VhfCallerLevel(persona As QsoPersona, beginner As Boolean) As (Double, Double, String)?
        Dim cfg = _cfg
        If cfg Is Nothing OrElse persona Is Nothing OrElse String.IsNullOrWhiteSpace(persona.Locator) OrElse
           String.IsNullOrWhiteSpace(cfg.MyLocator) Then Return Nothing
        Dim km = ClassMaidenhead.DistanceKm(cfg.MyLocator, persona.Locator)
        If km < 0 Then Return Nothing
        Dim stationDb = (2 * _rnd.NextDouble() - 1) * ClassArenaPropagation.VhfStationSpreadDb
        Dim db = ClassArenaPropagation.VhfLevelDb(km, stationDb) + If(beginner, 10.0, 0.0)
        Return (ClassArenaPropagation.AmplitudeFor(db), db, $"{km:0} KM")
    End Function

End Class
End Namespace
