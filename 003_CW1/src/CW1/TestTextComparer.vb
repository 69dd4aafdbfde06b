' Runs one manual comparison of a long expected group text against a short received line. It
' copies a summary of the CompareResult counters and alignment details to the clipboard, then
' opens FormAlignment with the same result.
Imports System.Text

Namespace CW1
Module TestTextComparer
    Public Sub RunTest()
        ' Trim strips only leading and trailing whitespace, so the inner spaces and the bracketed
        ' part still reach the comparer.
        Dim received As String = "einxs<ka> gaegjbmkwk oglka z".Trim()
        Dim expected As String = "IINXS GAEGJ BMKWK OGLKA ZEXFY YIVGU YZYOE EOVYE QZRYX VRPJK ULZVE DLIZT XEYML BNVSF AKNGK ANZHC GTMVZ NZDKA TFWEG LBFNV HWWDJ KXTLE QMAWM ESCMX CKKRM UNJZY YHLMV KWIMO QFRGJ GFARB TZSQT WLFQO XOTMF JAOBC IKPXG WSEIF PNRYF YOVSY ZRRYR CMFAA GRZPT IJVJW EHWLZ JWVHG UEVCC QSRGE KNDHY XOCEW PTMWU SUGYH FQXTG CWWMD PSPEM QDPMB VTRKR ARYIK WMSYY TPJBW BRQAG WEIKD OFUXL MYMCG LXOBG DZQGS AUNPZ EDQEU VJOEW RSVMM UDHVK EDOUD XNCSD UREXH JIIHK CIJFP KDETX XMSFV AOWBX HHVBC ZOXFD MVAKI VUJES TJIVF HYYCG ULGJC UMHDP WFZQK CMIWZ GESID YYAVU BPVYI AOQHN IMGOW OKRKD UQCDZ PTYGE VMLIO GKAHJ NWAIQ TYEMP OHPRA"

        Dim comp As New CW1.TextComparer()
        ' Expected is passed first and received second; the report labels FirstLength as expected
        ' and SecondLength as actual, so swapping the arguments would swap those two lines.
        Dim res As CW1.CompareResult = comp.Compare(expected, received, False, Nothing)

        ' Erzeuge Debug-Infos zum Kopieren in die Zwischenablage
        Dim sb As New Text.StringBuilder()
        sb.AppendLine("Test Vergleich:")
        sb.AppendLine($"Sent non-space: {res.SentNonSpaceCount}")
        sb.AppendLine($"Matched: {res.MatchedCount}")
        sb.AppendLine($"Errors total: {res.Errors}")
        sb.AppendLine($"wrong chars (wrong pos): {res.Mismatches}")
        sb.AppendLine($"additional chars: {res.AdditionalSentCount}")
        sb.AppendLine($"Missing (deletions): {res.Missing}")
        sb.AppendLine($"LastCorrectPosition: {res.LastCorrectPosition}")
        sb.AppendLine($"L1 erwartet: {res.FirstLength}")
        sb.AppendLine($"L2 tatsächlich: {res.SecondLength}")
        sb.AppendLine($"{received}")

        sb.AppendLine($"{res.AlignmentDetails}")

        Dim txt As String = sb.ToString()
        ' A clipboard failure is swallowed so that the form below still opens; only the copied
        ' report is lost.
        Try
            My.Computer.Clipboard.SetText(txt)
        Catch ex As Exception
        End Try

        Dim form As New FormAlignment()
        form.ShowResult(res, received, "")
    End Sub
End Module
End Namespace
