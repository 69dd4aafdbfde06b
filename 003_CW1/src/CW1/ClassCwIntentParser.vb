Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' Reads what an operator meant from the words of a keyed or typed over: a CQ, a call, an
''' exchange (report, number, name, QTH or locator), a TU, or a request such as AGN, NR? or QRL?.
''' Cut numbers (5NN, TT1, AA) count as digits; the vocabulary context names the calls and the
''' user's own data that the over is matched against.
''' </summary>
Public Module ClassCwIntentParser

    Private ReadOnly QueryWords As String() = {"RST", "NAME", "QTH", "REF", "NR", "ZONE", "LOC", "WWL", "DOK", "PWR"}
    ' TUEE and 73TU: the sign-off keyed without a word gap.
    Private ReadOnly TuWords As String() = {"TU", "TNX", "TKS", "73", "QSL", "EE", "TUEE", "73TU"}
    Private ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "CQ", "TEST", "DE", "K", "KN", "BK", "R", "RR", "TU", "TNX", "TKS", "73", "QSL", "TUEE", "73TU", "AGN", "RPT", "PSE",
        "QRL", "QSY", "QRS", "QRQ", "HW", "B4", "UR", "RST", "NAME", "QTH", "OP", "NR", "LOC", "ZONE", "REF",
        "DOK", "PWR", "WWL", "CALL", "CL", "ES", "IS", "HR", "CFM", "?", "EE", "SRI", "QRZ"}

    ''' <summary>The over as the operator meant it.</summary>
    Public Function Parse(tokens As List(Of CwToken), context As CwVocabularyContext) As CwParsedTransmission
        Dim ctx = If(context, New CwVocabularyContext())
        Dim words = If(tokens, New List(Of CwToken)()).
            Select(Function(t) If(t?.Text, "").Trim().ToUpperInvariant()).
            Where(Function(w) w.Length > 0).ToList()
        Dim result As New CwParsedTransmission With {.RawText = String.Join(" ", words)}
        If words.Count = 0 Then Return result

        Dim userCall = If(ctx.UserCall, "").Trim().ToUpperInvariant()
        Dim userName = If(ctx.UserName, "").Trim().ToUpperInvariant()
        Dim locatorStyle = ctx.StyleId = "marconi" OrElse Not String.IsNullOrWhiteSpace(ctx.UserLocator)
        Dim candidates = New List(Of String)(If(ctx.CandidateCalls, New List(Of String)()))
        If Not String.IsNullOrWhiteSpace(ctx.PartnerCall) AndAlso Not candidates.Contains(ctx.PartnerCall) Then candidates.Insert(0, ctx.PartnerCall)

        Dim cqAt = -1, tuAt = -1
        Dim agn = False, howCopy = False, b4 = False, qrl = False, qsy = False, bareQuestion = False, callQuery = False
        Dim queried As New List(Of String)
        Dim i = 0
        While i < words.Count
            Dim w = words(i)
            Dim nextWord = If(i + 1 < words.Count, words(i + 1), "")
            Dim bare = w.TrimEnd("?"c)
            Dim asks = w.EndsWith("?") OrElse nextWord = "?"
            Select Case True
                Case w = "CQ" OrElse bare = "QRZ" OrElse (w = "TEST" AndAlso cqAt < 0 AndAlso words.Contains(userCall)) OrElse IsGluedCq(w)
                    If cqAt < 0 Then cqAt = i
                Case TuWords.Contains(w) OrElse (w = "R" AndAlso TuWords.Contains(nextWord))
                    If tuAt < 0 Then tuAt = i
                Case bare = "QRL"
                    qrl = True
                Case bare = "QSY"
                    qsy = True
                Case bare = "B4"
                    b4 = True
                Case bare = "HW"
                    howCopy = True
                Case (w = "QRS" OrElse w = "QRQ") AndAlso nextWord <> "?"
                    If result.SpeedRequest.Length = 0 Then result.SpeedRequest = w
                Case bare = "AGN" OrElse bare = "RPT"
                    agn = True
                Case w = "?"
                    bareQuestion = True
                Case (bare = "CALL" OrElse bare = "CL") AndAlso asks
                    callQuery = True
                Case QueryWords.Contains(bare) AndAlso (asks OrElse words.Contains("AGN") OrElse words.Contains("AGN?"))
                    If Not queried.Contains(bare) Then queried.Add(bare)
                Case (w = "NAME" OrElse w = "OP") AndAlso nextWord.Length > 0 AndAlso Not Keywords.Contains(nextWord)
                    result.NameValue = nextWord
                    i += 1
                Case (w = "QTH" OrElse w = "LOC") AndAlso nextWord.Length > 0 AndAlso Not Keywords.Contains(nextWord)
                    result.QthValue = nextWord
                    i += 1
                Case userCall.Length > 0 AndAlso bare = userCall
                    result.OwnCallText = bare
                Case userName.Length > 0 AndAlso w = userName
                    result.NameValue = w
                Case locatorStyle AndAlso IsLocator(w)
                    If result.QthValue.Length = 0 Then result.QthValue = w
                Case Else
                    ReadExchangeOrCall(w, i, tuAt, candidates, result)
            End Select
            i += 1
        End While

        result.HasExchangeContent = result.Rst.Length > 0 OrElse result.NumericExchangeValue.Length > 0 OrElse
                                    result.NameValue.Length > 0 OrElse result.QthValue.Length > 0
        result.TuBeforeCq = tuAt >= 0 AndAlso cqAt > tuAt
        result.QueryElement = String.Join(" ", queried)
        result.Action = ActionOf(result, cqAt >= 0, tuAt >= 0, agn OrElse (queried.Count > 0 AndAlso Not queried.SequenceEqual({"NR"})),
                                 howCopy, b4, qrl, qsy, bareQuestion, callQuery, queried.Count > 0)
        Annotate(result)
        Return result
    End Function

    ''' <summary>CQ keyed without the word gap before a call (CQDL2CC, CQDEDL2CC): a CQ, and no call.</summary>
    Private Function IsGluedCq(w As String) As Boolean
        If Not w.StartsWith("CQ") OrElse w.Length < 5 Then Return False
        Dim rest = w.Substring(2)
        If rest.StartsWith("DE") AndAlso ExtractCallsignBody(rest.Substring(2)) IsNot Nothing Then Return True
        Return ExtractCallsignBody(rest) IsNot Nothing
    End Function

    ''' <summary>One word that is no keyword: a report, a number, a call or a fragment of one.</summary>
    Private Sub ReadExchangeOrCall(w As String, index As Integer, tuAt As Integer, candidates As List(Of String), result As CwParsedTransmission)
        Dim rst As String = ""
        If result.Rst.Length = 0 AndAlso TryReadRst(w, rst) Then
            result.Rst = rst
            Return
        End If
        Dim number As String = ""
        If result.NumericExchangeValue.Length = 0 AndAlso TryReadNumber(w, number) Then
            result.NumericExchangeValue = number
            Return
        End If
        If IsCommonCwWord(w) Then Return
        Dim bare = w.TrimEnd("?"c)
        If bare.Length = 0 Then Return
        Dim isCall = ExtractCallsignBody(bare) IsNot Nothing
        ' A report keyed straight onto the call (LZ5KW5NN): the call, then the report.
        Dim glued = Regex.Match(bare, "^(.+)([1-5E][1-9N][1-9N])$")
        If Not isCall AndAlso glued.Success AndAlso result.Rst.Length = 0 AndAlso
           ExtractCallsignBody(glued.Groups(1).Value) = glued.Groups(1).Value Then
            ReadExchangeOrCall(glued.Groups(1).Value, index, tuAt, candidates, result)
            TryReadRst(glued.Groups(2).Value, rst)
            result.Rst = rst
            Return
        End If
        If isCall AndAlso Not w.EndsWith("?") Then
            If tuAt >= 0 AndAlso index > tuAt Then
                result.SignOffCallText = bare
            ElseIf result.PartnerCallText.Length = 0 Then
                result.PartnerCallText = bare
            End If
        ElseIf w.EndsWith("?") OrElse (bare.Length >= 2 AndAlso candidates.Any(Function(c) FragmentMatchesCall(bare, c))) Then
            ' A part of a call: the query for the rest of it.
            If result.PartnerCallText.Length = 0 Then result.PartnerCallText = bare & "?"
        End If
    End Sub

    Private Function ActionOf(p As CwParsedTransmission, cq As Boolean, tu As Boolean, agn As Boolean, howCopy As Boolean,
                              b4 As Boolean, qrl As Boolean, qsy As Boolean, bareQuestion As Boolean,
                              callQuery As Boolean, queried As Boolean) As QsoUserActionKind
        If cq Then Return QsoUserActionKind.Cq
        If qrl Then Return QsoUserActionKind.Qrl
        If qsy Then Return QsoUserActionKind.Qsy
        If callQuery Then Return QsoUserActionKind.CallQuery
        If howCopy Then Return QsoUserActionKind.HowCopy
        If b4 Then Return QsoUserActionKind.B4
        If agn Then Return QsoUserActionKind.Agn
        If queried Then Return QsoUserActionKind.NrQuery
        If p.PartnerCallText.Length > 0 Then
            If p.HasExchangeContent Then Return QsoUserActionKind.HisCallAndExchange
            If tu Then Return QsoUserActionKind.Tu
            Return QsoUserActionKind.HisCallOnly
        End If
        If p.HasExchangeContent Then Return QsoUserActionKind.ExchangeOnly
        If tu Then Return QsoUserActionKind.Tu
        If p.OwnCallText.Length > 0 Then Return QsoUserActionKind.MyCall
        If bareQuestion Then Return QsoUserActionKind.QuestionMark
        If p.SpeedRequest.Length > 0 Then Return QsoUserActionKind.Agn
        Return QsoUserActionKind.Other
    End Function

    Private Sub Annotate(p As CwParsedTransmission)
        If p.PartnerCallText.Length > 0 Then p.Annotations.Add("CALL " & p.PartnerCallText)
        If p.Rst.Length > 0 Then p.Annotations.Add("RST " & p.Rst)
        If p.NumericExchangeValue.Length > 0 Then p.Annotations.Add("NR " & p.NumericExchangeValue)
        If p.NameValue.Length > 0 Then p.Annotations.Add("NAME " & p.NameValue)
        If p.QthValue.Length > 0 Then p.Annotations.Add("QTH " & p.QthValue)
        If p.QueryElement.Length > 0 Then p.Annotations.Add("ASKS " & p.QueryElement)
        If p.SpeedRequest.Length > 0 Then p.Annotations.Add("ASKS " & p.SpeedRequest)
    End Sub

    ''' <summary>What the over was read as, in one line for the operator.</summary>
    Public Function DescribeForOperator(parsed As CwParsedTransmission) As String
        If parsed Is Nothing Then Return ""
        Dim what As String
        Select Case parsed.Action
            Case QsoUserActionKind.Cq : what = "CQ"
            Case QsoUserActionKind.MyCall : what = "MY CALL"
            Case QsoUserActionKind.HisCallOnly : what = "HIS CALL " & parsed.PartnerCallText
            Case QsoUserActionKind.HisCallAndExchange : what = "HIS CALL " & parsed.PartnerCallText & " + EXCHANGE"
            Case QsoUserActionKind.ExchangeOnly : what = "EXCHANGE"
            Case QsoUserActionKind.Tu : what = "TU"
            Case QsoUserActionKind.Agn : what = "AGN"
            Case QsoUserActionKind.QuestionMark : what = "?"
            Case QsoUserActionKind.CallQuery : what = "CALL?"
            Case QsoUserActionKind.NrQuery : what = parsed.QueryElement & "?"
            Case QsoUserActionKind.HowCopy : what = "HW?"
            Case QsoUserActionKind.B4 : what = "B4"
            Case QsoUserActionKind.Qrl : what = "QRL?"
            Case QsoUserActionKind.Qsy : what = "QSY"
            Case Else : what = "NOT UNDERSTOOD"
        End Select
        Return what.Trim()
    End Function

    ''' <summary>The word's Morse elements, one dot/dash group a character, blank-separated.</summary>
    Public Function ElementsForText(text As String) As String
        Return String.Join(" ", If(text, "").ToUpperInvariant().
            Select(Function(c) PatternForChar(c.ToString())).Where(Function(p) p.Length > 0))
    End Function

    ''' <summary>Whether a fragment (with or without its "?") is a part of the call.</summary>
    Public Function FragmentMatchesCall(fragment As String, callsign As String) As Boolean
        Dim f = If(fragment, "").Trim().TrimEnd("?"c).ToUpperInvariant()
        Dim c = If(callsign, "").Trim().ToUpperInvariant()
        If f.Length = 0 OrElse c.Length = 0 OrElse IsCommonCwWord(f) OrElse Keywords.Contains(f) Then Return False
        Return c.Contains(f)
    End Function

    ''' <summary>A signal report, cut or not (5NN, ENN, 599, 579), as digits.</summary>
    Public Function TryReadRst(token As String, ByRef rst As String) As Boolean
        Dim t = If(token, "").Trim().ToUpperInvariant()
        If Not Regex.IsMatch(t, "^[1-5E][1-9N][1-9N]$") Then Return False
        rst = t.Replace("E"c, "5"c).Replace("N"c, "9"c)
        Return True
    End Function

    ''' <summary>A number in digits or cut letters (T or O = 0, N = 9, A = 1), as digits.</summary>
    Private Function TryReadNumber(token As String, ByRef number As String) As Boolean
        Dim t = If(token, "").Trim().ToUpperInvariant()
        If Not Regex.IsMatch(t, "^[0-9TONA]+$") Then Return False
        If Not t.Any(AddressOf Char.IsDigit) AndAlso (t.Length < 2 OrElse IsCommonCwWord(t)) Then Return False
        number = t.Replace("T"c, "0"c).Replace("O"c, "0"c).Replace("N"c, "9"c).Replace("A"c, "1"c)
        Return True
    End Function

    Private Function IsLocator(word As String) As Boolean
        Return Regex.IsMatch(word, "^[A-R]{2}[0-9]{2}([A-X]{2})?$")
    End Function

    Private Function Words(phrase As String) As String()
        Return If(phrase, "").ToUpperInvariant().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>Whether the over carries a number besides its report: a serial in any cut style.</summary>
    Public Function CarriesNumericExchange(text As String) As Boolean
        Dim reportSeen = False
        For Each w In Words(text)
            Dim value As String = ""
            If Not reportSeen AndAlso TryReadRst(w, value) Then
                reportSeen = True
            ElseIf TryReadNumber(w, value) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>The words of an over that may carry its exchange, each with whether it stands right
    ''' behind the report or the question for it (NR, R): a report keyed together with a code
    ''' ("5NNKW", "ENNK") gives the code behind it; the reports themselves are left out.</summary>
    Private Function ExchangeWords(phrase As String) As List(Of (Word As String, Behind As Boolean))
        Dim result As New List(Of (Word As String, Behind As Boolean))
        Dim rst As String = ""
        Dim behind = False
        For Each w In Words(phrase)
            If TryReadRst(w, rst) Then
                behind = True
            ElseIf w.Length > 3 AndAlso TryReadRst(w.Substring(0, 3), rst) AndAlso ClassCwMorseCode.ExtractCallsignBody(w) <> w Then
                result.Add((w.Substring(3), True))
                behind = False
            Else
                result.Add((w, behind))
                behind = w = "NR" OrElse w = "R"
            End If
        Next
        Return result
    End Function

    ''' <summary>Whether a word of the over is a code that the test accepts (state, oblast, DOK):
    ''' never a call, and a CW word (DE, OK, ON) only right behind the report or NR; with
    ''' allowDigits False a code holds letters only.</summary>
    Public Function CarriesExchangeCode(phrase As String, isCode As Func(Of String, Boolean), allowDigits As Boolean) As Boolean
        For Each x In ExchangeWords(phrase)
            Dim w = x.Word
            If ClassCwMorseCode.ExtractCallsignBody(w) IsNot Nothing Then Continue For
            If IsCommonCwWord(w) AndAlso Not x.Behind Then Continue For
            If Not allowDigits AndAlso w.Any(AddressOf Char.IsDigit) Then Continue For
            If isCode(w) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Whether the over carries a power: a number (cut or not) after the report, KW or
    ''' watts such as 100W, 1K, and K where it is no over prosign: behind the report or NR, or
    ''' alone as the answer to NR?.</summary>
    Public Function CarriesPowerWord(phrase As String) As Boolean
        Dim candidates = ExchangeWords(phrase)
        Return candidates.Any(Function(x) x.Word = "KW" OrElse Regex.IsMatch(x.Word, "^[0-9TONA]+K?W$") OrElse
                                          Regex.IsMatch(x.Word, "^[0-9][0-9TONA]*K$") OrElse
                                          (x.Word = "K" AndAlso (x.Behind OrElse Words(phrase).Length = 1))) OrElse
               CarriesNumericExchange(phrase)
    End Function

    ''' <summary>Whether the over's last word, closing words (TU, BK, 73) aside, fills the slot with
    ''' a code the test accepts (never a call).</summary>
    Public Function CarriesSlotCode(phrase As String, isCode As Func(Of String, Boolean)) As Boolean
        Dim ws = Words(phrase).ToList()
        While ws.Count > 0 AndAlso {"TU", "BK", "73", "TNX", "TKS"}.Contains(ws(ws.Count - 1))
            ws.RemoveAt(ws.Count - 1)
        End While
        If ws.Count = 0 Then Return False
        Dim last = ws(ws.Count - 1)
        Return ClassCwMorseCode.ExtractCallsignBody(last) Is Nothing AndAlso isCode(last)
    End Function

End Module
End Namespace
