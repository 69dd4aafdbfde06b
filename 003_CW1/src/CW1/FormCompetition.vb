Imports System.IO
Imports System.Text.Json

Namespace CW1
''' <summary>
''' Competition mode's desk: the competitors are registered here, one is chosen to run the
''' disciplines listed on the home screen, and one scoreboard shows every competitor's best
''' result in each discipline. The session is kept in the app-data folder.
''' </summary>
Public Class FormCompetition
    Inherits ClassRemoteControlV2FormBase

    Private ReadOnly TxtCall As New TextBox With {.Width = 140, .CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly CmbCategory As New ComboBox With {.Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly BtnRegister As New Button With {.Text = "Register", .AutoSize = True}
    Private ReadOnly BtnRun As New Button With {.Text = "Run the tests as", .AutoSize = True}
    Private ReadOnly LblActive As New Label With {.AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}
    Private ReadOnly DgvScores As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
        .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private _session As CompetitionSession

    Public Sub New()
        Text = "Competition"
        ClientSize = New Size(760, 520)
        BackColor = ClassRemoteControlV2Theme.Surface
        Padding = New Padding(8, 44, 8, 8)
        CmbCategory.Items.AddRange({"Regular", "Newcomer"})
        CmbCategory.SelectedIndex = 0
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 36}
        bar.Controls.AddRange({New Label With {.Text = "Callsign", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, TxtCall, CmbCategory, BtnRegister, BtnRun, LblActive})
        Controls.Add(DgvScores)
        Controls.Add(bar)
        For Each column In {"Callsign", "Category", "TX", "Quality RX", "Listening", "RufzXP", "PileUp", "Total"}
            DgvScores.Columns.Add(column.Replace(" ", ""), column)
        Next
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
                .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "COMPETITION"}
            Controls.Add(chromeBar)
            chromeBar.BringToFront()
        End If
        AddHandler BtnRegister.Click, Sub() Register(TxtCall.Text, CStr(CmbCategory.SelectedItem))
        AddHandler BtnRun.Click, Sub() ChooseCompetitor()
        AddHandler TxtCall.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then Register(TxtCall.Text, CStr(CmbCategory.SelectedItem))
        _session = LoadSession()
        RefreshBoard()
    End Sub

    Friend Shared Function SessionPath() As String
        Return Path.Combine(ClassAppDataPaths.GetRoot(), "competition", "CompetitionSession.json")
    End Function

    Private Shared Function LoadSession() As CompetitionSession
        Try
            If File.Exists(SessionPath()) Then
                Dim loaded = JsonSerializer.Deserialize(Of CompetitionSession)(File.ReadAllText(SessionPath()))
                If loaded IsNot Nothing Then Return loaded
            End If
        Catch ex As Exception
        End Try
        Return New CompetitionSession With {.SessionName = Date.Now.ToString("yyyy-MM-dd")}
    End Function

    Private Shared Sub SaveSession(session As CompetitionSession)
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(SessionPath()))
            File.WriteAllText(SessionPath(), JsonSerializer.Serialize(session, New JsonSerializerOptions With {.WriteIndented = True}))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>A callsign is registered once; registering it again changes its category.</summary>
    Friend Sub Register(callsign As String, category As String)
        callsign = If(callsign, "").Trim().ToUpperInvariant()
        If callsign.Length = 0 Then Return
        Dim record = _session.Competitors.FirstOrDefault(Function(c) c.Callsign = callsign)
        If record Is Nothing Then
            record = New CompetitionCompetitorRecord With {.Callsign = callsign}
            _session.Competitors.Add(record)
        End If
        record.CompetitorCategory = If(String.IsNullOrEmpty(category), "Regular", category)
        SaveSession(_session)
        TxtCall.Clear()
        RefreshBoard()
    End Sub

    ''' <summary>The selected competitor runs the disciplines: the tests read the competition callsign.</summary>
    Private Sub ChooseCompetitor()
        If DgvScores.CurrentRow Is Nothing Then Return
        ClassGeneralSettingsStore.CompetitionCallsign = CStr(DgvScores.CurrentRow.Cells(0).Value)
        ClassGeneralSettingsStore.Save()
        RefreshBoard()
    End Sub

    ''' <summary>FormMain hands each window it creates here: an attempt that a test window completes
    ''' lands in the running competitor's results of its discipline.</summary>
    Friend Shared Sub FollowAttempts(window As Form)
        If TypeOf window Is FormPileUpCompetition Then
            AddHandler CType(window, FormPileUpCompetition).AttemptCompleted,
                Sub(s, e) RecordAttempt(Function(r) r.PileUpResults, New CompetitionPileUpResult With {.Score = e.Score})
        ElseIf TypeOf window Is FormTX Then
            AddHandler CType(window, FormTX).AttemptCompleted,
                Sub(s, e) RecordAttempt(Function(r) r.TxResults, New CompetitionAttemptResult With {.Category = e.Category, .Score = e.Score,
                    .Position = e.Position, .Errors = e.Errors, .SpacesDeviation = e.SpacesDeviation})
        ElseIf TypeOf window Is FormRufzXPTX Then
            AddHandler CType(window, FormRufzXPTX).AttemptCompleted,
                Sub(s, e) RecordAttempt(Function(r) r.RufzXPResults, New CompetitionRufzXPResult With {.Score = e.Score, .BestCpM = e.BestWPM * 5})
        ElseIf TypeOf window Is FormGehoerlesen Then
            AddHandler CType(window, FormGehoerlesen).AttemptCompleted,
                Sub(s, e) RecordAttempt(Function(r) r.ListeningResults, New CompetitionListeningQuizResult With {.Score = CInt(Math.Round(e.SimilarityPercent))})
        ElseIf TypeOf window Is FormQualitaetshoeren Then
            AddHandler CType(window, FormQualitaetshoeren).AttemptCompleted,
                Sub(s, e) RecordAttempt(Function(r) r.RxResults, New CompetitionListeningResult With {.SimilarityPercent = e.SimilarityPercent,
                    .TimeMs = e.TimeMs, .CpM = e.Wpm * 5, .Frequency = e.Frequency})
        End If
    End Sub

    ''' <summary>In competition mode, adds an attempt to the running competitor's results, numbered in
    ''' the session, and saves the session; an open desk shows it. An attempt past the maximum per
    ''' discipline is kept but does not count.</summary>
    Private Shared Sub RecordAttempt(Of T)(results As Func(Of CompetitionCompetitorRecord, List(Of T)), result As T)
        If Not ClassGeneralSettingsStore.CompetitionModeEnabled Then Return
        Dim session = LoadSession()
        Dim record = session.Competitors.FirstOrDefault(Function(c) c.Callsign = ClassGeneralSettingsStore.CompetitionCallsign)
        If record Is Nothing Then Return
        Dim attempt As Object = result
        attempt.SequenceNumber = session.NextSequenceNumber
        attempt.CompetitorCategory = record.CompetitorCategory
        attempt.Attempt = results(record).Count + 1
        attempt.Valid = results(record).Count < ClassGeneralSettingsStore.CompMaxAttempts
        session.NextSequenceNumber += 1
        results(record).Add(result)
        SaveSession(session)
        For Each desk In Application.OpenForms.OfType(Of FormCompetition)()
            desk._session = session
            desk.RefreshBoard()
        Next
    End Sub

    ''' <summary>Each discipline counts with its competitor's best valid attempt.</summary>
    Friend Shared Function BestScores(record As CompetitionCompetitorRecord) As Integer()
        Dim best = Function(scores As IEnumerable(Of Integer)) If(scores.Any(), scores.Max(), 0)
        Return {best(record.TxResults.Where(Function(r) r.Valid).Select(Function(r) r.Score)),
                best(record.RxResults.Where(Function(r) r.Valid).Select(Function(r) CInt(Math.Round(r.SimilarityPercent)))),
                best(record.ListeningResults.Where(Function(r) r.Valid).Select(Function(r) r.Score)),
                best(record.RufzXPResults.Where(Function(r) r.Valid).Select(Function(r) r.Score)),
                best(record.PileUpResults.Where(Function(r) r.Valid).Select(Function(r) r.Score))}
    End Function

    Private Sub RefreshBoard()
        LblActive.Text = If(ClassGeneralSettingsStore.CompetitionCallsign = "", "no competitor running", "running: " & ClassGeneralSettingsStore.CompetitionCallsign)
        DgvScores.Rows.Clear()
        For Each record In _session.Competitors.OrderByDescending(Function(c) BestScores(c).Sum())
            Dim scores = BestScores(record)
            DgvScores.Rows.Add(record.Callsign, record.CompetitorCategory, scores(0), scores(1), scores(2), scores(3), scores(4), scores.Sum())
        Next
    End Sub
End Class
End Namespace
