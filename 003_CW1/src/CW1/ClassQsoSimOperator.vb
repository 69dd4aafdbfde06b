Imports System.Globalization

Namespace CW1
''' <summary>
''' One simulated station in a QSO: it answers what the operator keyed, in its persona's words and
''' the style's flow. As a CQing station (the operator searches and pounces) it answers the
''' operator's call with its exchange and closes after the operator's exchange; as a station that
''' answered the operator's CQ it sends its exchange once its call and the report came through, and
''' closes on TU; in a conversational QSO the operator's reply round gets a round of its own that
''' hands the mic back, and the QSO ends on the operator's 73. A missing exchange element makes it
''' ask for that element; a call that is not its own makes it send its call again; AGN and ? repeat
''' its last over.
''' </summary>
Public Class ClassQsoSimOperator

    Private ReadOnly _gen As ClassQsoContentGenerator
    Private ReadOnly _rnd As New Random()
    Private _lastText As String = ""
    Private _targetedFill As String = ""
    Private _silentTicks As Integer
    Private _recoveryTicks As Integer
    Private _stateBeforeGone As QsoOperatorState = QsoOperatorState.Idle
    Private _infoSent As Boolean
    Private _qrmFillSent As Boolean
    Private _snapshot As Snapshot
    Private ReadOnly _isCaller As Boolean

    ''' <summary>The flags an over changes, kept so a reply that never aired can be taken back.</summary>
    Private Structure Snapshot
        Public LastText As String
        Public TargetedFill As String
        Public HasSentExchange As Boolean
        Public HasHeardUserReport As Boolean
        Public HasHeardUserExchange As Boolean
        Public RevealedName As Boolean
        Public RevealedQth As Boolean
        Public LastFillElement As String
        Public InfoSent As Boolean
        Public QrmFillSent As Boolean
    End Structure

    Public ReadOnly Property Persona As QsoPersona
    Public ReadOnly Property StyleId As String
    Public ReadOnly Property UserCall As String
    Public ReadOnly Property Contest As ClassContestDefinition
    ''' <summary>The station the session is about, not a bystander.</summary>
    Public Property Primary As Boolean
    ''' <summary>The station listens on the split the operator works.</summary>
    Public Property SplitInterest As Boolean
    Public Property State As QsoOperatorState
    ''' <summary>A station about to leave has been warned of its timeout; it leaves at GoneAtUtc.</summary>
    Public Property TimeoutsWarned As Boolean
    Public Property GoneAtUtc As DateTime = DateTime.MaxValue
    ''' <summary>Set when the operator told the station the contest (FOC members' words).</summary>
    Public Property ToldContest As Boolean

    Public ReadOnly Property HasSentExchange As Boolean
    Public ReadOnly Property HasHeardUserReport As Boolean
    Public ReadOnly Property HasHeardUserExchange As Boolean
    ''' <summary>The station has sent its name (so the log can be graded on it).</summary>
    Public ReadOnly Property RevealedName As Boolean
    Public ReadOnly Property RevealedQth As Boolean
    ''' <summary>The element the station asked for last ("RST", "NAME", "QTH", "REF", "NR" ...), or empty.</summary>
    Public ReadOnly Property LastFillElement As String = ""

    Public Sub New(generator As ClassQsoContentGenerator, persona As QsoPersona, styleId As String, userCall As String,
                   initialState As QsoOperatorState, contest As ClassContestDefinition, isCaller As Boolean)
        _gen = If(generator, ClassQsoContentGenerator.Instance)
        Me.Persona = persona
        Me.StyleId = If(styleId, "")
        Me.UserCall = If(userCall, "").Trim().ToUpperInvariant()
        Me.Contest = contest
        _isCaller = isCaller
        State = initialState
        If initialState = QsoOperatorState.SentExchange Then
            _HasSentExchange = True
            _RevealedName = IsNameStyle
            _RevealedQth = IsNameStyle
        End If
    End Sub

    Private ReadOnly Property IsNameStyle As Boolean
        Get
            Return Contest Is Nothing AndAlso (StyleId = "standard" OrElse StyleId = "ragchew")
        End Get
    End Property

    Private ReadOnly Property IsContest As Boolean
        Get
            Return Contest IsNot Nothing
        End Get
    End Property

    ''' <summary>The station is an activator whose reference the chaser logs (SOTA/POTA).</summary>
    Public ReadOnly Property RequiresReference As Boolean
        Get
            Return StyleId = "sota" AndAlso Persona IsNot Nothing AndAlso Not String.IsNullOrEmpty(Persona.Reference)
        End Get
    End Property

    Private ReadOnly Property UserIsRunner As Boolean
        Get
            Return Not (State = QsoOperatorState.Cqing OrElse _stationRuns)
        End Get
    End Property
    Private _stationRuns As Boolean

