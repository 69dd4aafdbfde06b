Namespace CW1
    ''' <summary>
    ''' Tests the building blocks of the Host's presence monitor refresh:
    ''' The live watch signature (target channels, target roles, and the
    ''' own-Operator-ID) is diffed against the running monitor so roster changes
    ''' (Client &lt;-&gt; Host) and Operator-ID changes refresh the live presence
    ''' watches.
    ''' </summary>
    Module TestPresenceMonitorRefresh

        Public Function RunTests() As String
            Dim ran As Integer = 0
            ' The first failed check throws and stops the run, so later checks do not run.
            Dim eq As Action(Of Boolean, String) =
                Sub(ok As Boolean, label As String)
                    If Not ok Then
                        Throw New InvalidOperationException(label)
                    End If
                    ran += 1
                End Sub

            ' --- the converged delta decision -------------------------------
            Dim plan As Func(Of String, Boolean, String, String, Boolean, String, String) = AddressOf ClassRemoteHostPresenceMonitor.DescribeChannelRefresh

            ' Unchanged desired target -> no change
            eq(plan("row1", True, "OP1", "row1", True, "OP1") = "", "Unchanged client target stays")

            ' Operator-ID case and surrounding spaces do not trigger a change
            eq(plan("row1", True, "op1", "row1", True, "OP1 ") = "", "Operator-ID compared without case and spaces")

            ' Host targets carry no Operator-ID and are not affected by the roster's own Operator-ID
            eq(plan("__mystation__", False, "", "__mystation__", False, "DXARENA1") = "", "Unchanged host target stays")

            ' Client -> Host on the same channel must join the channel again
            eq(plan("row1", True, "ZZOTHEROP", "__mystation__", False, "DXARENA1") <> "", "Client -> Host on the same channel is joined again")

            ' Own presence no longer wanted -> leave the channel
            eq(plan("row1", True, "OP1", "row1", False, "OP1") <> "", "Own presence no longer wanted is dropped")

            ' Own presence newly wanted -> join the channel
            eq(plan("row1", False, "", "row1", True, "OP1") <> "", "Own presence newly wanted is added")

            ' Changed Operator-ID on a tracked channel -> join the channel anew
            eq(plan("row1", True, "OP1", "row1", True, "OP2") <> "", "Changed Operator-ID is tracked again")

            ' Changed Operator-ID on a read-only channel -> nothing to do
            eq(plan("row1", False, "OP1", "row1", False, "OP2") = "", "Changed Operator-ID on a read-only channel stays")

            ' A track wanted without an Operator-ID stays read-only
            eq(plan("row1", False, "", "row1", True, "") = "", "Track wanted without an Operator-ID stays read-only")

            ' The row moved onto another channel -> join again
            eq(plan("row1", False, "", "row2", False, "") <> "", "Changed row id is joined again")

            ' --- the watch signature ------------------------------------------
            Dim signature As Func(Of List(Of ClassRemotePresenceWatchTarget), String, String) = AddressOf FormRemoteConnect.BuildPresenceMonitorSignature
            ' Both lists watch "CH-A". Only the row id and the track flag differ, which isolates
            ' the Client -> Host change.
            Dim onAir As New List(Of ClassRemotePresenceWatchTarget) From {
                New ClassRemotePresenceWatchTarget("row1", "CH-A", True)}
            Dim hosting As New List(Of ClassRemotePresenceWatchTarget) From {
                New ClassRemotePresenceWatchTarget("__mystation__", "CH-A", False)}

            ' An empty watch set always has the stopped signature
            eq(signature.Invoke(New List(Of ClassRemotePresenceWatchTarget), "OP1") = "" AndAlso
                   signature.Invoke(Nothing, "OP1") = "", "Empty watch set has the stopped signature")

            ' Client -> Host on the same channel changes the signature
            eq(signature.Invoke(onAir, "OP1") <> signature.Invoke(hosting, "OP1"), "Client -> Host on the same channel changes the signature")

            ' Operator-ID change changes the signature
            eq(signature.Invoke(onAir, "OP1") <> signature.Invoke(onAir, "OP2"), "Operator-ID change changes the signature")

            ' Operator-ID case does not change the signature
            eq(signature.Invoke(onAir, "OP1") = signature.Invoke(onAir, "op1"), "Operator-ID case does not change the signature")

            ' The target order does not change the signature
            Dim wantsTwo As New List(Of ClassRemotePresenceWatchTarget) From {
                New ClassRemotePresenceWatchTarget("r1", "CH-A", True),
                New ClassRemotePresenceWatchTarget("r2", "CH-B", True)}
            ' Reuses the same target instances, so only the order differs from wantsTwo.
            Dim reversed As New List(Of ClassRemotePresenceWatchTarget) From {wantsTwo(1), wantsTwo(0)}
            eq(signature.Invoke(wantsTwo, "OP1") = signature.Invoke(reversed, "OP1"), "Target order does not change the signature")

            ' "0 failed" is fixed text. Reaching this line means every check passed.
            Return $"TestPresenceMonitorRefresh: {ran} passed, 0 failed."
        End Function

        ''' <summary>
        ''' Exercises the live roster refresh against the real presence backend:
        ''' A second client watches the channel, and the Client -&gt; Host -&gt;
        ''' Client change is applied live to the running Host monitor. The
        ''' Host's Client presence must vanish from the channel and reappear
        ''' under the current Operator-ID.
        ''' </summary>
        Public Function RunLiveTest() As String
            ' Blocks the caller until the whole live round trip finishes, which takes several
            ' seconds.
            Return RunLiveTestAsync().GetAwaiter().GetResult()
        End Function

        Private Function OnlineIds(monitor As ClassRemoteHostPresenceMonitor, channel As String) As List(Of String)
            ' Reads the monitor's private "_rosters" field by reflection, so renaming or retyping
            ' that field breaks this helper. A missing field yields Nothing and TryGetValue then
            ' throws, which WaitForAsync swallows, so the wait simply times out.
            Dim rosters As Dictionary(Of String, Dictionary(Of String, ClassRemoteStationPresence)) =
                CType(GetType(ClassRemoteHostPresenceMonitor).GetField("_rosters",
                    Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(monitor),
                    Dictionary(Of String, Dictionary(Of String, ClassRemoteStationPresence)))
            Dim roster As Dictionary(Of String, ClassRemoteStationPresence) = Nothing
            If Not rosters.TryGetValue(channel, roster) OrElse (roster Is Nothing) Then
                Return New List(Of String)()
            End If
            ' Only entries with role "online" count. The observer's own read-only watch never
            ' shows up here, so the Count = 0 checks test only the Host monitor's presence.
            Return roster.Values.Where(
                Function(entry) (entry IsNot Nothing) AndAlso (entry.Role = "online")).
                Select(Function(entry) entry.Id).ToList()
        End Function

        Private Async Function RunLiveTestAsync() As Task(Of String)
            Dim ran As Integer = 0
            Dim eq As Action(Of Boolean, String) =
                Sub(ok As Boolean, label As String)
                    If Not ok Then
                        Throw New InvalidOperationException(label)
                    End If
                    ran += 1
                End Sub

            ' A fresh random channel per run keeps presences from earlier or parallel runs out of
            ' the observer's roster.
            Dim channel As String = New ClassRemoteAudioChannelHelper().BuildPresenceChannelName("ZZTEST" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant(), Guid.NewGuid().ToString("N"))
            Dim hostMonitor As New ClassRemoteHostPresenceMonitor()
            Dim observer As New ClassRemoteHostPresenceMonitor()
            eq(hostMonitor.IsConfigured, "Presence backend configured")

            Dim hostLog As New List(Of String)()
            ' The Log event may be raised off the test's thread, so every access to hostLog is
            ' locked.
            AddHandler hostMonitor.Log, Sub(m As String)
                                            SyncLock hostLog
                                                hostLog.Add(m)
                                            End SyncLock
                                        End Sub

            ' The failure is held rather than thrown at once, so both monitors are always stopped
            ' before it is rethrown.
            Dim failure As Exception = Nothing
            Try
                ' The Client's presence online (as its station monitor holds it).
                Await hostMonitor.StartAsync(New List(Of ClassRemotePresenceWatchTarget) From {
                    New ClassRemotePresenceWatchTarget("row-guid", channel, True)}, "ZZCLIENTOP")
                ' An empty Operator-ID with track False keeps the observer read-only, so it adds
                ' no online presence of its own.
                Await observer.StartAsync(New List(Of ClassRemotePresenceWatchTarget) From {
                    New ClassRemotePresenceWatchTarget("observer", channel, False)}, "")

                eq(Await WaitForAsync(Function() OnlineIds(observer, channel).Contains("ZZCLIENTOP"), 10000), "Observer sees the client's online presence")

                ' The Host takes over the channel under its own Operator-ID.
                Await hostMonitor.UpdateTargetsAsync(New List(Of ClassRemotePresenceWatchTarget) From {
                    New ClassRemotePresenceWatchTarget("__mystation__", channel, False)}, "ZZHOSTOP")
                ' Client -> Host keeps the same channel, so the online presence disappears only if
                ' the monitor leaves and rejoins the channel.
                eq(Await WaitForAsync(Function() OnlineIds(observer, channel).Count = 0, 10000), "Observer sees the online presence gone after Client -> Host")

                Dim joinedAgain As Boolean
                SyncLock hostLog
                    ' Matches the monitor's log wording literally, so changing the text "joining
                    ' it again" in the monitor fails this check.
                    joinedAgain = hostLog.Any(Function(m) m.Contains("joining it again"))
                End SyncLock
                eq(joinedAgain, "The monitor logs that it joined the channel again")

                ' Let the rejoined channel settle on the wire.
                Await Task.Delay(1500)

                ' No online presence comes back under the Host's Operator-ID.
                eq(OnlineIds(observer, channel).Count = 0, "No online presence comes back under the host's Operator-ID")

                ' Host -> Client again.
                Await hostMonitor.UpdateTargetsAsync(New List(Of ClassRemotePresenceWatchTarget) From {
                    New ClassRemotePresenceWatchTarget("row-guid", channel, True)}, "ZZCLIENTOP2")
                ' SequenceEqual needs exactly one online entry. This fails if the old "ZZCLIENTOP"
                ' is still listed or if the new ID appears twice.
                eq(Await WaitForAsync(Function() OnlineIds(observer, channel).SequenceEqual(New String() {"ZZCLIENTOP2"}), 10000), "Host -> Client tracks again under the current Operator-ID")
            Catch ex As Exception
                failure = ex
            End Try

            Await hostMonitor.StopAsync()
            Await observer.StopAsync()

            If failure IsNot Nothing Then
                ' The passed count shows which check failed, and the inner exception keeps the
                ' original stack.
                Throw New InvalidOperationException($"{failure.Message} (after {ran} passed)", failure)
            End If
            Return $"TestPresenceMonitorRefresh live: {ran} passed, 0 failed."
        End Function

        Private Async Function WaitForAsync(condition As Func(Of Boolean), timeoutMs As Integer) As Task(Of Boolean)
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' Polls every 200 ms until the timeout. With 10000 ms that is at most about 50 checks,
            ' and the last one may run up to 200 ms before the deadline.
            Do While sw.ElapsedMilliseconds < timeoutMs
                ' A throwing condition counts as "not yet". Its exception is never reported, only
                ' the timeout.
                Try
                    If condition.Invoke() Then
                        Return True
                    End If
                Catch
                End Try
                Await Task.Delay(200)
            Loop
            ' A timeout returns False instead of throwing, and eq turns it into the labelled
            ' failure.
            Return False
        End Function

    End Module
End Namespace
