Imports System.Windows.Forms
Imports CW1

''' <summary>Balloon Burst: a balloon pops on the right key, not on a wrong one.</summary>
Partial Public Class TrainerTests

    <Fact>
    Public Sub BalloonBurstPopsOnTheRightKey()
        Using form As New FormMorseGame()
            form.Show()
            Dim player = DirectCast(GetType(FormMorseGame).GetField("_player", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(form), ClassMorsePlayer)
            player.PlaybackFactory = Function() New ToneCounter()
            form.BtnStartStop.PerformClick()
            form.TimerSpawn.Stop()
            Dim target = form.Balloons.Single().Target
            form.TypeCharacter(If(target = "E", "T"c, "E"c))
            Assert.Single(form.Balloons)
            form.TypeCharacter(target(0))
            Assert.Empty(form.Balloons)
            form.BtnStartStop.PerformClick()
        End Using
    End Sub

End Class

Partial Public Class TrainerSelfTests

    <Fact>
    Public Sub MorseGameTiming()
        SelfTestReport.AssertPassed(TestMorseGameTiming.RunTests())
    End Sub

End Class
