Option Strict On
Option Explicit On


Namespace CW1
''' <summary>
''' Consumes the contact events an N1MM/Arena server broadcasts (replay
''' contacts, live contacts, and their delete/replace variants) and turns
''' them into <see cref="QsoLogEntry"/> changes. Each decoded contact is
''' delivered to <see cref="Apply"/>, which calls the engine to log, edit
''' or remove the QSO.
''' </summary>
Public NotInheritable Class ClassArenaContactReconciler

    Public Enum ContactOutcome
        Logged      ' a new QSO was added to the log
        Edited      ' an existing QSO was amended
        Removed     ' an existing QSO was removed
        NoRun       ' a live contact arrived but the engine did not log it
        Unknown     ' a delete/replace keyed to a QSO we never logged
    End Enum

    Public Structure ContactResult
        Public Outcome As ContactOutcome
        Public Entry As QsoLogEntry   ' the affected entry (Nothing if none)
        Public Index As Integer       ' its log index (-1 if none / removed)
    End Structure

    ' Arena-contact entry key -> the log entry it became.
    Private ReadOnly _logged As New Dictionary(Of String, QsoLogEntry)(StringComparer.OrdinalIgnoreCase)
    Private _contactCount As Integer

    ' How many contacts have been applied this session — live or historic
    ' combined.
    Public ReadOnly Property ContactCount As Integer
        Get
            Return _contactCount
        End Get
    End Property

    ''' <summary>
    ''' After a reset, delete or replace events for earlier contacts find no mapping and return
    ''' Unknown.
    ''' </summary>
    Public Sub Reset()
        _logged.Clear()
        _contactCount = 0
    End Sub

    ''' <summary>
    ''' Maps a decoded N1MM contact to the engine's External-QSO field shape.
    ''' </summary>
    Public Shared Function FieldsFor(contact As N1mmContact, contestId As String) As QsoEntryFieldsSnapshot
        Dim serial As Integer
        ' A failed parse leaves serial at 0. Negative values are clamped below, so "abc" and "-5"
        ' both send 0.
        Integer.TryParse(contact.SntNr, serial)
        Return New QsoEntryFieldsSnapshot With {
            .Callsign = contact.CallSign,
            .RstSent = If(contact.Snt.Length > 0, contact.Snt, "599"),
            .SerialSent = Math.Max(0, serial),
            .RstRcvd = If(contact.Rcv.Length > 0, contact.Rcv, "599"),
            .OpName = contact.ReceivedField1(contestId),
            .Qth = ""
        }
    End Function

    ''' <summary>
    ''' Applies one decoded N1MM contact (replay or live) to the engine.
    ''' Handles contact delete / replace events by editing or removing
    ''' the QSO keyed to the first broadcast.
    ''' </summary>
    Public Function Apply(contact As N1mmContact, _
                          engine As ClassContestArenaEngine, _
                          contestId As String) As ContactResult
        ' Counted before the outcome is known, so deletes, replaces, repeats, NoRun and Unknown
        ' results all add one.
        _contactCount += 1
        Dim logEntry As QsoLogEntry = Nothing

        Select Case contact.Kind
            Case "contactdelete"
                ' The mapping is kept unless the engine actually removed the QSO. A failed removal
                ' falls through to Unknown.
                If _logged.TryGetValue(contact.EntryKey, logEntry) AndAlso engine.RemoveLoggedQso(logEntry) Then
                    _logged.Remove(contact.EntryKey)
                    Return New ContactResult With {
                        .Outcome = ContactOutcome.Removed, .Entry = logEntry, .Index = -1}
                End If
            Case "contactreplace"
                If _logged.TryGetValue(contact.OldEntryKey, logEntry) Then
                    ' The old key is dropped before the edit. If the edit then returns Unknown,
                    ' the entry is left under no key.
                    _logged.Remove(contact.OldEntryKey)
                    Return Edit(logEntry, contact, engine, contestId)
                End If
            Case Else ' a contact is logged once; a repeat edits the existing entry
                If _logged.TryGetValue(contact.EntryKey, logEntry) Then
                    Return Edit(logEntry, contact, engine, contestId)
                End If
                Dim logged = engine.LogExternalQso(FieldsFor(contact, contestId))
                If logged Is Nothing Then
                    Return New ContactResult With {
                        .Outcome = ContactOutcome.NoRun, .Index = -1}
                End If
                _logged(contact.EntryKey) = logged
                Dim logIndex = engine.LoggedQsos.ToList().IndexOf(logged)
                Return New ContactResult With {
                    .Outcome = ContactOutcome.Logged, .Entry = logged, .Index = logIndex}
        End Select

        ' Reached only when a delete or replace found no mapped entry, or the removal failed.
        Return New ContactResult With {.Outcome = ContactOutcome.Unknown, .Index = -1}
    End Function

    Private Function Edit(entry As QsoLogEntry, contact As N1mmContact, _
                          engine As ClassContestArenaEngine, contestId As String) _
                          As ContactResult
        ' The position is looked up at edit time because entries are tracked by reference, not by
        ' index. An entry no longer in the log yields Unknown.
        Dim logIndex = engine.LoggedQsos.ToList().IndexOf(entry)
        If logIndex < 0 Then
            Return New ContactResult With {.Outcome = ContactOutcome.Unknown, .Index = -1}
        End If
        Dim edited = engine.EditLoggedQso(logIndex, FieldsFor(contact, contestId))
        If edited Is Nothing Then
            Return New ContactResult With {.Outcome = ContactOutcome.Unknown, .Index = -1}
        End If
        ' Stored under the new key because a replace carries a different EntryKey. The engine's
        ' returned entry replaces the old reference.
        _logged(contact.EntryKey) = edited
        Return New ContactResult With {.Outcome = ContactOutcome.Edited, .Entry = edited, .Index = logIndex}
    End Function

End Class
End Namespace
