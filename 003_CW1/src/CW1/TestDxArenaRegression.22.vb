' Exercises the caller pool's QRM stranger episode from start to finish. It checks how band levels
' scale the QRM chances, then starts episodes through reflection, moves the receiver off and back
' onto the stranger's frequency, and inspects the episode's private state and the logged traffic.
' The nested episode type is reached by name, so its fields StationHz, HeardTraffic, Protested,
' Deaf and Wake must keep those names. The in-flight count read through PoolCountInFlight is the
' signal each step waits on. The token source is cancelled in Finally.
Option Strict On
Imports System.Runtime.CompilerServices
Namespace CW1
Partial Module TestDxArenaRegression

    Private Async Function TestQrmStrangerStaysPutAsync() As Task
        ' GetNestedType with only NonPublic finds the type only while it stays non-public; after a
        ' rename or a visibility change qrmType is Nothing and every later field lookup fails.
        Dim qrmType As Type = GetType(ClassContestCallerPool).GetNestedType("QrmEpisodeState", Reflection.BindingFlags.NonPublic)
        ' GetField without binding flags finds only public instance or static fields, so the
        ' episode's fields must be public within the nested type.
        Dim episodeAt = Function(state As Object, name As String) As Object
                            Dim fi As Reflection.FieldInfo = qrmType.GetField(name)
                            Return fi.GetValue(state)
                        End Function
        Dim episodeCts As New Threading.CancellationTokenSource()
        Dim log As New List(Of String)
        Dim calls As New List(Of String)

        Dim vfo As New ClassArenaVfo(14025000L)
        Dim audio As New ClassContestBandAudio() With {.VfoHz = 14025000L}
        audio.Dispose()
        Dim pool As New ClassContestCallerPool(
            New ContestPoolConfig() With {
                .Contest = ClassContestDefinition.BuiltIns().First(Function(c) c.Id = "cqww"),
                .MaxVoices = 2, .Vfo = vfo, .QrmEnabled = True},
            audio, episodeCts.Token, Function() Persona("N0CALL"),
            Sub(s As String)
            End Sub,
            Sub(who As String, text As String)
                ' One lock guards both lists, and the test reads log under the same lock; calls
                ' keeps only the text so its count can be compared after the hold.
                SyncLock log
                    log.Add($"RXh ({who}): {text}")
                    calls.Add(text)
                End SyncLock
            End Sub,
            Sub(who As String, text As String)
                SyncLock log
                    log.Add($"OP {who} {text}")
                End SyncLock
            End Sub,
            Sub()
            End Sub,
            Sub()
            End Sub)
        ' A rise in this count is taken as proof that the pool has started new output.
        Dim active = Function() CInt(PoolCountInFlight(pool))
        ' Polls every 20 ms for up to 4 s, then evaluates the condition once more, so a condition
        ' that turns true at the deadline still counts; a timeout returns False rather than
        ' throwing.
        Dim waitFor = Async Function(cond As Func(Of Boolean)) As Task(Of Boolean)
                          Dim deadline = DateTime.UtcNow.AddMilliseconds(4000)
                          While DateTime.UtcNow < deadline
                              If cond() Then Return True
                              Await Task.Delay(20)
                          End While
                          Return cond()
                      End Function

        Try
            ' Dead band in propagation: no stranger and no tuner-upper.
            pool.SetBandLevels(Function(p As QsoPersona, tuned As Boolean) (0.02R, False, "PATH 7532 KM 2 HOPS"),
                               Function() 0.0R)
            ' The second delegate is the band level; at 0.0 both chances must be exactly zero.
            Dim deadChance = pool.QrmChancesPerSecond()
            pool.SetBandLevels(Function(p As QsoPersona, tuned As Boolean) (0.02R, False, "PATH 7532 KM 2 HOPS"),
                               Function() 0.5R)
            Dim openChance = pool.QrmChancesPerSecond()
            ' At level 0.5 the first chance must be 0.00215 within 1e-6; the second item is not
            ' checked for the open band.
            Check($"a dead band brings no QRM stranger and no tuner-upper; half-open half as many " &
                  $"({deadChance}, {openChance})",
                  deadChance.Item1 = 0 AndAlso deadChance.Item2 = 0 AndAlso
                  Math.Abs(openChance.Item1 - 0.00215R) < 0.000001R)

            Dim episodeTask As Task = Nothing
            Dim episode As Object = Nothing
            Dim stayed = False
            Dim acted = False
            Dim stationHz As Long
            Dim callsAtHold As Integer
            ' Up to 30 episodes are tried because an episode may not act again within the wait;
            ' the loop stops at the first one that does.
            For tries As Integer = 1 To 30
                vfo.SetRx(14025000L)
                audio.VfoHz = 14025000L
                ' The snapshot is taken before the start so the wait detects this episode's
                ' output, not earlier output.
                Dim stamp = active()
                episodeTask = CType(
                    InvokePrivateResult(pool, "RunQrmEpisodeAsync"), Task)
                Await waitFor(Function() active() > stamp)
                episode = GetField(Of Object)(pool, "_qrmEpisode")
                ' With Deaf forced to False the episode can hear, so staying put afterwards comes
                ' from the 3 kHz offset alone.
                qrmType.GetField("Deaf").SetValue(episode, False)
                stationHz = CLng(episodeAt(episode, "StationHz"))
                vfo.SetRx(14028000L)   ' tuned 3 kHz away
                audio.VfoHz = 14028000L
                Await Task.Delay(100)
                ' Keying and unkeying, then sending a QSY, gives the episode both a carrier and a
                ' request it must not hear at this offset.
                pool.OnUserTxStateChanged(True)
                pool.OnUserTxStateChanged(False)
                Await pool.HandleUserOverAsync(QsoUserActionKind.Qsy, "QSY QSY")

                stayed = Not CBool(episodeAt(episode, "HeardTraffic")) AndAlso
                         Not CBool(episodeAt(episode, "Protested"))
                callsAtHold = calls.Count
                Dim before = active()
                ' Releasing Wake makes the episode take its next turn now; if output follows, its
                ' frequency and the received-call count must match the values taken before.
                CType(qrmType.GetField("Wake").GetValue(episode), Threading.SemaphoreSlim).Release()
                Await waitFor(Function() active() > before)
                If active() > before Then
                    acted = True
                    stayed = stayed AndAlso CLng(episodeAt(episode, "StationHz")) = stationHz AndAlso
                             calls.Count = callsAtHold
                    Exit For
                End If
            Next
            Dim placed As String
            SyncLock log
                ' The first operator-callback line for the N0CALL stranger carries its placement,
                ' path text and S-meter reading.
                placed = log.FirstOrDefault(Function(l) l.StartsWith("OP QRM N0CALL"))
            End SyncLock
            ' stationHz comes from the last try and must lie within 300 Hz of 14025000, where the
            ' receiver sat when the episode began.
            Check($"the stranger lands within 300 Hz of the operator, its level from its path ('{placed}')",
                  Math.Abs(stationHz - 14025000L) <= 300L AndAlso placed IsNot Nothing AndAlso
                  placed.Contains("PATH 7532 KM") AndAlso placed.Contains(ClassQsoContentGenerator.SMeter(0.02R)))
            Check("tuned 3 kHz away: the stranger keeps its spot, hears neither the carrier nor the QSY, " &
                  "and the EYE shows nothing it cannot hear", acted AndAlso stayed)
            Await Task.Delay(100)
            ' Being 100 Hz off the stranger counts as on its spot, so this QSY should be heard and
            ' end the episode.
            vfo.SetRx(stationHz + 100L)
            audio.VfoHz = stationHz + 100L
            Await pool.HandleUserOverAsync(QsoUserActionKind.Qsy, "QSY QSY")
            Dim backOnSpot = Await waitFor(Function() episodeTask.IsCompleted)
            Dim apologized As Boolean
            SyncLock log
                apologized = log.Any(Function(l) l.StartsWith("RXh (QRM N0CALL): ") AndAlso
                                                 l.Contains("SRI"))
            End SyncLock
            Check("back on its spot the QSY reaches it: it apologizes and leaves",
                  backOnSpot AndAlso apologized)

            ' After a band change the pool's loop must emit nothing more.
            Dim strangerTask = CType(InvokePrivateResult(pool, "RunQrmEpisodeAsync"), Task)
            ' Waiting for a rise ensures this stranger is already transmitting when the band
            ' change hits.
            Dim callsBefore = active()
            Await waitFor(Function() active() > callsBefore)
            Dim atChange = active()
            pool.ClearForBandChange()
            Dim quiet = Await waitFor(Function() strangerTask.IsCompleted)
            ' The count captured at the change must not grow, and the episode task must finish
            ' within 4 s.
            Check("after a band change the stranger calls no more on the new band",
                  quiet AndAlso active() = atChange)
        Finally
            ' Cancels the token given to the pool whether the checks passed or threw.
            episodeCts.Cancel()
        End Try
    End Function

End Module
End Namespace
