Namespace CW1

    ''' <summary>What the log's grading asks of the pile: the caller a logged call names.</summary>
    Partial Friend Class ClassContestCallerPool

        ''' <summary>The caller in the pile (or the one completed last) whose call is callsign; Nothing
        ''' when nobody has it.</summary>
        Friend Function CallerByCall(callsign As String) As ClassContestCaller
            Dim c = If(callsign, "").Trim()
            If c.Length = 0 Then Return Nothing
            SyncLock _lock
                Dim named = _callers.FirstOrDefault(Function(k) String.Equals(k.Persona.Callsign, c, StringComparison.OrdinalIgnoreCase))
                If named Is Nothing AndAlso _lastCompleted IsNot Nothing AndAlso
                   String.Equals(_lastCompleted.Persona.Callsign, c, StringComparison.OrdinalIgnoreCase) Then named = _lastCompleted
                Return named
            End SyncLock
        End Function

    End Class
End Namespace
