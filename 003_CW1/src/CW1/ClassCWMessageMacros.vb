' Builds the CW function-key message sets for each QSO style, expands placeholders in a key
' message into text ready to send, and advises what Enter should do. GetKeySet starts from
' GetDefaultKeySet and overlays user texts by position. ExpandMacros turns a message and a
' QsoMacroContext into text plus wipe and log flags. AdviseEnter reads an EsmState and picks an
' action, and FKeyIndexForAction maps that action to a slot in the default key order, so
' reordering keys in GetDefaultKeySet changes what Enter sends.
Namespace CW1
Public Class QsoMacroContext
    Public Property MyCall As String = ""
    Public Property MyName As String = ""
    Public Property MyQth As String = ""
    Public Property HisCall As String = ""
    Public Property LastLoggedCall As String = ""
    Public Property SentRst As String = "599"
    ''' <summary>
    ''' Substituted for {EXCH} before every other placeholder, so it may itself contain placeholders
    ''' such as {SENTRST} or #.
    ''' </summary>
    Public Property ExchangeTemplate As String = ""
    Public Property SerialNumber As Integer = 1
    Public Property MyZone As String = "14"
    Public Property MyItu As String = "28"
    Public Property MyNumber As String = "1"
    Public Property MyLoc As String = ""
    Public Property MyState As String = ""
    Public Property MyPower As String = ""
    ''' <summary>
    ''' ExpandMacros uses this for serial formatting and RST cutting, and builds a fresh default
    ''' when it is Nothing.
    ''' </summary>
    Public Property CutStyle As New QsoCutNumberStyle()
    Public Property MyOblast As String = ""
    Public Property MyDok As String = ""
End Class
''' <summary>
''' Wipe and Log are true when {WIPE} or {LOG} appeared in the expanded template; both tokens are
''' removed from Text.
''' </summary>
Public Class QsoMacroResult
    Public Property Text As String = ""
    Public Property Wipe As Boolean
    Public Property Log As Boolean
End Class
''' <summary>
''' Snapshot of the entry state read by AdviseEnter; the two PartnerAwaits flags take priority over
''' all the others.
''' </summary>
Public Class EsmState
    Public Property IsRunMode As Boolean
    Public Property CallsignEmpty As Boolean
    Public Property ExchangeValid As Boolean
    Public Property HisCallSent As Boolean
    Public Property ExchSent As Boolean
    Public Property TuSent As Boolean
    Public Property IsDupe As Boolean
    Public Property CursorInExchange As Boolean
    Public Property PartnerAwaitsFill As Boolean
    Public Property PartnerAwaitsFinal As Boolean
