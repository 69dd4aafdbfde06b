Namespace CW1

Partial Friend Class ClassContestCallerPool

    ''' <summary>The user's tone moved from oldHz to newHz: every caller keeps its audio pitch, so
    ''' its offset from the user's tone changes by the difference.</summary>
    Friend Sub RebasePitch(oldHz As Double, newHz As Double)
        Dim shift = CInt(Math.Round(newHz - oldHz))
        If shift = 0 Then Return
        SyncLock _lock
            For Each c In _callers
                c.PitchOffsetHz -= shift
            Next
        End SyncLock
    End Sub

End Class
End Namespace
