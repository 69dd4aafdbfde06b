Imports System.Threading

Namespace CW1
''' <summary>The user's over handed straight to the pile, as keyed; the bare power answer and
''' the report that closes with a TU.</summary>
Partial Public Class ClassContestArenaEngine

    ''' <summary>An over of the user's station as keyed: the pool reacts to its action, its call and
    ''' the exchange, report or speed request it carries.</summary>
    Friend Function StationSpeaksInOver(action As QsoUserActionKind, sentCall As String, overText As String) As Task
        Dim ct = If(_sessionCts IsNot Nothing, _sessionCts.Token, CancellationToken.None)
        Dim numeric = ClassCwIntentParser.CarriesNumericExchange(overText) OrElse
                      (_cfg IsNot Nothing AndAlso _cfg.OverCarriesExchangeWord(overText))
        Return ReactToUserActionAsync(action, sentCall, ct, overSentNumeric:=numeric, overText:=overText)
    End Function

    Friend Function StationSpeaksInOver(action As QsoUserActionKind, overText As String) As Task
        Return StationSpeaksInOver(action, "", overText)
    End Function

    ''' <summary>ARRL DX on the DX side: a bare K answers the caller's NR? or PWR? with a power of
    ''' 1000 W.</summary>
    Private Function BarePowerAnswer(pool As ClassContestCallerPool, overText As String) As Boolean
        If Not IsArrlDx OrElse _arrlUserIsWve Then Return False
        Dim power = If(_cfg?.MyPower, "").Trim().ToUpperInvariant()
        If power <> "1000" AndAlso power <> "1K" AndAlso power <> "K" AndAlso power <> "KW" Then Return False
        Return OverWords(overText).SequenceEqual({"K"}) AndAlso pool.ActiveCaller?.Op.LastFillElement = "NR"
    End Function

    ''' <summary>In a run, the report re-sent with a TU to a caller that sent his exchange closes
    ''' the QSO: the TU is what the over carries.</summary>
    Private Function ReportClosesWithTu(pool As ClassContestCallerPool, action As QsoUserActionKind, overText As String) As Boolean
        If action <> QsoUserActionKind.ExchangeOnly OrElse Not EffectiveRunMode Then Return False
        Dim last = OverWords(overText).LastOrDefault()
        If last <> "TU" AndAlso last <> "TNX" Then Return False
        Dim active = pool.ActiveCaller
        Return active IsNot Nothing AndAlso active.Op.HasSentExchange
    End Function

End Class
End Namespace