#Region "Texts"

    Private _contestCq As String

    ''' <summary>The station's CQ.</summary>
    Public Function CqText() As String
        ' A contest station keeps the one CQ it chose for its whole run.
        If IsContest Then
            If _contestCq Is Nothing Then _contestCq = _gen.BuildContestCq(Persona, Contest.Id)
            Return _contestCq
        End If
        Dim c = Persona.Callsign
        If StyleId = "sota" Then Return $"CQ SOTA DE {c} {c} K"
        Return $"CQ CQ DE {c} {c} K"
    End Function

    ''' <summary>The CQ once more after an unanswered one: shorter.</summary>
    Public Function CqRepeatText() As String
        If IsContest Then Return $"TEST {Persona.Callsign}"
        Return $"CQ DE {Persona.Callsign} K"
    End Function

    ''' <summary>The station's answer to the operator's CQ: its call; a SOTA chaser keys it bare.</summary>
    Public Function AnswerText() As String
        Dim c = Persona.Callsign
        If IsContest OrElse StyleId = "sota" OrElse StyleId = "rst" Then
            Return If(Persona.RepeatCount >= 2 AndAlso StyleId <> "sota", $"{c} {c}", c)
        End If
        Return _gen.BuildAnswerToCq(Persona, UserCall, False)
    End Function

    ''' <summary>What the station sends when the operator stays silent: the over it asked last
    ''' again, else a short query.</summary>
    Public Function NudgeWhenUserSilent() As String
        If _targetedFill.Length > 0 Then Return _targetedFill
        Select Case State
            Case QsoOperatorState.AnsweredCq, QsoOperatorState.SentCall
                Return AnswerText()
            Case QsoOperatorState.Done, QsoOperatorState.Gone, QsoOperatorState.Idle
                Return ""
        End Select
        If _lastText.Length > 0 Then Return _lastText
        Return If(IsContest, "AGN?", $"{UserCall} DE {Persona.Callsign} ?")
    End Function

    ''' <summary>The station's own text as transmitted: marks the name and QTH it contains as sent.</summary>
    Public Sub ObserveTransmittedText(text As String)
        Dim t = " " & If(text, "").ToUpperInvariant() & " "
        If Persona.OpName.Length > 0 AndAlso t.Contains(" " & Persona.OpName & " ") Then _RevealedName = True
        If Persona.Qth.Length > 0 AndAlso t.Contains(" " & Persona.Qth & " ") Then _RevealedQth = True
        If t.Contains(" NAME ") Then _RevealedName = True
        If t.Contains(" QTH ") Then _RevealedQth = True
    End Sub

    Private Function Respond(text As String) As String
        _lastText = If(text, "")
        ObserveTransmittedText(text)
        Return text
    End Function

#End Region

