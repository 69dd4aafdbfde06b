Namespace CW1
''' <summary>The session log as a logger edits it: QSOs logged from outside (the logger link),
''' edited in place and re-graded, or removed, with the score and the clean count following.</summary>
Partial Public Class ClassContestArenaEngine

    ''' <summary>The QSOs of the session, in the order they were logged.</summary>
    Public ReadOnly Property LoggedQsos As List(Of QsoLogEntry)
        Get
            SyncLock _sessionLog
                Return _sessionLog.ToList()
            End SyncLock
        End Get
    End Property

    ''' <summary>Logs a QSO that a logger sent; the entry, or Nothing when no run is on.</summary>
    Public Function LogExternalQso(fields As QsoEntryFieldsSnapshot) As QsoLogEntry
        If Not IsRunning OrElse fields Is Nothing OrElse String.IsNullOrWhiteSpace(fields.Callsign) Then Return Nothing
        Dim before As Integer
        SyncLock _sessionLog
            before = _sessionLog.Count
        End SyncLock
        LogQso(fields)
        SyncLock _sessionLog
            Return If(_sessionLog.Count > before, _sessionLog(_sessionLog.Count - 1), Nothing)
        End SyncLock
    End Function

    ''' <summary>Edits the QSO in log row index and grades it again against its own truth; the
    ''' same entry, or Nothing for a row that is not in the log.</summary>
    Public Function EditLoggedQso(index As Integer, fields As QsoEntryFieldsSnapshot) As QsoLogEntry
        If fields Is Nothing Then Return Nothing
        Dim entry As QsoLogEntry
        SyncLock _sessionLog
            If index < 0 OrElse index >= _sessionLog.Count Then Return Nothing
            entry = _sessionLog(index)
        End SyncLock
        Dim wasClean = IsClean(entry)
        entry.Callsign = If(fields.Callsign, "").Trim().ToUpperInvariant()
        entry.RstSent = If(fields.RstSent, entry.RstSent)
        entry.RstRcvd = If(fields.RstRcvd, "").Trim().ToUpperInvariant()
        entry.OpName = If(fields.OpName, "").Trim().ToUpperInvariant()
        entry.Qth = If(fields.Qth, "").Trim().ToUpperInvariant()
        If fields.Comment IsNot Nothing Then entry.Comment = fields.Comment
        GradeLoggedEntry(entry)
        Dim isCleanNow = IsClean(entry)
        If isCleanNow <> wasClean Then _cleanQsos += If(isCleanNow, 1, -1)
        _scorer?.Recount()
        LogLine("LOG", $"EDIT ROW {index + 1}: {entry.Callsign} '{entry.OpName}' '{entry.Qth}' [{If(isCleanNow, "OK ", "ERR")}]")
        RaiseLogChanged(entry, index)
        Return entry
    End Function

    ''' <summary>Takes a QSO out of the log (and the score); False when it is not in the log.</summary>
    Public Function RemoveLoggedQso(entry As QsoLogEntry) As Boolean
        If entry Is Nothing Then Return False
        Dim index As Integer
        SyncLock _sessionLog
            index = _sessionLog.IndexOf(entry)
            If index < 0 Then Return False
            _sessionLog.RemoveAt(index)
        End SyncLock
        If IsClean(entry) Then _cleanQsos -= 1
        _scorer?.RemoveQso(entry)
        LogLine("LOG", $"REMOVED {entry.Callsign}")
        RaiseLogChanged(Nothing, index)
        Return True
    End Function

    Private Shared Function IsClean(entry As QsoLogEntry) As Boolean
        Return entry.HasTruth AndAlso entry.CallOk AndAlso entry.RstOk AndAlso entry.NameOk AndAlso entry.QthOk
    End Function

    Private Sub RaiseLogChanged(entry As QsoLogEntry, index As Integer)
        Dim score = Me.Score, qsos = QsoCount, mults = Multipliers, rate = RatePerHour
        Post(Sub()
                 RaiseEvent QsoLogEntryChanged(entry, index)
                 RaiseEvent ScoreChanged(score, qsos, mults, rate)
             End Sub)
    End Sub

End Class
End Namespace
