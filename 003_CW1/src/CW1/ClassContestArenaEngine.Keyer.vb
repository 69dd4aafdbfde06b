Namespace CW1
''' <summary>The own keyer's live call: a call put right while it is keyed.</summary>
Partial Public Class ClassContestArenaEngine

    ''' <summary>
    ''' The call in CALL changed while an own message carrying a call goes out: the part of it not
    ''' keyed yet goes out as the new call, which then stands as the call sent. False when no such
    ''' message goes out or the change reaches what is keyed.
    ''' </summary>
    Public Function UpdateLiveCall(callsign As String) As Boolean
        If Not IsRunning OrElse _router Is Nothing OrElse Not _router.UpdateLiveCall(callsign) Then Return False
        _liveEditedCall = callsign.Trim().ToUpperInvariant()
        Return True
    End Function

End Class
End Namespace
