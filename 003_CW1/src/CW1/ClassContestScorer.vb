Imports System.Text.RegularExpressions

Namespace CW1

''' <summary>
''' Scores a session's log by the contest's rules: the QSO points, the multipliers and the score,
''' raw and verified (only the QSOs whose call and exchange were copied right). A repeat of a call
''' on the same band is a dupe and is not counted. OpName carries the contest's first exchange
''' field, Qth the second.
''' </summary>
Public Class ClassContestScorer

    Private ReadOnly _contest As ClassContestDefinition
    Private ReadOnly _startUtc As DateTime
    Private ReadOnly _lock As New Object()
    Private ReadOnly _qsos As New List(Of QsoLogEntry)()
    Private ReadOnly _worked As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(contest As ClassContestDefinition, Optional startUtc As DateTime? = Nothing)
        _contest = If(contest, ClassContestDefinition.Dxpedition())
        _startUtc = If(startUtc, DateTime.UtcNow)
    End Sub

    Public Property MyCall As String = ""
    ''' <summary>ARRL DX: the user is on the W/VE side (and works the DX).</summary>
    Public Property ArrlDxUserIsWve As Boolean

    ''' <summary>Counts a QSO; False for a dupe (the same call on the same band).</summary>
    Public Function AddQso(entry As QsoLogEntry) As Boolean
        If entry Is Nothing Then Return False
        SyncLock _lock
            If Not _worked.Add(DupeKey(entry.Callsign, entry.BandMeters)) Then Return False
            _qsos.Add(entry)
        End SyncLock
        Return True
    End Function

    Private Shared Function DupeKey(callsign As String, bandMeters As Integer) As String
        Return If(callsign, "").Trim().ToUpperInvariant() & "|" & bandMeters.ToString()
    End Function

    Private Function Snapshot(verifiedOnly As Boolean) As List(Of QsoLogEntry)
        SyncLock _lock
            Return _qsos.Where(Function(q) Not verifiedOnly OrElse IsVerified(q)).ToList()
        End SyncLock
    End Function

    Private Shared Function IsVerified(q As QsoLogEntry) As Boolean
        Return q.HasTruth AndAlso q.CallOk AndAlso q.RstOk AndAlso q.NameOk AndAlso q.QthOk AndAlso Not q.NotInPartnerLog
    End Function

    Public ReadOnly Property QsoCount As Integer
        Get
            Return Snapshot(False).Count
        End Get
    End Property

    Public ReadOnly Property VerifiedQsoCount As Integer
        Get
            Return Snapshot(True).Count
        End Get
    End Property

    Public ReadOnly Property Score As Integer
        Get
            Return Tally(Snapshot(False)).Score
        End Get
    End Property

    Public ReadOnly Property VerifiedScore As Integer
        Get
            Return Tally(Snapshot(True)).Score
        End Get
    End Property

    Public ReadOnly Property Multipliers As Integer
        Get
            Return Tally(Snapshot(False)).Multipliers
        End Get
    End Property

    ''' <summary>DOK contests: the distinct DOKs among the multipliers.</summary>
    Public ReadOnly Property DokMultipliers As Integer
        Get
            Return Tally(Snapshot(False)).Doks
        End Get
    End Property

    ''' <summary>IARU HF: the distinct headquarters among the multipliers.</summary>
    Public ReadOnly Property HqMultipliers As Integer
        Get
            Return Tally(Snapshot(False)).Hqs
        End Get
    End Property

    Public ReadOnly Property VerifiedHqMultipliers As Integer
        Get
            Return Tally(Snapshot(True)).Hqs
        End Get
    End Property

    ''' <summary>RDXC: the distinct oblasts among the multipliers.</summary>
    Public ReadOnly Property OblastMultipliers As Integer
        Get
            Return Tally(Snapshot(False)).Oblasts
        End Get
    End Property

    Public ReadOnly Property RdxcPoints As Integer
        Get
            Return If(_contest.Kind = ContestExchangeKind.Rdxc, Tally(Snapshot(False)).Points, 0)
        End Get
    End Property

    Public ReadOnly Property IotaPoints As Integer
        Get
            Return If(_contest.Kind = ContestExchangeKind.IotaSerialRef, Tally(Snapshot(False)).Points, 0)
        End Get
    End Property

    Public ReadOnly Property WagPoints As Integer
        Get
            Return If(_contest.Kind = ContestExchangeKind.WagDok, Tally(Snapshot(False)).Points, 0)
        End Get
    End Property

    Public ReadOnly Property CommonwealthQsoPoints As Integer
        Get
            Return If(_contest.CommonwealthOnly, Tally(Snapshot(False)).Points, 0)
        End Get
    End Property

    ''' <summary>Commonwealth: 40 points for each call area worked.</summary>
    Public ReadOnly Property CommonwealthBonus As Integer
        Get
            Return If(_contest.CommonwealthOnly, Tally(Snapshot(False)).Bonus, 0)
        End Get
    End Property

    ''' <summary>Whether working this call on this band would be a new multiplier; Nothing for a
    ''' contest without multipliers to mark.</summary>
    Public Function IsNewMultiplier(callsign As String, bandMeters As Integer) As Boolean?
        Dim probe As New QsoLogEntry With {.Callsign = callsign, .BandMeters = bandMeters}
        Select Case _contest.Kind
            Case ContestExchangeKind.CqZone
                Dim m = Resolve(callsign)
                If m Is Nothing OrElse m.CqZone <= 0 Then Return Nothing
                probe.OpName = m.CqZone.ToString()
            Case ContestExchangeKind.ItuZone
                Dim m = Resolve(callsign)
                If m Is Nothing OrElse m.ItuZone <= 0 Then Return Nothing
                probe.OpName = m.ItuZone.ToString()
            Case ContestExchangeKind.WpxSerial
                If _contest.MultiplierKind <> "prefix" Then Return Nothing
            Case ContestExchangeKind.SignalReport, ContestExchangeKind.FocNameNumber, ContestExchangeKind.VhfLocator
                Return Nothing
            Case Else
                Return Nothing
        End Select
        Dim keys = MultiplierKeys(probe)
        If keys.Count = 0 Then Return Nothing
        Dim worked = New HashSet(Of String)(Snapshot(False).SelectMany(Function(q) MultiplierKeys(q)))
        Return keys.Any(Function(k) Not worked.Contains(k))
    End Function

    Public Function GetRateStatistics(asOfUtc As DateTime) As ClassContestRateStatistics
        Dim all = Snapshot(False)
        Return New ClassContestRateStatistics(_startUtc, asOfUtc,
                                              all.Select(Function(q) q.TimeUtc).ToArray(),
                                              all.Where(AddressOf IsVerified).Select(Function(q) q.TimeUtc).ToArray())
    End Function

    ''' <summary>The last character of the call's suffix, portable and foreign parts stripped:
    ''' OK1NE → E, DL2CC/P → C, OK/DL2CC → C.</summary>
    Public Shared Function LastSuffixChar(callsign As String) As String
        Dim home = HomeCall(callsign)
        Return If(home.Length = 0, "", home.Substring(home.Length - 1))
    End Function

    ''' <summary>The call without a portable or foreign part: the longest part holding a digit.</summary>
    Private Shared Function HomeCall(callsign As String) As String
        Dim parts = If(callsign, "").Trim().ToUpperInvariant().Split("/"c)
        Dim best = ""
        For Each p In parts
            If p.Any(AddressOf Char.IsDigit) AndAlso p.Length > best.Length AndAlso Regex.IsMatch(p, "[A-Z]$") Then best = p
        Next
        Return If(best.Length > 0, best, parts(0))
    End Function

    ''' <summary>The WPX prefix: letters and digits up to the last digit of the home call
    ''' (K3LR → K3, S50A → S50, DL1AA → DL1).</summary>
    Private Shared Function WpxPrefix(callsign As String) As String
        Dim m = Regex.Match(HomeCall(callsign), "^([A-Z0-9]*?[0-9]+)[A-Z]")
        Return If(m.Success, m.Groups(1).Value, "")
    End Function

    Private Shared Function Resolve(callsign As String) As CtyMatch
        Try
            Dim m = ClassCtyDat.Instance.Resolve(If(callsign, "").Trim().ToUpperInvariant())
            Return If(m IsNot Nothing AndAlso m.Resolved, m, Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function Entity(callsign As String) As String
        Dim m = Resolve(callsign)
        Return If(m Is Nothing, "", "E:" & m.DxccPrefix)
    End Function

    Private Shared Function IsRealDok(value As String) As Boolean
        Dim s = If(value, "").Trim().ToUpperInvariant()
        Return s <> ClassDarcDokService.NonMemberDok AndAlso ClassDarcDokService.IsDok(s)
    End Function

    ''' <summary>The multiplier keys one QSO brings (a key already in the log counts once).</summary>
    Private Function MultiplierKeys(q As QsoLogEntry) As List(Of String)
        Dim keys As New List(Of String)
        Dim band = "@" & q.BandMeters.ToString()
        Dim field1 = If(q.OpName, "").Trim().ToUpperInvariant()
        Select Case _contest.Kind
            Case ContestExchangeKind.CqZone
                Dim zone = ClassContestDefinition.NormalizeNumeric(field1)
                If zone.Length > 0 AndAlso zone.All(AddressOf Char.IsDigit) Then keys.Add("Z:" & zone & band)
            Case ContestExchangeKind.ItuZone
                Dim zone = ClassContestDefinition.NormalizeNumeric(field1)
                If zone.Length > 0 AndAlso zone.All(AddressOf Char.IsDigit) Then
                    keys.Add("Z:" & zone & band)
                Else
                    Dim hq = ClassIaruHqService.HqMultiplierKey(field1)
                    If hq.Length > 0 Then keys.Add("HQ:" & hq & band)
                End If
            Case ContestExchangeKind.ArrlDx
                If ArrlDxUserIsWve Then
                    Dim e = Entity(q.Callsign)
                    If e.Length > 0 Then keys.Add(e & band)
                ElseIf ClassArrlDxService.StateCodes.Contains(field1) Then
                    keys.Add("S:" & field1 & band)
                End If
            Case ContestExchangeKind.Rdxc
                Dim e = Entity(q.Callsign)
                If e.Length > 0 Then keys.Add(e)
                If ClassRdxcService.IsRussianCall(q.Callsign) AndAlso ClassRdxcService.IsOblastCode(field1) Then keys.Add("O:" & field1)
            Case ContestExchangeKind.WagDok
                If ClassDarcDokService.IsGermanCall(MyCall) Then
                    Dim e = Entity(q.Callsign)
                    If e.Length > 0 Then keys.Add(e)
                ElseIf IsRealDok(field1) Then
                    keys.Add("D:" & ClassDarcDokService.District(field1))
                End If
            Case ContestExchangeKind.DarcDok
                Dim p = WpxPrefix(q.Callsign)
                If p.Length > 0 Then keys.Add("P:" & p)
                If IsRealDok(field1) Then keys.Add("DOK:" & field1)
            Case ContestExchangeKind.IotaSerialRef
                Dim reference = ClassIotaService.NormalizeReference(q.Qth)
                If reference.Length > 0 AndAlso Not ClassIotaService.IsExcludedCall(q.Callsign) Then keys.Add("R:" & reference)
            Case ContestExchangeKind.CwtNameNumber, ContestExchangeKind.CwOpenSerialName
                keys.Add("C:" & If(q.Callsign, "").Trim().ToUpperInvariant())
            Case ContestExchangeKind.WpxSerial
                If _contest.CommonwealthOnly Then
                    If ClassCommonwealthService.QsoPoints(MyCall, q.Callsign) > 0 Then
                        Dim area = ClassCommonwealthService.AreaOf(q.Callsign)
                        If area IsNot Nothing Then keys.Add("A:" & area.Name)
                    End If
                ElseIf _contest.MultiplierKind = "lastchar" Then
                    Dim c = LastSuffixChar(q.Callsign)
                    If c.Length > 0 Then keys.Add("L:" & c)
                ElseIf _contest.UsesDok Then
                    Dim e = Entity(q.Callsign)
                    If e.Length > 0 Then keys.Add(e)
                    If IsRealDok(q.Qth) Then keys.Add("DOK:" & q.Qth.Trim().ToUpperInvariant())
                ElseIf _contest.MultiplierKind = "prefix" Then
                    Dim p = WpxPrefix(q.Callsign)
                    If p.Length > 0 Then keys.Add("P:" & p)
                End If
        End Select
        Return keys
    End Function

    ''' <summary>The points one QSO earns.</summary>
    Private Function QsoPoints(q As QsoLogEntry) As Integer
        Select Case _contest.Kind
            Case ContestExchangeKind.ArrlDx : Return 3
            Case ContestExchangeKind.Rdxc : Return ClassRdxcService.QsoPoints(MyCall, q.Callsign)
            Case ContestExchangeKind.WagDok : Return ClassDarcDokService.WagQsoPoints(MyCall, q.Callsign)
            Case ContestExchangeKind.IotaSerialRef
                If ClassIotaService.IsExcludedCall(q.Callsign) Then Return 0
                Return If(ClassIotaService.NormalizeReference(q.Qth).Length > 0, 15, 2)
            Case ContestExchangeKind.FocNameNumber
                ' Only a member (who sends a number) counts in the FOC contests.
                Return If(String.IsNullOrWhiteSpace(q.Qth), 0, 1)
            Case ContestExchangeKind.WpxSerial
                If _contest.CommonwealthOnly Then Return ClassCommonwealthService.QsoPoints(MyCall, q.Callsign)
                ' CQ WPX counts double on the low bands.
                If _contest.Id = "wpx" AndAlso (q.BandMeters = 40 OrElse q.BandMeters = 80 OrElse q.BandMeters = 160) Then Return 2
                Return _contest.PointsPerQso
            Case Else : Return _contest.PointsPerQso
        End Select
    End Function

    Private Structure TallyResult
        Public Points As Integer
        Public Multipliers As Integer
        Public Doks As Integer
        Public Hqs As Integer
        Public Oblasts As Integer
        Public Bonus As Integer
        Public Score As Integer
    End Structure

    Private Function Tally(qsos As List(Of QsoLogEntry)) As TallyResult
        Dim r As New TallyResult
        Dim keys As New HashSet(Of String)
        For Each q In qsos
            r.Points += QsoPoints(q)
            For Each k In MultiplierKeys(q)
                keys.Add(k)
            Next
        Next
        r.Doks = keys.Where(Function(k) k.StartsWith("DOK:", StringComparison.Ordinal)).Count()
        r.Hqs = keys.Select(Function(k) k.Split("@"c)(0)).Where(Function(k) k.StartsWith("HQ:", StringComparison.Ordinal)).Distinct().Count()
        r.Oblasts = keys.Where(Function(k) k.StartsWith("O:", StringComparison.Ordinal)).Count()
        Dim mixedMultipliers = _contest.Kind <> ContestExchangeKind.SignalReport AndAlso
                               _contest.Kind <> ContestExchangeKind.FocNameNumber AndAlso
                               _contest.Kind <> ContestExchangeKind.VhfLocator AndAlso
                               _contest.MultiplierKind <> "none"
        If _contest.CommonwealthOnly Then
            r.Multipliers = keys.Count
            r.Bonus = 40 * keys.Count
            r.Score = r.Points + r.Bonus
        ElseIf mixedMultipliers Then
            r.Multipliers = keys.Count
            r.Score = r.Points * r.Multipliers
        Else
            ' No multipliers: the score is the QSO points.
            r.Multipliers = If(qsos.Count > 0, 1, 0)
            r.Score = r.Points
        End If
        Return r
    End Function


    ''' <summary>Takes a logged QSO out of the count; False when it was not counted.</summary>
    Friend Function RemoveQso(entry As QsoLogEntry) As Boolean
        SyncLock _lock
            If Not _qsos.Remove(entry) Then Return False
            RebuildWorkedLocked()
        End SyncLock
        Return True
    End Function

    ''' <summary>The dupe keys again after a counted QSO's call or band was edited.</summary>
    Friend Sub Recount()
        SyncLock _lock
            RebuildWorkedLocked()
        End SyncLock
    End Sub

    Private Sub RebuildWorkedLocked()
        _worked.Clear()
        For Each q In _qsos
            _worked.Add(DupeKey(q.Callsign, q.BandMeters))
        Next
    End Sub

End Class

End Namespace
