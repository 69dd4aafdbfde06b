Imports System.Windows.Forms
Imports CW1

''' <summary>RX Groups: a minute of groups copied right is a valid result, an empty copy is not.</summary>
Partial Public Class TrainerTests

    <Fact>
    Public Sub RxGroupsScoresTheCopy()
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Using form As New FormRxGroups()
            Dim player = DirectCast(GetType(FormRxGroups).GetField("_player", flags).GetValue(form), ClassMorsePlayer)
            player.PlaybackFactory = Function() New ToneCounter()
            form.Show()
            form.ChkBoxAudio.Checked = False
            Dim state = Function() GetType(FormRxGroups).GetField("_state", flags).GetValue(form).ToString()
            Dim copyRun = Sub(copyRight As Boolean)
                              form.BtnPlay.PerformClick()
                              Pump(Function() state() = "Copying", 10000)
                              Dim run = GetType(FormRxGroups).GetField("_run", flags).GetValue(form)
                              Dim message = CStr(run.GetType().GetProperty("Message").GetValue(run))
                              For Each c In If(copyRight, message, "")
                                  If c = " "c Then form.Sheet.Model.TypeSpace() Else form.Sheet.Model.TypeCharacter(c)
                              Next
                              form.BtnCheck.PerformClick()
                          End Sub
            copyRun(True)
            Assert.Equal("Result", state())
            Assert.Equal(0.0, form.LnkLocalHighscores.CompletedEntry.TertiaryValue)
            copyRun(False)
            Assert.Equal("Result", state())
            Assert.Null(form.LnkLocalHighscores.CompletedEntry)
        End Using
    End Sub

End Class
