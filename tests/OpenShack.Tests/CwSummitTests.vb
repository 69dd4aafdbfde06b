Imports System.Windows.Forms
Imports CW1

''' <summary>CW Summit: a right typed answer counts, a wrong one does not.</summary>
Partial Public Class TrainerTests

    ''' <summary>Waits, letting the window run, until the condition holds (at most ten seconds).</summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim waited = Stopwatch.StartNew()
        While Not condition() AndAlso waited.ElapsedMilliseconds < 10000
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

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
            WaitFor(awaiting)
            form.TypeCharacter(form._currentToken(0))
            WaitFor(Function() form.Segments.Count = 1 AndAlso awaiting())
            form.TypeCharacter(If(form._currentToken = "E", "T"c, "E"c))
            WaitFor(Function() form.Segments.Count = 2)
            Assert.True(form.Segments(0).Correct)
            Assert.False(form.Segments(1).Correct)
            form.BtnStartStop.PerformClick()
        End Using
        Threading.SynchronizationContext.SetSynchronizationContext(savedContext)
    End Sub

End Class
