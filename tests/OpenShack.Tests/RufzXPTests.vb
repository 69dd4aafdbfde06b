Imports System.Windows.Forms
Imports CW1

''' <summary>RufzXP Classic: a call typed right scores its length times the speed, a wrong one nothing.</summary>
Partial Public Class TrainerTests

    <Fact>
    Public Sub RufzXPScoresTypedCallsigns()
        SelfTestReport.OnOwnUiThread(AddressOf RufzXPScoresTypedCallsignsOnUiThread)
    End Sub

    Private Sub RufzXPScoresTypedCallsignsOnUiThread()
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        ClassGeneralSettingsStore.SuspendDiskWritesForTests = True
        ' Without a callsign list the window says so in a message box; the test closes it.
        Dim closeMessage As New Timer With {.Interval = 50}
        AddHandler closeMessage.Tick, Sub() Application.OpenForms.OfType(Of FormThemedMessageBox)().ToList().ForEach(Sub(f) f.Close())
        closeMessage.Start()
        Using form As New FormRufzXPTX(True)
            form.MorsePlayer.PlaybackFactory = Function() New ToneCounter()
            form.Show()
            GetType(FormRufzXPTX).GetField("MasterCallsigns", flags).SetValue(form, New List(Of String) From {"DL1ABC"})
            Dim state = Function() GetType(FormRufzXPTX).GetField("CurrentState", flags).GetValue(form).ToString()
            Dim results = DirectCast(GetType(FormRufzXPTX).GetField("m_Results", flags).GetValue(form), IList)
            Dim typeAnswer = Sub(answer As String)
                                 Pump(Function() state() = "WaitingForInput", 10000)
                                 form.TextBoxDecoded.Text = answer
                                 GetType(Control).GetMethod("OnKeyDown", flags).Invoke(form.TextBoxDecoded, {New KeyEventArgs(Keys.Enter)})
                             End Sub
            form.ButtonStart.PerformClick()
            Dim wpm = CInt(form.ComboBoxStartWPM.SelectedItem)
            typeAnswer("DL1ABC")
            typeAnswer("DL1ABD")
            closeMessage.Dispose()
            Assert.Equal(2, results.Count)
            Dim field = Function(i As Integer, name As String) results(i).GetType().GetField(name).GetValue(results(i))
            Assert.True(CBool(field(0, "Correct")))
            Assert.Equal(6 * wpm, CInt(field(0, "Points")))
            Assert.False(CBool(field(1, "Correct")))
            Assert.Equal(0, CInt(field(1, "Points")))
            Assert.Equal((6 * wpm).ToString(), form.LabelScoreVal.Text)
            form.ButtonStop.PerformClick()
        End Using
    End Sub

End Class