End Class
Public Module ClassCwMessageMacros
    Public Function GetDefaultKeySet(style As QsoStyleDefinition, runMode As Boolean) As QsoFunctionKeySet
        Dim cqTemplate As String
        ' Contest styles send the exchange twice on the Repeat key; other styles send it once.
        Dim repeatTemplate As String = "{EXCH}"
        If style.IsContest Then
            repeatTemplate = "{EXCH} {EXCH}"
            Select Case style.Contest.Kind
                Case ContestExchangeKind.SignalReport : cqTemplate = "CQ CQ {MYCALL}"
                Case ContestExchangeKind.CwtNameNumber : cqTemplate = "CQ CWT {MYCALL}"
                Case ContestExchangeKind.CwOpenSerialName : cqTemplate = "CQ CWO {MYCALL}"
                Case ContestExchangeKind.WpxSerial
                    cqTemplate = If(style.Id = "mwc", "CQ MWC {MYCALL}", "CQ TEST {MYCALL} {MYCALL} TEST")
                Case ContestExchangeKind.FocNameNumber
                    cqTemplate = If(style.Id = "focbw", "CQ BW {MYCALL}", "CQ FOC {MYCALL}")
                Case Else : cqTemplate = "CQ TEST {MYCALL} {MYCALL} TEST"
            End Select
        Else
            cqTemplate = If(style.Id = "ragchew", "CQ CQ CQ DE {MYCALL} {MYCALL} K", "CQ CQ DE {MYCALL} {MYCALL} K")
        End If
        ' Fixed order of 12 keys: 0 Cq or Qrl?, 1 Exch, 2 Tu, 3 MyCall, 4 HisCall, 5 and 6
        ' style-dependent, 7 Agn?, 8 Nr?, 9 Call?, 10 and 11 Wipe. GetKeySet and
        ' FKeyIndexForAction rely on these positions.
        Dim keys As New List(Of QsoFunctionKey)
        If runMode Then
            keys.Add(New QsoFunctionKey("Cq", cqTemplate))
        Else
            keys.Add(New QsoFunctionKey("Qrl?", "QRL? DE {MYCALL}"))
        End If
        keys.Add(New QsoFunctionKey("Exch", "{EXCH}"))
        keys.Add(New QsoFunctionKey("Tu", If(style.IsContest AndAlso runMode, "TU {MYCALL}", "TU")))
        keys.Add(New QsoFunctionKey("MyCall", "{MYCALL}"))
        ' "!" expands to the partner's call in ExpandMacros.
        keys.Add(New QsoFunctionKey("HisCall", "!"))
        ' Only the standard style gets Name and Qth at slots 5 and 6; every other style gets
        ' Repeat and ? there.
        If style.Id = "standard" Then
            keys.Add(New QsoFunctionKey("Name", "NAME {NAME}"))
            keys.Add(New QsoFunctionKey("Qth", "QTH {QTH}"))
        Else
            keys.Add(New QsoFunctionKey("Repeat", repeatTemplate))
            keys.Add(New QsoFunctionKey("?", "?"))
        End If
        keys.Add(New QsoFunctionKey("Agn?", "AGN?"))
        keys.Add(New QsoFunctionKey("Nr?", "NR?"))
        keys.Add(New QsoFunctionKey("Call?", "CL?"))
        keys.Add(New QsoFunctionKey("Wipe", "{WIPE}"))
        keys.Add(New QsoFunctionKey("Wipe", "{WIPE}"))
        Return New QsoFunctionKeySet() With {.Keys = keys}
    End Function
    Public Function GetKeySet(style As QsoStyleDefinition, runMode As Boolean, custom As IList(Of String)) As QsoFunctionKeySet
        Dim ks = GetDefaultKeySet(style, runMode)
        If custom Is Nothing Then Return ks
        ' Custom texts replace keys by position. A list of 5 entries changes keys 0 to 4 and
        ' leaves the rest at their defaults; entries past the key count are ignored here.
        For i = 0 To Math.Min(custom.Count, ks.Keys.Count) - 1
            Dim c = If(custom(i), "")
            ' In the standard style, a changed slot 5 or 6 is relabelled from its new text. For
            ' example, "{EXCH} {EXCH}" replacing "NAME {NAME}" gets the label "Repeat".
            If style.Id = "standard" AndAlso (i = 5 OrElse i = 6) Then
                If c <> ks.Keys(i).Message Then
                    ks.Keys(i).Label = If(c = "{EXCH}" OrElse c = "{EXCH} {EXCH}", "Repeat",
                                       If(c = "?", "?", "Custom"))
                End If
            End If
            ' A default Wipe key whose custom text drops {WIPE} loses its Wipe label: it gets a
            ' blank label when the text is blank, otherwise "Custom".
            If ks.Keys(i).Message.Contains("{WIPE}") AndAlso Not c.Contains("{WIPE}") Then
                ks.Keys(i).Label = If(String.IsNullOrWhiteSpace(c), "", "Custom")
            End If
            ' The message is always overwritten, so a Nothing entry leaves the key with an empty
            ' message.
            ks.Keys(i).Message = c
        Next
        ' Entry 12 lies past the 12 keys and carries an exchange override instead of a key
        ' message.
        If custom.Count >= 13 AndAlso Not String.IsNullOrWhiteSpace(custom(12)) Then
            ks.ExchangeOverride = custom(12)
        End If
        Return ks
    End Function
    Public Function ToCutNumbers(digits As String) As String
        If digits Is Nothing Then Return ""
        ' Cut numbers: "599" becomes "5NN" and "100" becomes "1TT".
        Return digits.Replace("9"c, "N"c).Replace("0"c, "T"c)
    End Function
    Public Function ExpandMacros(template As String, ctx As QsoMacroContext) As QsoMacroResult
        Dim result As New QsoMacroResult()
        If template Is Nothing Then Return result
        Dim t = template
        If t.Contains("{EXCH}") Then t = t.Replace("{EXCH}", If(ctx.ExchangeTemplate, ""))
        ' When the call field is blank, the last logged call is used, so messages can still name
        ' the station just worked.
        Dim hisCall = If(String.IsNullOrWhiteSpace(ctx.HisCall), ctx.LastLoggedCall, ctx.HisCall)
        Dim sentRst = If(String.IsNullOrWhiteSpace(ctx.SentRst), "599", ctx.SentRst.Trim())
        Dim cut = If(ctx.CutStyle, New QsoCutNumberStyle())
        Dim serial = cut.FormatSerial(ctx.SerialNumber)
        ' The flags are read after {EXCH} expansion, so a {WIPE} or {LOG} inside the exchange
        ' template also sets them.
        result.Wipe = t.Contains("{WIPE}")
        result.Log = t.Contains("{LOG}")
        t = t.Replace("{WIPE}", "").Replace("{LOG}", "")
        ' The braced placeholders go first and the one-character shorthands #, * and ! last, so
        ' the shorthands also apply to text inserted by earlier replacements. {MYRDX}, {MYDOKNR}
        ' and {MYWAG} fall back to the formatted serial when the oblast or DOK is empty.
        t = t.Replace("{MYCALL}", ctx.MyCall).Replace("{HISCALL}", hisCall).
              Replace("{SENTRSTCUT}", cut.Cut(sentRst)).Replace("{SENTRST}", sentRst).
              Replace("{MYNAME}", ctx.MyName).Replace("{MYQTH}", ctx.MyQth).
              Replace("{NAME}", ctx.MyName).Replace("{QTH}", ctx.MyQth).
              Replace("{MYZONE}", ctx.MyZone).Replace("{MYITU}", ctx.MyItu).
              Replace("{MYNR}", ctx.MyNumber).Replace("{MYLOC}", ctx.MyLoc).
              Replace("{MYSTATE}", ctx.MyState).Replace("{MYPWR}", ctx.MyPower).
              Replace("{MYRDX}", If(String.IsNullOrEmpty(ctx.MyOblast), serial, ctx.MyOblast)).
              Replace("{MYDOKNR}", If(String.IsNullOrEmpty(ctx.MyDok), serial, ctx.MyDok)).
              Replace("{MYWAG}", If(String.IsNullOrEmpty(ctx.MyDok), serial, ctx.MyDok)).
              Replace("{MYDOK}", If(ctx.MyDok, "")).
              Replace("#", serial).Replace("*", ctx.MyCall).
              Replace("!", hisCall)
        ' Collapses the gaps left by removed tokens, so "TU {MYCALL} {LOG}" with an empty call
        ' becomes "TU".
        result.Text = String.Join(" ", t.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
        Return result
    End Function
    ''' <summary>
    ''' Checks are ordered by priority: the first matching condition decides, and requests the
    ''' partner is waiting on come before the mode logic.
    ''' </summary>
    Public Function AdviseEnter(state As EsmState) As EsmActionKind
        If state.PartnerAwaitsFill Then Return EsmActionKind.SendExch
        If state.PartnerAwaitsFinal Then Return EsmActionKind.SendTu
        If state.IsRunMode Then
            If state.CallsignEmpty Then Return EsmActionKind.SendCq
            If state.IsDupe AndAlso Not state.ExchangeValid Then Return EsmActionKind.SendB4
            ' When the cursor is in the exchange, the call was sent and the exchange is valid, an
            ' unsent exchange is not re-sent. With TuSent false, the state reaches SendTuAndLog.
            Dim resendAll = state.CursorInExchange AndAlso state.HisCallSent AndAlso state.ExchangeValid
            If Not state.ExchSent AndAlso Not resendAll Then Return EsmActionKind.SendHisCallAndExch
            If Not state.ExchangeValid Then Return EsmActionKind.SendAgn
            If state.TuSent Then Return EsmActionKind.LogOnly
            Return EsmActionKind.SendTuAndLog
        End If
        ' Search-and-pounce branch: the own call is sent until the partner's call was sent and the
        ' exchange is valid.
        If state.CallsignEmpty Then Return EsmActionKind.SendMyCall
        ' A dupe in search-and-pounce yields no action at all.
        If state.IsDupe Then Return EsmActionKind.None
        If Not state.HisCallSent Then Return EsmActionKind.SendMyCall
        If Not state.ExchangeValid Then Return EsmActionKind.SendMyCall
        If Not state.ExchSent Then Return EsmActionKind.SendExchAndLog
        Return EsmActionKind.LogOnly
    End Function
    ''' <summary>
    ''' Returns a slot in the default key order, or -1 when no key applies (B4, LogOnly, None).
    ''' SendExch and SendExchAndLog both use the Exch key; logging is left to the caller.
    ''' </summary>
    Public Function FKeyIndexForAction(action As EsmActionKind) As Integer
        Select Case action
            Case EsmActionKind.SendCq : Return 0
            Case EsmActionKind.SendHisCallAndExch : Return 4
            Case EsmActionKind.SendAgn : Return 7
            Case EsmActionKind.SendMyCall : Return 3
            Case EsmActionKind.SendExchAndLog : Return 1
            Case EsmActionKind.SendTuAndLog : Return 2
            Case EsmActionKind.SendB4 : Return -1
            Case EsmActionKind.SendExch : Return 1
            Case EsmActionKind.SendTu : Return 2
            Case Else : Return -1
        End Select
    End Function
End Module
End Namespace
