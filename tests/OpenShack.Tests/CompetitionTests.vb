Imports System.Reflection
Imports System.Windows.Forms
Imports CW1

''' <summary>Competition mode's desk: competitors registered, one chosen to run the tests, one scoreboard.</summary>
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

End Class
