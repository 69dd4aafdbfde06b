Imports CW1

''' <summary>The CW trainers and games, each through one scored round of its own engine.</summary>
Public Class TrainerTests

    ''' <summary>Keys one character on the paddle at 20 WpM (60 ms a dot).</summary>
    Private Shared Sub Key(engine As ClassTrainerEngine, c As Char)
        Dim pattern = ClassTrainerTxDecoder.GetPattern(c)
        For i = 0 To pattern.Length - 1
            If i > 0 Then engine.FeedTxEdge(1, 60000)
            engine.FeedTxEdge(0, If(pattern(i) = "."c, 60000, 180000))
        Next
    End Sub

    <Fact>
    Public Sub KochLessonScoresTypedAndKeyedCopy()
        Dim profile As New ClassTrainerProfile With {.Id = "trainer-test-" & Guid.NewGuid().ToString("N")}
        profile.Settings.ItemsPerSession = 2
        Dim engine As New ClassTrainerEngine()
        Dim results As New List(Of TrainerEvaluation)
        AddHandler engine.EvaluationComplete, Sub(sender, evaluation) results.Add(evaluation)
        engine.Initialize(profile)
        engine.SeedDecoderFromWpm(20)
        engine.StartSession()
        Dim first = engine.CurrentPrompt.Text
        Assert.Contains(first, "KM")
        engine.SubmitAnswer(first.ToLowerInvariant())

        engine.NextItem()
        Dim wrong = If(engine.CurrentPrompt.Text = "K", "M"c, "K"c)
        Key(engine, wrong)
        engine.FinishKeyedAnswer()

        Assert.Equal(2, results.Count)
        Assert.True(results(0).IsCorrect)
        Assert.False(results(1).IsCorrect)
        Assert.Equal("Keying", results(1).InputMethod)
        Assert.Equal(wrong.ToString(), results(1).ActualText)
        engine.NextItem()
        Assert.False(engine.IsRunning)
        Dim session = profile.SessionHistory.Single()
        Assert.Equal(2, session.ItemsCompleted)
        Assert.Equal(1, session.CorrectItems)
        Assert.Equal(1, profile.Confusions.Values.Single().Count)
    End Sub

End Class
