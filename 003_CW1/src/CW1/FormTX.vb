Namespace CW1
''' <summary>
''' TX training: the reference text of the chosen category is keyed within the time the rules
''' give (IARU HST or German DTM). The decoder's text comes in through OnDecodedTextReceived and
''' is scored live in the Live Results window; when the time is up the attempt is assessed,
''' saved as a result file and can be analysed, replayed and imported again.
''' </summary>
Public Class FormTX
    Inherits ClassRemoteControlV2FormBase

    Friend ReadOnly CmbCategory As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(16, 52), .Width = 130}
    Friend ReadOnly BtnStart As New Button With {.Text = "Start", .Location = New Point(156, 50), .Width = 90}
    Friend ReadOnly BtnImport As New Button With {.Text = "Import…", .Location = New Point(256, 50), .Width = 90}
    Friend ReadOnly BtnResultAnalysis As New Button With {.Text = "Analysis", .Location = New Point(356, 50), .Width = 90, .Enabled = False}
    Friend ReadOnly ChkShowLiveResults As New CheckBox With {.Text = "Show Live Results", .Location = New Point(460, 54), .AutoSize = True}
    Friend ReadOnly LblRules As New Label With {.Location = New Point(16, 84), .AutoSize = True}
    Friend ReadOnly LblTime As New Label With {.Location = New Point(300, 84), .AutoSize = True}
    Friend ReadOnly TxtReference As New TextBox With {.Multiline = True, .ReadOnly = True, .Location = New Point(16, 108), .Size = New Size(620, 90), .Font = New Font(FontFamily.GenericMonospace, 12.0F)}
    Friend ReadOnly TxtDecoded As New TextBox With {.Multiline = True, .ReadOnly = True, .Location = New Point(16, 206), .Size = New Size(620, 70), .Font = New Font(FontFamily.GenericMonospace, 12.0F)}
    Friend ReadOnly LblScore As New Label With {.Location = New Point(16, 284), .Size = New Size(620, 24), .Font = New Font(FontFamily.GenericSansSerif, 11.0F, FontStyle.Bold)}
    Friend ReadOnly TxtRunComment As New TextBox With {.Location = New Point(16, 312), .Size = New Size(620, 24)}
    Friend ReadOnly TxtHstQualityDetails As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Location = New Point(16, 344), .Size = New Size(620, 150)}

    Private WithEvents _clock As New Timer With {.Interval = 250}
    Private _liveResults As FormTxLiveResults
    Private _ruleset As TxRuleset
    Private _attemptReferenceText As String = ""
    Private _attemptStartUtc As Date
    Private _durationSeconds As Integer = 60
    Private _shownAssessment As TxAssessment
    Private TimeHasPassed As Boolean = True
    Private LastDecodedText As String = ""

    Public Sub New()
        Text = "TX"
        ClientSize = New Size(652, 510)
        BackColor = ClassRemoteControlV2Theme.Surface
        For Each label In {LblRules, LblTime, LblScore}
            label.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Next
        ChkShowLiveResults.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Controls.AddRange(New Control() {CmbCategory, BtnStart, BtnImport, BtnResultAnalysis, ChkShowLiveResults, LblRules, LblTime,
                                         TxtReference, TxtDecoded, LblScore, TxtRunComment, TxtHstQualityDetails})
        CmbCategory.Items.AddRange(FormGenerierung.Categories)
        CmbCategory.SelectedIndex = 0
        AddHandler CmbCategory.SelectedIndexChanged, Sub() If TimeHasPassed Then TxtReference.Text = FormGenerierung.ReadText(CStr(CmbCategory.SelectedItem))
        AddHandler BtnStart.Click, Sub() If TimeHasPassed Then StartAttempt() Else FinishAttempt()
        AddHandler BtnImport.Click, AddressOf BtnImport_Click
        AddHandler BtnResultAnalysis.Click, Sub() Call New FormAlignment().ShowResult(_shownAssessment?.Comparison, LastDecodedText, _attemptReferenceText)
        AddHandler ChkShowLiveResults.CheckedChanged, Sub() ShowLiveResults()
        AddHandler TxtRunComment.Leave, AddressOf TxtRunComment_Leave
        RefreshTxRules()
        TxtHstQualityDetails.Text = ClassTxScoring.MeasurementDetails(Nothing)
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "TX"}
        Controls.Add(chromeBar)
        ' Creating the generator writes the texts that are missing.
        Using generator As New FormGenerierung()
        End Using
        TxtReference.Text = FormGenerierung.ReadText(CStr(CmbCategory.SelectedItem))
    End Sub

    Private Shared Function ResultsFolder() As String
        Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "TX Results")
    End Function

    ''' <summary>Takes the rules set in the settings (IARU HST or German DTM) for the next attempt.</summary>
    Public Sub RefreshTxRules()
        _ruleset = If(ClassGeneralSettingsStore.TxIaruHstRules, TxRuleset.IaruHst, TxRuleset.GermanDtm)
        LblRules.Text = ClassTxScoring.Caption(_ruleset)
    End Sub

    Private Sub StartAttempt()
        _attemptReferenceText = FormGenerierung.ReadText(CStr(CmbCategory.SelectedItem))
        TxtReference.Text = _attemptReferenceText
        _durationSeconds = ClassTxScoring.DurationSeconds(_ruleset, ClassGeneralSettingsStore.RecordingTimeSeconds)
        LastDecodedText = ""
        TxtDecoded.Clear()
        LblScore.Text = ""
        _shownAssessment = Nothing
        BtnResultAnalysis.Enabled = False
        TimeHasPassed = False
        _attemptStartUtc = Date.UtcNow
        BtnStart.Text = "Stop"
        _clock.Start()
        UpdateLiveResults(False)
    End Sub

    Private Sub Clock_Tick(sender As Object, e As EventArgs) Handles _clock.Tick
        Dim left = _durationSeconds - (Date.UtcNow - _attemptStartUtc).TotalSeconds
        LblTime.Text = $"{Math.Max(0, Math.Ceiling(left)):0} s left"
        _liveResults?.SetClock(_durationSeconds - Math.Max(0, left), _durationSeconds, 0)
        If left <= 0 Then FinishAttempt()
    End Sub

    ''' <summary>The decoder's text of the attempt so far; lastChar is the character just read.</summary>
    Friend Sub OnDecodedTextReceived(decodedText As String, lastChar As String)
        If TimeHasPassed Then Return
        LastDecodedText = If(decodedText, "")
        TxtDecoded.Text = LastDecodedText
        UpdateLiveResults(False)
    End Sub

    Private Sub UpdateLiveResults(isFinal As Boolean)
        If _liveResults Is Nothing OrElse _liveResults.IsDisposed OrElse _attemptReferenceText.Length = 0 Then Return
        Dim assessment = If(isFinal, _shownAssessment, ClassTxScoring.Assess(_attemptReferenceText, LastDecodedText, _ruleset, _durationSeconds))
        _liveResults.ShowResults(TxLiveResults.Build(_attemptReferenceText, LastDecodedText, assessment, Nothing, isFinal))
    End Sub

    Private Sub ShowLiveResults()
        If Not ChkShowLiveResults.Checked Then
            _liveResults?.Hide()
            Return
        End If
        If _liveResults Is Nothing OrElse _liveResults.IsDisposed Then
            _liveResults = New FormTxLiveResults()
            AddHandler _liveResults.FormClosed, Sub() ChkShowLiveResults.Checked = False
        End If
        _liveResults.Show()
        If _attemptReferenceText.Length = 0 Then _attemptReferenceText = TxtReference.Text
        UpdateLiveResults(TimeHasPassed AndAlso _shownAssessment IsNot Nothing)
    End Sub

    ''' <summary>Ends the attempt: assessed by its rules, shown and saved as a result file.</summary>
    Private Sub FinishAttempt()
        _clock.Stop()
        If TimeHasPassed Then Return
        TimeHasPassed = True
        BtnStart.Text = "Start"
        ShowAssessment(ClassTxScoring.Assess(_attemptReferenceText, LastDecodedText, _ruleset, _durationSeconds))
        Try
            IO.Directory.CreateDirectory(ResultsFolder())
            Dim path = IO.Path.Combine(ResultsFolder(), $"TX {Date.Now:yyyy-MM-dd HHmmss}.txt")
            IO.File.WriteAllText(path, ClassResultExporter.BuildTxResultText(Date.Now, "", "1", CStr(CmbCategory.SelectedItem),
                _attemptReferenceText, LastDecodedText, _shownAssessment.Comparison, _shownAssessment.DtmScore, _durationSeconds,
                New List(Of ClassTiming), False, _shownAssessment, TxtRunComment.Text, TxtHstQualityDetails.Text, Nothing))
            _savedResultFile = path
            ClassTxResultOverview.Record(ResultsFolder(), ClassTxResultOverview.CreateEntry(Date.Now, "", "1", CStr(CmbCategory.SelectedItem),
                _shownAssessment.Comparison, _shownAssessment.DtmScore, _durationSeconds, New List(Of ClassTiming), False,
                _shownAssessment, TxtRunComment.Text, path))
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    Private _savedResultFile As String = ""

    Private Sub ShowAssessment(assessment As TxAssessment)
        _shownAssessment = assessment
        LblScore.Text = If(assessment.Ruleset = TxRuleset.IaruHst,
            $"{assessment.CreditedMarks} marks credited · {assessment.ScoredErrors} errors",
            $"Score {assessment.DtmScore:0} · {assessment.Comparison.Errors} errors")
        TxtHstQualityDetails.Text = ClassTxScoring.MeasurementDetails(assessment, CStr(CmbCategory.SelectedItem))
        BtnResultAnalysis.Enabled = True
        UpdateLiveResults(True)
    End Sub

    ''' <summary>Shows a saved attempt again as finished, assessed under the rules it was saved in.</summary>
    Public Sub ImportAttempt(path As String)
        Dim attempt = ClassTxResultImporter.Read(path)
        _clock.Stop()
        TimeHasPassed = True
        BtnStart.Text = "Start"
        _attemptReferenceText = attempt.Reference
        TxtReference.Text = attempt.Reference
        LastDecodedText = attempt.Decoded
        TxtDecoded.Text = attempt.Decoded
        TxtRunComment.Text = attempt.Comment
        _durationSeconds = attempt.DurationSeconds
        _savedResultFile = path
        ShowAssessment(ClassTxScoring.Assess(attempt.Reference, attempt.Decoded, attempt.Ruleset, attempt.DurationSeconds, attempt.Timings))
        _liveResults?.SetReplaySource(attempt.Timings, attempt.Decoded)
    End Sub

    Private Sub BtnImport_Click(sender As Object, e As EventArgs)
        Using dialog As New FormTxImportAttempt(ResultsFolder())
            If dialog.ShowDialog(Me) = DialogResult.OK AndAlso Not String.IsNullOrEmpty(dialog.SelectedReportPath) Then ImportAttempt(dialog.SelectedReportPath)
        End Using
    End Sub

    Private Sub TxtRunComment_Leave(sender As Object, e As EventArgs)
        If _savedResultFile.Length > 0 Then ClassTxResultOverview.UpdateComment(ResultsFolder(), _savedResultFile, TxtRunComment.Text)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        _clock.Stop()
        _liveResults?.Close()
        MyBase.OnFormClosing(e)
    End Sub

End Class
End Namespace
