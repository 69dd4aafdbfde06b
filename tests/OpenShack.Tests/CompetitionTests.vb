Imports System.Reflection
Imports System.Windows.Forms
Imports CW1

''' <summary>Competition mode: its desk (competitors registered, one chosen to run the tests, one scoreboard) and PileUp Training.</summary>
Public Class CompetitionTests

    ''' <summary>Runs <paramref name="body"/> on the window FormMain's <paramref name="opener"/> shows in
    ''' competition mode, handing it the window's private members by name, with an empty session; the
    ''' mode and the competition callsign are put back after.</summary>
    Private Shared Sub InCompetitionMode(Of T As Form)(opener As String, field As String, body As Action(Of T, Func(Of String, Object)))
        Dim savedMode = ClassGeneralSettingsStore.CompetitionModeEnabled
        Dim savedCall = ClassGeneralSettingsStore.CompetitionCallsign
        SelfTestReport.OnOwnUiThread(
            Sub()
                Using home As New FormMain()
                    Try
                        If IO.File.Exists(FormCompetition.SessionPath()) Then IO.File.Delete(FormCompetition.SessionPath())
                        ClassGeneralSettingsStore.CompetitionModeEnabled = True
                        GetType(FormMain).GetMethod(opener, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(home, Nothing)
                        Dim window = CType(GetType(FormMain).GetField(field, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(home), T)
                        body(window, Function(name) GetType(T).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(window))
                        window.Close()
                    Finally
                        ClassGeneralSettingsStore.CompetitionModeEnabled = savedMode
                        ClassGeneralSettingsStore.CompetitionCallsign = savedCall
                        ClassGeneralSettingsStore.Save()
                    End Try
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub DeskRegistersCompetitorsAndHandsTheChosenOneToTheTests()
        InCompetitionMode(Of FormCompetition)("OpenFormCompetition", "formCompetition",
            Sub(desk, member)
                Dim callBox = CType(member("TxtCall"), TextBox)
                Dim board = CType(member("DgvScores"), DataGridView)
                For Each competitor In {"dl1abc", "OE3XYZ", "DL1ABC"}
                    callBox.Text = competitor
                    CType(member("BtnRegister"), Button).PerformClick()
                Next
                Dim calls = board.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)).ToList()
                Assert.Equal(2, calls.Count)
                Assert.Contains("DL1ABC", calls)
                Assert.Equal("", callBox.Text)

                board.CurrentCell = board.Rows(calls.IndexOf("OE3XYZ")).Cells(0)
                CType(member("BtnRun"), Button).PerformClick()
                Assert.Equal("OE3XYZ", ClassGeneralSettingsStore.CompetitionCallsign)
                Assert.Equal("running: OE3XYZ", CType(member("LblActive"), Label).Text)
            End Sub)
    End Sub

    ''' <summary>PileUp Training: a typed call of a calling station is copied, scores its length and
    ''' another station joins; a call nobody sends is not; the attempt's score is raised at its end
    ''' and lands in the running competitor's results, on the board of a desk opened after.</summary>
    <Fact>
    Public Sub PileUpTrainingCopiesTheCallingStations()
        InCompetitionMode(Of FormPileUpCompetition)("OpenFormPileUpCompetition", "formPileUpCompetition",
            Sub(training, member)
                Using desk As New FormCompetition()
                    desk.Register("DL1AAA", "Regular")
                End Using
                ClassGeneralSettingsStore.CompetitionCallsign = "DL1AAA"
                Dim callers = CType(member("_callers"), IList)
                Dim copied = CType(member("LstCopied"), ListBox)
                Dim completed As PileUpAttemptCompletedEventArgs = Nothing
                AddHandler training.AttemptCompleted, Sub(sender, e) completed = e
                Dim enter = Sub(text As String)
                                CType(member("TxtCall"), TextBox).Text = text
                                GetType(FormPileUpCompetition).GetMethod("TxtCall_KeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).
                                    Invoke(training, {Nothing, New KeyEventArgs(Keys.Enter)})
                            End Sub

                CType(member("BtnStartStop"), Button).PerformClick()
                Assert.Equal(ClassGeneralSettingsStore.CompPileUpSimultaneous, callers.Count)
                Dim calling = CStr(callers(0).GetType().GetField("Callsign").GetValue(callers(0)))
                enter(calling)
                Assert.Equal(calling.Length, training.Score)
                Assert.Equal($"{calling}   +{calling.Length}", CStr(copied.Items(0)))
                Assert.Equal(ClassGeneralSettingsStore.CompPileUpSimultaneous, callers.Count)
                enter("Q0QQQQ")
                Assert.Equal(calling.Length, training.Score)
                Assert.Equal("Q0QQQQ   not calling", CStr(copied.Items(0)))

                CType(member("BtnStartStop"), Button).PerformClick()
                Assert.Equal(calling.Length, completed.Score)
                Assert.Equal(0, callers.Count)
                Using desk As New FormCompetition()
                    Dim board = CType(GetType(FormCompetition).GetField("DgvScores", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(desk), DataGridView)
                    Assert.Equal(calling.Length, CInt(board.Rows(0).Cells("PileUp").Value))
                End Using
            End Sub)
    End Sub

End Class
