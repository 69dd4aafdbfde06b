Namespace CW1

    Partial Friend Class ClassContestCallerPool

        ''' <summary>The calls of the callers still on the frequency: what a keyed fragment of a
        ''' call may be read against.</summary>
        Friend Function CallsInPile() As List(Of String)
            SyncLock _lock
                Return _callers.Where(Function(c) c.State <> ContestCallerState.Gone).
                    Select(Function(c) c.Persona.Callsign).Distinct().ToList()
            End SyncLock
        End Function

    End Class

End Namespace
