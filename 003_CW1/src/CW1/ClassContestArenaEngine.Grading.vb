Namespace CW1
''' <summary>A logged QSO graded against its truth, and the QSOs the partner never confirmed: a
''' caller that leaves without the user's TU has no QSO in its log (NIL).</summary>
Partial Public Class ClassContestArenaEngine

    ' NILs for QSOs not logged yet: call and band, each taken by one entry.
    Private ReadOnly _pendingNil As New List(Of (Callsign As String, BandMeters As Integer))

    ''' <summary>The caller never got the user's TU: the QSO just logged with him is not in his
    ''' log; not logged yet, the mark waits for its entry on this band.</summary>
    Private Sub MarkNotInPartnerLog(callsign As String)
        Dim callText = If(callsign, "").Trim().ToUpperInvariant()
        If callText.Length = 0 Then Return
        Dim meters = CurrentLogBandMeters()
        SyncLock _sessionLog
            Dim last = _sessionLog.LastOrDefault()
            If last IsNot Nothing AndAlso LoggedCall(last) = callText AndAlso last.BandMeters = meters AndAlso Not last.NotInPartnerLog Then
                last.NotInPartnerLog = True
            Else
                _pendingNil.Add((callText, meters))
            End If
        End SyncLock
    End Sub

    ''' <summary>Grades a log entry against its truth as the contest expects it (his call, a
    ''' report and the exchange); it takes a NIL that waits for its call on its band.</summary>
    Private Sub GradeLoggedEntry(entry As QsoLogEntry)
        If entry.HasTruth Then
            Dim contest = If(_cfg?.Contest, ClassContestDefinition.Dxpedition())
            entry.CallOk = entry.Callsign = entry.TrueCall
            ' Every contest station keys 5NN: any report copied counts.
            Dim rst = NormalizeRst(entry.RstRcvd)
            entry.RstOk = Not contest.UsesRst OrElse (rst.Length >= 2 AndAlso rst.Length <= 3 AndAlso rst.All(AddressOf Char.IsDigit))
            entry.NameOk = Not contest.UsesField1 OrElse ClassContestDefinition.FieldMatches(entry.OpName, entry.TrueName, contest.Field1Numeric)
            entry.QthOk = Not contest.UsesField2 OrElse ClassContestDefinition.FieldMatches(entry.Qth, entry.TrueQth, contest.Field2Numeric)
            If contest.IsFocContest AndAlso entry.OpName.Length = 0 AndAlso entry.Qth.Length = 0 Then
                ' A report-only QSO with a non-member: nothing to grade but the call.
                entry.NameOk = True
                entry.QthOk = True
            End If
        End If
        SyncLock _sessionLog
            Dim nil = _pendingNil.FindIndex(Function(n) n.Callsign = LoggedCall(entry) AndAlso n.BandMeters = entry.BandMeters)
            If nil >= 0 Then
                _pendingNil.RemoveAt(nil)
                entry.NotInPartnerLog = True
            End If
        End SyncLock
    End Sub

    ''' <summary>The call the entry stands for: its truth where known, else what was logged.</summary>
    Private Shared Function LoggedCall(entry As QsoLogEntry) As String
        Return If(entry.HasTruth AndAlso Not String.IsNullOrEmpty(entry.TrueCall), entry.TrueCall, If(entry.Callsign, "")).ToUpperInvariant()
    End Function

End Class
End Namespace
