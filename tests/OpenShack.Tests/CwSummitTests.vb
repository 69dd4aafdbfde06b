Imports System.Windows.Forms
Imports CW1

''' <summary>CW Summit: a right typed answer counts, a wrong one does not.</summary>
Partial Public Class TrainerTests

    <Fact>
    Public Sub CwSummitScoresTypedAnswers()
        SelfTestReport.OnOwnUiThread(AddressOf CwSummitScoresTypedAnswersOnUiThread)
    End Sub

    Private Sub CwSummitScoresTypedAnswersOnUiThread()
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        ' The game's awaits come back through this thread's own queue, which WaitFor pumps.
        Dim savedContext = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Using form As New FormCwSummit()
            form.Show()
            GetType(FormCwSummit).GetField("_player", flags).SetValue(form, New ClassMorsePlayer With {.PlaybackFactory = Function() New ToneCounter()})
            Dim awaiting = Function() CStr(GetType(FormCwSummit).GetField("_tokenPhase", flags).GetValue(form).ToString()) = "Awaiting"
            form.BtnStartStop.PerformClick()
            Pump(awaiting, 10000)
            form.TypeCharacter(form._currentToken(0))
            Pump(Function() form.Segments.Count = 1 AndAlso awaiting(), 10000)
            form.TypeCharacter(If(form._currentToken = "E", "T"c, "E"c))
            Pump(Function() form.Segments.Count = 2, 10000)
            Assert.True(form.Segments(0).Correct)
            Assert.False(form.Segments(1).Correct)
            form.BtnStartStop.PerformClick()
        End Using
        Threading.SynchronizationContext.SetSynchronizationContext(savedContext)
    End Sub

End Class
