Imports System.Reflection
Imports System.Windows.Forms
Imports CW1

''' <summary>Competition mode: its desk (competitors registered, one chosen to run the tests, one scoreboard) and PileUp Training.</summary>
Public Class CompetitionTests

    <Fact>
    Public Sub DeskRegistersCompetitorsAndHandsTheChosenOneToTheTests()
        Dim savedMode = ClassGeneralSettingsStore.CompetitionModeEnabled
        Dim savedCall = ClassGeneralSettingsStore.CompetitionCallsign
        SelfTestReport.OnOwnUiThread(
            Sub()
                Using home As New FormMain()
                    Try
                        ClassGeneralSettingsStore.CompetitionModeEnabled = True
                        GetType(FormMain).GetMethod("OpenFormCompetition", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(home, Nothing)
                        Dim desk = CType(GetType(FormMain).GetField("formCompetition", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(home), FormCompetition)
                        Dim member = Function(name As String) GetType(FormCompetition).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(desk)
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
                        desk.Close()
                    Finally
                        ClassGeneralSettingsStore.CompetitionModeEnabled = savedMode
                        ClassGeneralSettingsStore.CompetitionCallsign = savedCall
                        ClassGeneralSettingsStore.Save()
                    End Try
                End Using
            End Sub)
    End Sub

    ''' <summary>PileUp Training: a typed call of a calling station is copied, scores its length and
    ''' another station joins; a call nobody sends is not; the attempt's score is raised at its end.</summary>
    <Fact>
    Public Sub PileUpTrainingCopiesTheCallingStations()
        Dim savedMode = ClassGeneralSettingsStore.CompetitionModeEnabled
        SelfTestReport.OnOwnUiThread(
            Sub()
                Using home As New FormMain()
                    Try
                        ClassGeneralSettingsStore.CompetitionModeEnabled = True
                        GetType(FormMain).GetMethod("OpenFormPileUpCompetition", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(home, Nothing)
                        Dim training = CType(GetType(FormMain).GetField("formPileUpCompetition", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(home), FormPileUpCompetition)
                        Dim member = Function(name As String) GetType(FormPileUpCompetition).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(training)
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
                        training.Close()
                    Finally
                        ClassGeneralSettingsStore.CompetitionModeEnabled = savedMode
                    End Try
                End Using
            End Sub)
    End Sub

End Class
