Imports CW1

''' <summary>AUTO LOG through the engine (the window's PADDLE LOGGING switch).</summary>
Partial Public Class ArenaEngineTests

    ''' <summary>With AUTO LOG on, the TU that completes the QSO logs it under the call the operator
    ''' put in the CALL box, graded and scored, with no log key pressed.</summary>
    <Fact>
    Public Async Function AutoLogLogsTheCompletedQso() As Task
        Dim engine As New ClassContestArenaEngine(New SilentRouter()) With {.AutoLogEnabled = True}
        Dim heard = Recorder(engine)
        Dim keys = StartCqWw(engine)
        Try
            Await engine.SendFunctionKeyAsync(0, keys, New QsoEntryFieldsSnapshot())
            Dim callsign = Await WaitFor(Function() StationCall(heard))
            Assert.True(callsign IsNot Nothing, String.Join(vbLf, heard))
            engine.AutoLogEntryCall = callsign
            Dim before = heard.Count
            Await engine.SendHisCallAndExchAsync(keys, New QsoEntryFieldsSnapshot With {.Callsign = callsign})
            Dim exchange = Await WaitFor(Function() After(heard, before).FirstOrDefault(Function(h) h.StartsWith("Note: " & callsign & ": ") AndAlso h.Contains("NN ")))
            Assert.True(exchange IsNot Nothing, String.Join(vbLf, heard))
            Await engine.SendFunctionKeyAsync(2, keys, New QsoEntryFieldsSnapshot With {.Callsign = callsign})
            Assert.Equal("1", Await WaitFor(Function() If(engine.QsoCount > 0, engine.QsoCount.ToString(), Nothing), 15000))
            Assert.Equal(callsign, engine.LoggedQsos(0).Callsign)
            Assert.True(engine.LoggedQsos(0).CallOk AndAlso engine.Score > 0, String.Join(vbLf, heard))
        Finally
            engine.StopSession()
        End Try
    End Function

End Class
