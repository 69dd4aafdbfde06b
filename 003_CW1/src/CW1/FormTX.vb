Namespace CW1
''' <summary>
''' TX training: the reference text of the chosen category is keyed within the time the rules
''' give (IARU HST or German DTM). The decoder's text comes in through OnDecodedTextReceived and
''' is scored live in the Live Results window; when the time is up the attempt is assessed,
''' saved as a result file and can be analysed, replayed and imported again.
''' </summary>
Public Class FormTX
    Inherits ClassRemoteControlV2FormBase

    Public Event AttemptCompleted As EventHandler(Of TxAttemptCompletedEventArgs)

    Friend ReadOnly CmbCategory As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(16, 52), .Width = 130}
    Friend ReadOnly BtnStart As New Button With {.Text = "Start", .Location = New Point(156, 50), .Width = 90}
    Friend ReadOnly BtnImport As New Button With {.Text = "Import…", .Location = New Point(256, 50), .Width = 90}
    Friend ReadOnly BtnResultAnalysis As New Button With {.Text = "Analysis", .Location = New Point(356, 50), .Width = 90, .Enabled = False}
    Friend ReadOnly ChkShowLiveResults As New CheckBox With {.Text = "Show Live Results", .Location = New Point(460, 54), .AutoSize = True}
    Friend ReadOnly BtnStop As New Button With {.Text = "Stop && Clear", .Location = New Point(400, 80), .Width = 110}
    Friend ReadOnly BtnReference As New Button With {.Text = "Reference…", .Location = New Point(520, 80), .Width = 116}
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
    ''' <summary>The attempt's time is over: its result is shown (or an attempt was imported) and
    ''' keying is not taken until Stop &amp; Clear.</summary>
    Private TimeHasPassed As Boolean
    ''' <summary>The warm-up text is shown, no timed attempt.</summary>
    Private JustShowTrainingText As Boolean = True
    Private _competitionMode As Boolean
    Private _finishedAttempt As TxFinishedAttempt
    Friend referenceForm As FormReference

    ''' <summary>The finished or imported attempt, kept so it can be assessed again under other rules.</summary>
    Private Class TxFinishedAttempt
        Public Reference As String = ""
        Public Decoded As String = ""
        Public Category As String = ""
        Public DurationSeconds As Integer
        Public Timings As New List(Of ClassTiming)
        Public CharTimes As List(Of TimeSpan?)
        Public Imported As Boolean
    End Class

    ''' <summary>The decoder window's part (FormTX.Decoder.vb): empties it for a new attempt.</summary>
    Partial Private Sub ClearDecoder()
    End Sub

    ''' <summary>The decoder window's part: the timings keyed in the attempt.</summary>
    Partial Private Sub CollectDecoderTimings(ByRef timings As List(Of ClassTiming))
    End Sub

    ''' <summary>The decoder window's part: shows an imported attempt in it.</summary>
    Partial Private Sub ShowAttemptInDecoder(timings As List(Of ClassTiming), decoded As String)
    End Sub
    Private LastDecodedText As String = ""

    Public Sub New()
        Text = "TX"
        ClientSize = New Size(652, 510)
        BackColor = ClassRemoteControlV2Theme.Surface
        For Each label In {LblRules, LblTime, LblScore}
            label.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Next
        ChkShowLiveResults.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        _competitionMode = ClassGeneralSettingsStore.CompetitionModeEnabled
        Controls.AddRange(New Control() {CmbCategory, BtnStart, BtnImport, BtnResultAnalysis, ChkShowLiveResults, BtnStop, BtnReference, LblRules, LblTime,
                                         TxtReference, TxtDecoded, LblScore, TxtRunComment, TxtHstQualityDetails})
        CmbCategory.Items.AddRange(FormGenerierung.Categories)
        CmbCategory.SelectedIndex = 0
        AddHandler CmbCategory.SelectedIndexChanged, Sub() If Not _clock.Enabled AndAlso Not TimeHasPassed Then ShowTrainingText()
        AddHandler BtnStart.Click, Sub() If _clock.Enabled Then FinishAttempt() Else StartAttempt()
        AddHandler BtnStop.Click, AddressOf ButtonStop_Click
        AddHandler BtnReference.Click, AddressOf BtnReference_Click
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
        ShowTrainingText()
    End Sub

    Private Shared Function ResultsFolder() As String
        Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "TX Results")
    End Function

    ''' <summary>Takes the rules set in the settings (IARU HST or German DTM) for the next attempt.</summary>
    Public Sub RefreshTxRules()
        _ruleset = If(ClassGeneralSettingsStore.TxIaruHstRules, TxRuleset.IaruHst, TxRuleset.GermanDtm)
        LblRules.Text = ClassTxScoring.Caption(_ruleset)
        If TimeHasPassed Then ReassessFinishedAttempt()
    End Sub

    Private Sub ShowReference(text As String)
        _attemptReferenceText = text
        TxtReference.Text = text
        If referenceForm IsNot Nothing AndAlso Not referenceForm.IsDisposed Then referenceForm.ReferenceText = text
    End Sub

    ''' <summary>The category's warm-up text, keyed and shown live without a timed attempt.</summary>
    Private Sub ShowTrainingText()
        JustShowTrainingText = True
        ShowReference(FormGenerierung.ReadTrainingText(CStr(CmbCategory.SelectedItem)))
        LastDecodedText = ""
        TxtDecoded.Clear()
        RefreshLiveResults()
    End Sub

    ''' <summary>Stop &amp; Clear: a timed attempt is stopped and scored; else the result or the
    ''' warm-up is cleared and the warm-up text comes back, nothing scored.</summary>
    Private Sub ButtonStop_Click(sender As Object, e As EventArgs)
        If _clock.Enabled Then
            FinishAttempt()
            Return
        End If
        TimeHasPassed = False
        _finishedAttempt = Nothing
        _shownAssessment = Nothing
        LblScore.Text = ""
        BtnResultAnalysis.Enabled = False
        ClearDecoder()
        ShowTrainingText()
    End Sub

    Private Sub BtnReference_Click(sender As Object, e As EventArgs)
        If referenceForm Is Nothing OrElse referenceForm.IsDisposed Then referenceForm = New FormReference()
        referenceForm.ReferenceText = _attemptReferenceText
        referenceForm.Show()
        referenceForm.BringToFront()
    End Sub

    Private Sub StartAttempt()
        ShowReference(FormGenerierung.ReadText(CStr(CmbCategory.SelectedItem)))
        JustShowTrainingText = False
        _finishedAttempt = Nothing
        ClearDecoder()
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
        RefreshLiveResults()
    End Sub

    Private Sub Clock_Tick(sender As Object, e As EventArgs) Handles _clock.Tick
        Dim left = _durationSeconds - (Date.UtcNow - _attemptStartUtc).TotalSeconds
        LblTime.Text = $"{Math.Max(0, Math.Ceiling(left)):0} s left"
        _liveResults?.SetClock(_durationSeconds - Math.Max(0, left), _durationSeconds, SendingWpm())
        If left <= 0 Then FinishAttempt()
    End Sub

    ''' <summary>The sending speed measured from the decoder's dots so far; 0 before the first.</summary>
    Private Function SendingWpm() As Integer
        Dim timings As New List(Of ClassTiming)
        CollectDecoderTimings(timings)
        Dim dots = ClassTxQuality.Measure(LastDecodedText, Enumerable.Range(0, LastDecodedText.Length), timings).Statistics.FirstOrDefault(Function(s) s.Name = "dots" AndAlso s.SampleCount > 0)
        Return If(dots Is Nothing, 0, CInt(1200000.0 / dots.MeanMicroseconds))
    End Function

    ''' <summary>The decoder's text of the attempt so far; lastChar is the character just read.</summary>
    Friend Sub OnDecodedTextReceived(decodedText As String, lastChar As String)
        If TimeHasPassed Then Return
        LastDecodedText = If(decodedText, "")
        TxtDecoded.Text = LastDecodedText
        RefreshLiveResults()
    End Sub

    ''' <summary>Shows the attempt in Live Results: in competition mode only once the run is over.</summary>
    Private Sub RefreshLiveResults()
        If _liveResults Is Nothing OrElse _liveResults.IsDisposed Then Return
        If _competitionMode AndAlso Not JustShowTrainingText AndAlso Not TimeHasPassed Then
            _liveResults.ShowWaiting("Competition: the result is shown when the run is over.")
        Else
            UpdateLiveResults(TimeHasPassed AndAlso _shownAssessment IsNot Nothing)
        End If
    End Sub

    Private Sub UpdateLiveResults(isFinal As Boolean)
        If _liveResults Is Nothing OrElse _liveResults.IsDisposed OrElse _attemptReferenceText.Length = 0 Then Return
        Dim assessment = If(isFinal, _shownAssessment, ClassTxScoring.Assess(_attemptReferenceText, LastDecodedText, _ruleset, _durationSeconds))
        _liveResults.ShowResults(TxLiveResults.Build(_attemptReferenceText, LastDecodedText, assessment, If(isFinal, _finishedAttempt?.CharTimes, Nothing), isFinal))
    End Sub

    Private Sub ShowLiveResults()
        If Not ChkShowLiveResults.Checked Then
            _liveResults?.Hide()
            Return
        End If
        If _liveResults Is Nothing OrElse _liveResults.IsDisposed Then
            _liveResults = New FormTxLiveResults()
            AddHandler _liveResults.FormClosed, Sub()
                                                    _liveResults = Nothing
                                                    ChkShowLiveResults.Checked = False
                                                End Sub
        End If
        _liveResults.Show()
        If _attemptReferenceText.Length = 0 Then _attemptReferenceText = TxtReference.Text
        RefreshLiveResults()
    End Sub

    ''' <summary>Ends the attempt: assessed by its rules, shown and saved as a result file.</summary>
    Private Sub FinishAttempt()
        _clock.Stop()
        If TimeHasPassed Then Return
        TimeHasPassed = True
        BtnStart.Text = "Start"
        Dim timings As New List(Of ClassTiming)
        CollectDecoderTimings(timings)
        _finishedAttempt = New TxFinishedAttempt With {.Reference = _attemptReferenceText, .Decoded = LastDecodedText,
            .Category = CStr(CmbCategory.SelectedItem), .DurationSeconds = _durationSeconds, .Timings = timings}
        ShowAssessment(ClassTxScoring.Assess(_attemptReferenceText, LastDecodedText, _ruleset, _durationSeconds, timings))
        RaiseEvent AttemptCompleted(Me, New TxAttemptCompletedEventArgs With {.Category = _finishedAttempt.Category,
            .Score = If(_ruleset = TxRuleset.IaruHst, _shownAssessment.CreditedMarks, CInt(Math.Round(_shownAssessment.DtmScore))),
            .Position = _shownAssessment.Comparison.LastCorrectPosition, .Errors = _shownAssessment.Comparison.Errors,
            .SpacesDeviation = _shownAssessment.Spaces.Detected - _shownAssessment.Spaces.Expected})
        Try
            IO.Directory.CreateDirectory(ResultsFolder())
            Dim path = IO.Path.Combine(ResultsFolder(), $"TX {Date.Now:yyyy-MM-dd HHmmss}.txt")
            IO.File.WriteAllText(path, ClassResultExporter.BuildTxResultText(Date.Now, "", "1", CStr(CmbCategory.SelectedItem),
                _attemptReferenceText, LastDecodedText, _shownAssessment.Comparison, _shownAssessment.DtmScore, _durationSeconds,
                timings, False, _shownAssessment, TxtRunComment.Text, TxtHstQualityDetails.Text, Nothing))
            _savedResultFile = path
            ClassTxResultOverview.Record(ResultsFolder(), ClassTxResultOverview.CreateEntry(Date.Now, "", "1", CStr(CmbCategory.SelectedItem),
                _shownAssessment.Comparison, _shownAssessment.DtmScore, _durationSeconds, timings, False,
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
        RefreshLiveResults()
    End Sub

    ''' <summary>Assesses the finished or imported attempt again under the rules now set; an
    ''' imported attempt's file stays as it was saved.</summary>
    Private Sub ReassessFinishedAttempt()
        Dim attempt = _finishedAttempt
        If attempt Is Nothing Then Return
        ShowAssessment(ClassTxScoring.Assess(attempt.Reference, attempt.Decoded, _ruleset, attempt.DurationSeconds, attempt.Timings))
        If attempt.Imported Then LblScore.Text &= " · imported, file unchanged"
    End Sub

    ''' <summary>Shows a saved attempt again as finished, assessed under the rules it was saved in.</summary>
    Public Sub ImportAttempt(path As String)
        Dim attempt = ClassTxResultImporter.Read(path)
        _clock.Stop()
        TimeHasPassed = True
        BtnStart.Text = "Start"
        JustShowTrainingText = False
        ShowReference(attempt.Reference)
        _finishedAttempt = New TxFinishedAttempt With {.Reference = attempt.Reference, .Decoded = attempt.Decoded, .Category = attempt.Category,
            .DurationSeconds = attempt.DurationSeconds, .Timings = attempt.Timings, .CharTimes = attempt.CharTimes, .Imported = True}
        ShowAttemptInDecoder(attempt.Timings, attempt.Decoded)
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