#Region "Reactions"

    ''' <summary>How the station answers the operator's over.</summary>
    Public Function ReactTo(action As QsoUserActionKind, sentCallText As String, missingElement As String,
                            heardUserCall As String, heardUserName As String, heardUserQth As Boolean,
                            queryElement As String, speedRequest As String, heardUserRst As String,
                            heardUserQthText As String, handedOver As Boolean) As QsoOperatorReaction
        _snapshot = TakeSnapshot()
        _silentTicks = 0
        Dim r As New QsoOperatorReaction()
        If State = QsoOperatorState.Done OrElse State = QsoOperatorState.Gone Then Return r

        ' HW? at the end of an over that carries the report hands that over back; it asks nothing.
        If action = QsoUserActionKind.HowCopy AndAlso Not String.IsNullOrWhiteSpace(heardUserRst) Then action = QsoUserActionKind.ExchangeOnly

        If action = QsoUserActionKind.B4 Then
            State = QsoOperatorState.Gone
            Return r
        End If

        If Not String.IsNullOrEmpty(speedRequest) Then
            Persona.Wpm = QrsWpm(Persona.Wpm)
        End If

        ' A query for one element (NR?, NAME?, QTH AGN ...) is answered with that element; a
        ' contest station ignores a query for anything its exchange does not have.
        Dim asked = QueryElements(queryElement)
        If asked.Count > 0 AndAlso (HasSentExchange OrElse State = QsoOperatorState.WaitingFillResend) Then
            Dim part = TargetedRepeat(asked)
            If IsContest Then
                r.ResponseText = part
            Else
                r.ResponseText = Respond(part)
                _targetedFill = r.ResponseText
            End If
            Return r
        End If
        If IsContest AndAlso asked.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(queryElement) Then Return r

        Select Case action
            Case QsoUserActionKind.Agn, QsoUserActionKind.QuestionMark, QsoUserActionKind.NrQuery,
                 QsoUserActionKind.HowCopy
                r.ResponseText = Respond(RepeatText())
                Return r
            Case QsoUserActionKind.CallQuery
                r.ResponseText = If(IsContest, Persona.Callsign, $"DE {Persona.Callsign} {Persona.Callsign}")
                Return r
            Case QsoUserActionKind.Qrl, QsoUserActionKind.Qsy, QsoUserActionKind.Other
                Return r
        End Select

        If State = QsoOperatorState.Cqing OrElse (_stationRuns AndAlso Not HasSentExchange) Then
            Return ReactAsRunner(action, sentCallText, heardUserCall, r)
        End If
        Return ReactAsCaller(action, sentCallText, missingElement, heardUserName, heardUserRst, handedOver, r)
    End Function

    ''' <summary>The station runs (it called CQ): the operator's call brings its exchange, the
    ''' operator's exchange its final.</summary>
    Private Function ReactAsRunner(action As QsoUserActionKind, sentCallText As String, heardUserCall As String,
                                   r As QsoOperatorReaction) As QsoOperatorReaction
        Select Case action
            Case QsoUserActionKind.MyCall, QsoUserActionKind.HisCallAndExchange, QsoUserActionKind.HisCallOnly,
                 QsoUserActionKind.ExchangeOnly
                _stationRuns = True
                Dim heard = If(String.IsNullOrEmpty(heardUserCall), UserCall, heardUserCall.Trim().ToUpperInvariant())
                If _rnd.NextDouble() >= Persona.CopyProbability Then
                    ' Only part of the call came through: the station asks for it.
                    Dim part = heard.Substring(0, Math.Min(heard.Length, Math.Max(2, heard.Length \ 2)))
                    r.ResponseText = Respond($"{part}?")
                    r.IsFillRequest = True
                    _LastFillElement = "CALL"
                    Return r
                End If
                r.ResponseText = Respond(ExchangeOverTo(heard, first:=True))
                _HasSentExchange = True
                State = QsoOperatorState.SentExchange
            Case QsoUserActionKind.Cq
                ' The operator calls CQ on the station's frequency: it keeps its CQ.
                r.ResponseText = Nothing
            Case QsoUserActionKind.Tu
                r.ResponseText = Nothing
        End Select
        Return r
    End Function

    ''' <summary>The station called the operator, or has sent its exchange: the operator's
    ''' exchange is checked and answered.</summary>
    Private Function ReactAsCaller(action As QsoUserActionKind, sentCallText As String, missingElement As String,
                                   heardUserName As String, heardUserRst As String, handedOver As Boolean,
                                   r As QsoOperatorReaction) As QsoOperatorReaction
        Dim stationRuns = _stationRuns
        Select Case action
            Case QsoUserActionKind.Cq
                ' A new CQ over the station that called: it calls again.
                If Not stationRuns Then
                    State = QsoOperatorState.AnsweredCq
                    r.ResponseText = Respond(AnswerText())
                End If
                Return r
            Case QsoUserActionKind.MyCall
                If Not stationRuns AndAlso Not HasSentExchange Then
                    r.ResponseText = Respond(AnswerText())
                    Return r
                End If
        End Select

        Dim delivered = action = QsoUserActionKind.HisCallAndExchange OrElse action = QsoUserActionKind.ExchangeOnly OrElse
                        (action = QsoUserActionKind.Tu AndAlso Not String.IsNullOrWhiteSpace(heardUserRst))
        Dim missing = If(missingElement, "").Trim().ToUpperInvariant()
        ' Not every over is copied: a missed one brings a fill for one element.
        If delivered AndAlso missing.Length = 0 AndAlso _rnd.NextDouble() >= Persona.CopyProbability Then missing = PickFillElement()
        ' A whole report counts as heard, even where the call that came with it was off.
        If delivered AndAlso missing.Length = 0 Then
            _HasHeardUserReport = True
            _HasHeardUserExchange = True
        End If

        ' The operator's call for the station must be its own.
        If Not stationRuns AndAlso (action = QsoUserActionKind.HisCallOnly OrElse action = QsoUserActionKind.HisCallAndExchange) Then
            Dim sent = If(sentCallText, "").Trim().ToUpperInvariant()
            Dim fragment = sent.Trim("?"c)
            If IsContest AndAlso action = QsoUserActionKind.HisCallAndExchange AndAlso Not HasSentExchange AndAlso
               fragment.Length >= 2 AndAlso Persona.Callsign.ToUpperInvariant().Contains(fragment) AndAlso missing.Length = 0 Then
                ' A part of its call with the exchange: the station takes the exchange and gives its
                ' own behind its whole call, which corrects the operator's copy.
                r.ResponseText = Respond($"{Persona.Callsign} {ExchangeOverTo(UserCall, first:=False)}")
                _HasSentExchange = True
                State = QsoOperatorState.SentExchange
                Return r
            End If
            If sent.Length > 0 AndAlso CallMatchPenaltyWithFragments(sent, Persona.Callsign) > 0 Then
                ' Not quite its call: the station keys its call again and waits.
                r.ResponseText = Respond(If(IsContest, $"{Persona.Callsign} {Persona.Callsign}", $"DE {Persona.Callsign} {Persona.Callsign} K"))
                State = QsoOperatorState.SentCall
                Return r
            End If
            If action = QsoUserActionKind.HisCallOnly AndAlso Not handedOver Then
                r.WaitsForUserOver = True
                State = QsoOperatorState.ListeningToUser
                Return r
            End If
        End If

        ' A station that breaks off under QRM asks once through the QRM, then gives up with a goodbye.
        If delivered AndAlso Persona.AbortsUnderQrm AndAlso Not IsContest Then
            If Not _qrmFillSent Then
                _qrmFillSent = True
                r.ResponseText = Respond(Clean($"{UserCall} DE {Persona.Callsign} QRM QRM {If(Persona.SpeaksGerman, "BTE", "PSE")} AGN ? K"))
                r.IsFillRequest = True
                _LastFillElement = "RST"
                State = QsoOperatorState.WaitingFillResend
            Else
                r.ResponseText = Respond(Clean($"{UserCall} DE {Persona.Callsign} SRI QRM NIL CPI {If(StyleId = "sota", "44", "73")} SK"))
                r.AbortedByStation = True
                State = QsoOperatorState.Gone
            End If
            Return r
        End If

        ' A TU after the station's exchange still asks for what the operator never sent (the report).
        If (delivered OrElse action = QsoUserActionKind.HisCallOnly OrElse
            (action = QsoUserActionKind.Tu AndAlso HasSentExchange AndAlso Not stationRuns)) AndAlso missing.Length > 0 Then
            AskFill(r, missing)
            _targetedFill = ""
            Return r
        End If

        If delivered Then
            _LastFillElement = ""
            _targetedFill = ""
        End If

        If stationRuns Then
            ' The station ran: the operator's exchange (or TU with it) ends the QSO with its final.
            If delivered OrElse (action = QsoUserActionKind.Tu AndAlso HasHeardUserReport) Then
                If StyleId = "ragchew" AndAlso Not _infoSent AndAlso action <> QsoUserActionKind.Tu Then
                    _infoSent = True
                    r.ResponseText = Respond(_gen.BuildInfoOver(Persona, UserCall, If(heardUserName, ""), ""))
                    State = QsoOperatorState.SentInfo
                    Return r
                End If
                r.ResponseText = Respond(FinalText(isRunner:=True, userName:=heardUserName))
                r.QsoComplete = True
                State = QsoOperatorState.Done
            ElseIf action = QsoUserActionKind.Tu Then
                AskFill(r, If(IsContest, "NR", "RST"))
            End If
            Return r
        End If

        ' The station called the operator's CQ.
        If action = QsoUserActionKind.Tu Then
            If HasSentExchange Then
                r.ResponseText = If(IsContest, Nothing, Respond(FinalText(isRunner:=False, userName:=heardUserName)))
                r.QsoComplete = True
                State = QsoOperatorState.Done
            Else
                AskFill(r, If(IsContest, "NR", "RST"))
            End If
            Return r
        End If

        If delivered OrElse action = QsoUserActionKind.HisCallOnly Then
            If HasSentExchange AndAlso IsNameStyle AndAlso State = QsoOperatorState.SentExchange Then
                ' The operator's reply round: the station answers with a round of its own that
                ' hands the mic back (its station and weather first, then an acknowledgement),
                ' and keeps the QSO open for the operator's 73.
                r.ResponseText = Respond(If(_infoSent,
                    Clean($"{UserCall} DE {Persona.Callsign} R R FB {If(heardUserName, "")} {Persona.HwPhrase} {UserCall} DE {Persona.Callsign} KN"),
                    _gen.BuildInfoOver(Persona, UserCall, If(heardUserName, ""), "")))
                _infoSent = True
                State = QsoOperatorState.SentInfo
                Return r
            End If
            If HasSentExchange Then
                ' The exchange again after a fill: the station confirms and waits for TU.
                r.ResponseText = Respond(If(IsContest, "R", $"R R {Persona.ThanksWord} {UserCall} DE {Persona.Callsign} K"))
                State = QsoOperatorState.SentExchange
                Return r
            End If
            r.ResponseText = Respond(ExchangeOverTo(UserCall, first:=False, userName:=heardUserName))
            _HasSentExchange = True
            State = QsoOperatorState.SentExchange
        End If
        Return r
    End Function

    ''' <summary>A callsign the station confirmed after asking for it: it sends its exchange.</summary>
    Public Function ReactToCallConfirmed() As QsoOperatorReaction
        _snapshot = TakeSnapshot()
        Dim r As New QsoOperatorReaction()
        If HasSentExchange Then
            r.ResponseText = Respond(If(IsContest, "TU", FinalText(False, "")))
            r.QsoComplete = True
            State = QsoOperatorState.Done
        Else
            r.ResponseText = Respond(ExchangeOverTo(UserCall, first:=False))
            _HasSentExchange = True
            State = QsoOperatorState.SentExchange
        End If
        Return r
    End Function

    ''' <summary>The station's answer to a query after its final, with its goodbye again: the asked
    ''' element, a bare query the report, CL? the call; a contest station its last over or call.</summary>
    Public Function CourtesyReply(action As QsoUserActionKind, queryElement As String) As String
        ' Each answer ends with the goodbye again: the QSO is over.
        Dim bye = _gen.TuBlock(True, False, StyleId)
        Dim asked = QueryElements(queryElement)
        If asked.Count > 0 Then
            Dim part = TargetedRepeat(asked)
            If part.EndsWith(" BK") Then part = part.Substring(0, part.Length - 3)
            Return Respond(If(IsContest, part, Clean($"{part} {bye}")))
        End If
        Select Case action
            Case QsoUserActionKind.Agn, QsoUserActionKind.QuestionMark, QsoUserActionKind.NrQuery, QsoUserActionKind.HowCopy
                ' A bare query after the final asks for the report.
                If IsContest Then Return If(_lastText.Length > 0, _lastText, "")
                Return Respond(_gen.ReportExchange(Persona, StyleId))
            Case QsoUserActionKind.CallQuery
                Return If(IsContest, Persona.Callsign, Respond($"DE {Persona.Callsign} {Persona.Callsign} {bye}"))
        End Select
        Return ""
    End Function

    ''' <summary>The reply was held and never aired: the station is back where it was.</summary>
    Public Sub ReplyNotAired(previousState As QsoOperatorState)
        RestoreSnapshot(_snapshot)
        State = previousState
    End Sub

    ''' <summary>A held reply aired after all: the station is in the state that reply left it in.</summary>
    Public Sub ReplyAiredLate(heldState As QsoOperatorState)
        State = heldState
    End Sub

    ''' <summary>One 1.5 s step of silence from the operator. A station that left after a double
    ''' comes back once it has settled; a waiting station gives up when its patience is spent.
    ''' True ends the watch.</summary>
    Public Function TickAnswerRepeat(policy As ClassArenaStationPolicy, Optional afterBareCall As Boolean = False) As Boolean
        If State = QsoOperatorState.Gone Then
            _recoveryTicks += 1
            If policy Is Nothing OrElse _recoveryTicks * 1500 >= policy.DoubleRecoveryDelayMs(_rnd) Then
                State = If(_stateBeforeGone = QsoOperatorState.Idle, QsoOperatorState.AnsweredCq, _stateBeforeGone)
                _recoveryTicks = 0
                Return True
            End If
            Return False
        End If
        If State = QsoOperatorState.Done Then Return True
        _silentTicks += 1
        Dim limit = Math.Max(2, Persona.Patience) * If(afterBareCall, 2, 4)
        If _silentTicks >= limit Then
            _stateBeforeGone = State
            State = QsoOperatorState.Gone
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Over texts"

    Private Function ExchangeOverTo(otherCall As String, first As Boolean, Optional userName As String = "") As String
        If IsContest Then
            ' In the FOC Marathon a non-member working a member sends his report alone.
            If ClassQsoContentGenerator.MarathonRstOnly(Persona, Contest, _gen.UserClubMember) Then
                Return Clean(If(first, otherCall, "TU") & " " & ClassQsoContentGenerator.ContestExchangeText(Persona, Nothing, True))
            End If
            If first Then Return _gen.BuildContestExchange(Persona, Contest, otherCall, True, False)
            Return _gen.BuildContestExchange(Persona, Contest, otherCall, False, True)
        End If
        Select Case StyleId
            Case "standard", "ragchew"
                _RevealedName = True
                _RevealedQth = True
                Return _gen.BuildExchangeOver(Persona, StyleId, otherCall, If(userName, ""), Not first, first, "", Persona.QthText, True)
            Case "sota"
                Return Clean($"{otherCall} {_gen.ReportExchange(Persona, StyleId)}")
            Case Else
                Return _gen.BuildExchangeOver(Persona, StyleId, otherCall, "", Not first, first, "", "", True)
        End Select
    End Function

    Private Function FinalText(isRunner As Boolean, userName As String) As String
        If IsContest Then Return _gen.BuildContestFinal(Persona, isRunner, Contest, _gen.UserClubMember)
        Return _gen.BuildFinal(Persona, StyleId, UserCall, If(userName, ""), isRunner, "")
    End Function

    ''' <summary>The station asks for the element again and waits for it.</summary>
    Private Sub AskFill(r As QsoOperatorReaction, element As String)
        r.ResponseText = Respond(FillRequest(element))
        r.IsFillRequest = True
        _LastFillElement = element
        State = QsoOperatorState.WaitingFillResend
    End Sub

    Private Function FillRequest(element As String) As String
        If IsContest Then
            Return _gen.BuildFillRequest(element, True, Persona.SpeaksGerman,
                                         Contest.Kind = ContestExchangeKind.ArrlDx AndAlso element = "NR")
        End If
        Dim word = If(element = "REF", "REF", element)
        If Persona.SpeaksGerman Then Return Clean($"{UserCall} DE {Persona.Callsign} BTE UR {word} ? K")
        Return Clean($"{UserCall} DE {Persona.Callsign} PSE UR {word} AGN ? K")
    End Function

    Private Function RepeatText() As String
        If _lastText.Length > 0 Then Return _lastText
        If State = QsoOperatorState.Cqing Then Return CqText()
        Return AnswerText()
    End Function

    Private Shared Function QueryElements(queryElement As String) As List(Of String)
        Dim known = {"RST", "NAME", "QTH", "REF", "NR", "ZONE", "LOC", "WWL", "DOK", "PWR"}
        Return If(queryElement, "").ToUpperInvariant().
            Split({" "c, ","c, "+"c, "/"c, ";"c, "|"c}, StringSplitOptions.RemoveEmptyEntries).
            Where(Function(w) known.Contains(w)).Distinct().ToList()
    End Function

    ''' <summary>The element a station that missed the operator's over asks for: in a contest the
    ''' number (AGN for a station that is no caller) or the contest's second part, else the report
    ''' or, in the styles with them, the name or QTH.</summary>
    Private Function PickFillElement() As String
        Dim choices As New List(Of String)
        If IsContest Then
            choices.Add(If(_isCaller, "NR", "AGN"))
            Select Case Contest.Kind
                Case ContestExchangeKind.CwtNameNumber, ContestExchangeKind.FocNameNumber, ContestExchangeKind.CwOpenSerialName
                    choices.Add("NAME")
                Case ContestExchangeKind.VhfLocator
                    choices.Add("LOC")
            End Select
        Else
            choices.Add("RST")
            If IsNameStyle Then choices.AddRange({"NAME", "QTH"})
        End If
        Return choices(_rnd.Next(choices.Count))
    End Function

    ''' <summary>The asked elements, each twice, with one final BK; in a contest the asked part of
    ''' the exchange, twice.</summary>
    Private Function TargetedRepeat(elements As List(Of String)) As String
        If IsContest Then
            Dim found = elements.Select(Function(e) ClassQsoContentGenerator.ContestExchangePart(Persona, Contest, e)).
                Where(Function(x) Not String.IsNullOrEmpty(x)).Distinct().ToList()
            If found.Count = 0 Then Return _gen.BuildContestRepeat(Persona, Contest, _gen.UserClubMember)
            Dim text = String.Join(" ", found)
            Return $"{text} {text}"
        End If
        Dim parts As New List(Of String)
        For Each e In elements
            Select Case e
                Case "RST"
                    Dim rst = Persona.RstGiven.ToString(CultureInfo.InvariantCulture)
                    If Persona.PrefersCutNumbers Then rst = rst.Replace("9"c, "N"c)
                    parts.Add($"RST {rst} {rst}")
                Case "NAME"
                    parts.Add($"{Persona.NameIntro} {Persona.OpName} {Persona.OpName}")
                    _RevealedName = True
                Case "QTH"
                    parts.Add($"{Persona.QthIntro} {Persona.QthText} {Persona.QthText}")
                    _RevealedQth = True
                Case "REF"
                    parts.Add($"REF {Persona.KeyedReference} {Persona.KeyedReference}")
                Case Else
                    parts.Add(ClassQsoContentGenerator.ContestExchangeText(Persona, Contest, False))
            End Select
        Next
        Return Clean(String.Join(" ", parts) & " BK")
    End Function

    Private Shared Function Clean(text As String) As String
        Return String.Join(" ", If(text, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    Private Function TakeSnapshot() As Snapshot
        Return New Snapshot With {.LastText = _lastText, .TargetedFill = _targetedFill, .HasSentExchange = _HasSentExchange,
            .HasHeardUserReport = _HasHeardUserReport, .HasHeardUserExchange = _HasHeardUserExchange,
            .RevealedName = _RevealedName, .RevealedQth = _RevealedQth, .LastFillElement = _LastFillElement, .InfoSent = _infoSent, .QrmFillSent = _qrmFillSent}
    End Function

    Private Sub RestoreSnapshot(s As Snapshot)
        If s.LastText Is Nothing Then Return
        _lastText = s.LastText : _targetedFill = s.TargetedFill : _HasSentExchange = s.HasSentExchange
        _HasHeardUserReport = s.HasHeardUserReport : _HasHeardUserExchange = s.HasHeardUserExchange
        _RevealedName = s.RevealedName : _RevealedQth = s.RevealedQth : _LastFillElement = s.LastFillElement
        _infoSent = s.InfoSent : _qrmFillSent = s.QrmFillSent
    End Sub

#End Region

#Region "Call matching"

    ''' <summary>How far the keyed call is from the station's call: the edit distance, letters
    ''' compared without case, a ? standing for any one character.</summary>
    Public Shared Function CallMatchPenalty(sent As String, actual As String) As Integer
        Dim a = If(sent, "").Trim().ToUpperInvariant()
        Dim b = If(actual, "").Trim().ToUpperInvariant()
        Dim d(a.Length, b.Length) As Integer
        For i = 0 To a.Length : d(i, 0) = i : Next
        For j = 0 To b.Length : d(0, j) = j : Next
        For i = 1 To a.Length
            For j = 1 To b.Length
                Dim cost = If(a(i - 1) = b(j - 1) OrElse a(i - 1) = "?"c, 0, 1)
                d(i, j) = Math.Min(Math.Min(d(i - 1, j) + 1, d(i, j - 1) + 1), d(i - 1, j - 1) + cost)
            Next
        Next
        Return d(a.Length, b.Length)
    End Function

    ''' <summary>The call penalty where the operator may have keyed only a part of the call: the
    ''' best of the keyed words; a fragment of three or more characters found in the call costs 1,
    ''' of two characters 2; a ? ends a fragment that matches the call's start or end.</summary>
    Public Shared Function CallMatchPenaltyWithFragments(sent As String, actual As String) As Integer
        Dim target = If(actual, "").Trim().ToUpperInvariant()
        Dim best = Integer.MaxValue
        For Each word In If(sent, "").ToUpperInvariant().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim penalty = CallMatchPenalty(word, target)
            Dim bare = word.Trim("?"c)
            If bare.Length >= 2 AndAlso bare.Length < target.Length AndAlso target.Contains(bare) Then
                penalty = Math.Min(penalty, If(bare.Length >= 3, 1, 2))
            End If
            best = Math.Min(best, penalty)
        Next
        Return If(best = Integer.MaxValue, target.Length, best)
    End Function

    ''' <summary>The speed after a QRS request: a quarter slower, at least 10 WPM.</summary>
    Public Shared Function QrsWpm(oldWpm As Integer) As Integer
        Return Math.Max(Math.Min(oldWpm, 10), CInt(Math.Round(oldWpm * 0.75)))
    End Function

#End Region

End Class
End Namespace
