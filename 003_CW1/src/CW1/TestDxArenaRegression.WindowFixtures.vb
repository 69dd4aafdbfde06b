Namespace CW1
''' <summary>
''' The fixtures of the DX Arena window's regression pieces that the pieces name and nobody
''' declares: the clean run the debrief's ladder reads, and the random source of the member probe.
''' </summary>
Partial Module TestDxArenaRegression

    ''' <summary>A run of cleanly copied QSOs for the debrief's next-step advice.</summary>
    Friend Class ArenaRunFixture
        Public CleanLog As List(Of QsoLogEntry)

        ''' <summary>The i-th QSO of a clean contest run: every graded field right.</summary>
        Friend Function CleanBlock(i As Integer) As QsoLogEntry
            Return New QsoLogEntry() With {
                .Callsign = "K" & i & "A", .TrueCall = "K" & i & "A", .HasTruth = True,
                .CallOk = True, .RstOk = True, .NameOk = True, .QthOk = True}
        End Function
    End Class

    Partial Friend Class ArenaMemberProbe
        ''' <summary>The random source an entrant's station level is drawn from.</summary>
        Public Rng As New Random(7)
    End Class

End Module
End Namespace
