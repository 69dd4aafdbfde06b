' Exercises the free-text send queue of either a contest arena engine or a standard QSO engine
' against a controllable router. It checks that a second send waits behind an active transmission,
' that an abort drops queued text, and that a fresh send still works afterwards. The same engine
' is then placed into an arena form through private fields, and the keyboard SEND button is driven
' to check layout, line capture and draft retention. The router's Hold flag and FinishSend calls
' decide when each transmission may complete.
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    Private Async Function TestFreeTextQueueAsync(IsContest As Boolean) As Task
        ' Hold keeps the first send in progress, so any later send has to queue behind it.
        Dim Router As New ControlledRouter With {.CompleteNormally = True, .Hold = True}
        Dim Engine As IQsoTrainingEngine
        If IsContest Then
            Dim style = QsoStyleDefinition.FromContest(ClassContestDefinition.Dxpedition())
            Engine = New ClassContestArenaEngine(Router)
            SeedEngine(Engine, New ContestArenaSessionConfig With {.Style = style, .Contest = style.Contest})
        Else
            Engine = QsoEngine(Router, QsoStyleDefinition.BuiltInStyles().Single(
                Function(s) s.Id = "standard"), QsoTrainerMode.RunMode, QsoLevelPreset.BuiltInLevels()(0), "DL0XYZ", "", "")
        End If
        Dim Label = If(IsContest, "Arena", "QSO")

        Try
            Dim first = Engine.SendFreeTextAsync("TEST")
            Dim second = Engine.SendFreeTextAsync("QSY")
            Check(Label & " full QSY waits behind active TX",
                  Router.Messages.SequenceEqual({"TEST"}) AndAlso Not second.IsCompleted)
            Router.Hold = False
            Router.FinishSend(True)
            ' The three-second limit makes a stuck queue fail the test instead of hanging it.
            Await Task.WhenAll(first, second).WaitAsync(TimeSpan.FromSeconds(3))
            Check(Label & " every submitted QSY character reaches the keyer",
                  Router.Messages.SequenceEqual({"TEST", "QSY"}))

            Router.Hold = True
            Dim heldTest = Engine.SendFreeTextAsync("TEST")
            Dim heldQsy = Engine.SendFreeTextAsync("QSY")
            ' Captured before the abort, so any message keyed afterwards from the held sends shows
            ' up as a count change.
            Dim MessageCountBeforeAbort = Router.Messages.Count
            Engine.AbortTransmissions()
            Await Task.WhenAll(heldTest, heldQsy).WaitAsync(TimeSpan.FromSeconds(3))
            Check(Label & " Esc drops queued text before it can key", Router.Messages.Count = MessageCountBeforeAbort)
            Router.Hold = False
            Await Engine.SendFreeTextAsync("QSY")
            Check(Label & " a fresh send works after Esc",
                  Router.Messages.Last = "QSY" AndAlso Router.Messages.Count = MessageCountBeforeAbort + 1)

            ' A new form can install its own synchronization context, so the original context is
            ' restored both here and in the Finally block.
            Dim SyncContext = SynchronizationContext.Current
            Dim Form = New FormContestArena()
            SynchronizationContext.SetSynchronizationContext(SyncContext)
            Try
                SetField(Form, "_engine", Engine)
                SetField(Form, "_styleIsQso", Not IsContest)
                Dim InputBox = CType(Form.Controls.Find("TxtKeyboardSend", True).Single(), TextBox)
                Dim sendButton = CType(Form.Controls.Find("BtnKeyboardSend", True).Single(), ClassTrainerConsoleKeycapButton)
                Form.PerformLayout()
                Check(Label & " SEND has no yellow toggle highlight and fits",
                      sendButton.Text = "SEND" AndAlso Not sendButton.GlowActive AndAlso
                      TextRenderer.MeasureText(sendButton.Text, sendButton.Font).Width + 16 <= sendButton.Width)

                Router.Hold = True
                Dim firstPart = Engine.SendFreeTextAsync("TEST")
                InputBox.Text = "QSY"
                InvokePrivate(Form, "BtnKeyboardSend_Click", {sendButton, EventArgs.Empty})
                Check(Label & " SEND captures and clears the complete line",
                      InputBox.TextLength = 0)
                ' New text typed after the click must survive, which shows the handler took its
                ' own copy of "QSY".
                InputBox.Text = "NAME?"
                Router.Hold = False
                Router.FinishSend(True)
                Await firstPart.WaitAsync(TimeSpan.FromSeconds(3))
                ' The handler's send is not returned as a task, so the last message is polled
                ' every 10 ms for up to three seconds.
                Dim sent = Date.UtcNow.AddSeconds(3)
                While Router.Messages.Last <> "QSY" AndAlso Date.UtcNow < sent
                    Await Task.Delay(10)
                End While
                Check(Label & " SEND keys full QSY and retains a newer draft",
                      Router.Messages.Last = "QSY" AndAlso InputBox.Text = "NAME?")
            Finally
                Form.Dispose()
                SynchronizationContext.SetSynchronizationContext(SyncContext)
            End Try
        Finally
            ' Runs even when a check or an await throws, so the engine is always shut down.
            EndFixture(Engine)
        End Try
    End Function

End Module
End Namespace
