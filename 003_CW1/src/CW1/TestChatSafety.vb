' Exercises the chat safety features end to end without a network or sound card and returns a text
' report. RunTests points the shared ClassChatSafety.Current at a preferences file in a fresh temp
' directory. It then drives ChatService, TimingPlaybackService, the chat and lobby forms and the
' safety dialogs, reaching private members through small reflection helpers. Each assertion goes
' through one Check closure that stops the run at the first failure. Audio goes to a SilentOutput
' fake, and the Finally block restores the global safety instance and license context and deletes
' the temp directory.
Imports System.ComponentModel
Imports System.ComponentModel.Design

Namespace CW1
Public Module TestChatSafety
    ''' <summary>
    ''' Lets the reflection helpers find only non-public instance members, so every name passed to
    ''' Invoke, SetField or GetField must be a private or friend member of the target's own type.
    ''' </summary>
    Private Const Flags As Reflection.BindingFlags =
        Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic

    Public Function RunTests() As String
        Dim passed = 0
        Dim report As New System.Text.StringBuilder()
        ' The global safety instance and the license context are process-wide, so both are saved
        ' here and restored in Finally, even when a check throws.
        Dim previous = ClassChatSafety.Current
        Dim previousLicenseContext = LicenseManager.CurrentContext
        ' A GUID-named directory keeps parallel or repeated runs from sharing one preferences
        ' file, and Finally deletes it recursively.
        Dim directory = IO.Path.Combine(IO.Path.GetTempPath(),
                                        "bratenia-chat-safety-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(directory)
        Dim path = IO.Path.Combine(directory, "MorseChatSafety.json")
        Dim safety = New ClassChatSafety(path)
        ' Installing the test instance as Current lets the service, playback and forms built below
        ' see the blocks and acceptance this method changes on safety.
        ClassChatSafety.Current = safety

        ' Throws with the title as the message on the first failed check, so a run reports at most
        ' one failure; passed and report are captured by the closure and feed the final summary.
        Dim Check As Action(Of Boolean, String) =
            Sub(ok, title)
                If Not ok Then Throw New InvalidOperationException(title)
                passed += 1
                report.AppendLine("PASS " & title)
            End Sub

        Try
            Dim service = New ChatService(Nothing, Nothing, "room:OFFLINE-SAFETY")
            Check(Not safety.RulesAccepted, "New preferences require acceptance")
            ' The async entry points are wrapped in Sub lambdas and their tasks are discarded, so
            ' rejected becomes True only if InvalidOperationException is thrown synchronously,
            ' before any Task is returned.
            For Each operation As Action In {Sub() service.ConnectAsync(),
                                              Sub() service.ConnectLobbyAsync(Nothing),
                                              Sub() service.JoinRoomAsync("3530", "SELF")}
                Dim rejected As Boolean
                Try
                    operation()
                Catch ex As InvalidOperationException
                    rejected = True
                End Try
                Check(rejected, "Connection entry point rejects before network work")
            Next

            ' AcceptRules must report a successful write, and a second instance on the same path
            ' proves the acceptance was read back from disk.
            Check(safety.AcceptRules() AndAlso
                  New ClassChatSafety(path).RulesAccepted,
                  "Rules acceptance survives restart")
            For Each term In {"fuck", "fucking", "motherfucker", "asshole", "cunt",
                               "arschloch", "wichser", "fotze", "hurensohn"}
                ' Each term is upper-cased and framed by "CQ " and "!", so matching must ignore
                ' case and treat punctuation as a word boundary.
                Check(ClassChatSafety.HasBlockedText("CQ " & term.ToUpperInvariant() & "!"),
                      "Exact typed word: " & term)
            Next
            ' Full-width letters fold to plain ASCII under NFKC, so the blocked word must be found
            ' after normalization.
            Check(ClassChatSafety.HasBlockedText("ｆｕｃｋ"), "NFKC normalization matches the web policy")
            ' Each token here only contains a blocked term or adds a suffix to one, so
            ' HasBlockedText must match whole words from its list and nothing else.
            Check(Not ClassChatSafety.HasBlockedText("Scunthorpe FUCKER FOTZEN TU 73 DL2CC/P"),
                  "No substring matching or extra blacklist terms")
            ' The own callsign is refused even when its case differs from the current user ("self"
            ' vs "SELF"), and a "System" row is refused too.
            Check(Not safety.SetBlocked("SELF", True, "self") AndAlso
                  Not safety.SetBlocked("System", True, "SELF"),
                  "Own and system rows cannot be blocked")
            ' Leading and trailing spaces are trimmed and case is folded, so " other/p " and
            ' "OTHER/p" name the same block after a reload.
            Check(safety.SetBlocked(" other/p ", True, "SELF") AndAlso
                  New ClassChatSafety(path).IsBlocked("OTHER/p"),
                  "Normalized local block survives restart")
            Check(safety.SetBlocked("OTHER/P", False, "SELF") AndAlso
                  Not New ClassChatSafety(path).IsBlocked("other/p"),
                  "Unblock survives restart")
            ' This path puts a file name under the existing JSON file, so the directory cannot be
            ' created and every save fails. The in-memory state must still change while the call
            ' returns False.
            Dim readOnlySafety = New ClassChatSafety(IO.Path.Combine(path, "not-a-directory.json"))
            Check(Not readOnlySafety.SetBlocked("OTHER", True, "SELF") AndAlso readOnlySafety.IsBlocked("OTHER"),
                  "Failed persistence keeps session block and reports failure")
            Check(Not readOnlySafety.AcceptRules() AndAlso readOnlySafety.RulesAccepted,
                  "Failed persistence keeps session acceptance")
            ' A RulesAccepted value that is not the current rules version must count as not
            ' accepted when the file is loaded.
            IO.File.WriteAllText(path, "{""RulesAccepted"":""old""}")
            Check(Not New ClassChatSafety(path).RulesAccepted,
                  "An older rules version requires new acceptance")
            ' Rewrites the current acceptance over the file that was just replaced, because the
            ' service calls below need accepted rules.
            safety.AcceptRules()

            Dim receivedMessages = 0
            Dim receivedTimings = 0
            Dim receivedInvitations = 0
            ' The counters record what reaches subscribers, so the checks can tell dropped
            ' broadcasts from delivered ones.
            AddHandler service.OnMessageReceived,
                Sub(user, message, time) receivedMessages += 1
            AddHandler service.OnTimingReceived,
                Sub(user, timings, sequence) receivedTimings += 1
            AddHandler service.OnLobbyPrivateQsoReceived,
                Sub(fromUser, targetUser, room, action) receivedInvitations += 1

            ' The same parsed timing, message and invitation packets are sent before, during and
            ' after the block, so only the block state differs between deliveries.
            Dim blockedTiming = Newtonsoft.Json.Linq.JObject.Parse(
                "{""event"":""timing"",""payload"":{""user"":""OTHER"",""seqStart"":0," &
                """timings"":[{""seq"":0,""type"":0,""us"":60000}]}}")
            Dim blockedMessage = Newtonsoft.Json.Linq.JObject.Parse(
                "{""event"":""message"",""payload"":{""user"":""OTHER"",""text"":""TU""}}")
            Dim blockedInvitation = Newtonsoft.Json.Linq.JObject.Parse(
                "{""event"":""private_qso"",""payload"":{""from"":""OTHER"",""target"":""SELF""," &
                """room"":""PQ-SECRET"",""action"":""request""}}")
            ' HandleBroadcast is private, so it is called through reflection with the packet and a
            ' room topic, just as a received broadcast would be handled.
            Invoke(service, "HandleBroadcast", blockedTiming, "room:3530")
            Check(receivedTimings = 1, "Unblocked keyed packets are delivered without text filtering")
            safety.SetBlocked("OTHER", True, "SELF")
            Invoke(service, "HandleBroadcast", blockedTiming, "room:3530")
            Invoke(service, "HandleBroadcast", blockedMessage, "room:3530")
            Invoke(service, "HandleBroadcast", blockedInvitation, "room:OFFLINE-SAFETY")
            ' After the block, the timing count stays at one and the other two counters stay at
            ' zero, so all three event kinds are dropped by sender.
            Check(receivedTimings = 1 AndAlso receivedMessages = 0 AndAlso
                  receivedInvitations = 0,
                  "Blocked sender is rejected before content and invitations reach UI")
            safety.SetBlocked("OTHER", False, "SELF")
            Invoke(service, "HandleBroadcast", blockedMessage, "room:3530")
            Check(receivedMessages = 1, "Unblock restores future receive traffic")
            ' The send result is waited on synchronously; False means the outbound filter refused
            ' the text before anything was sent.
            Check(Not service.TrySendMessageAsync("fuck").GetAwaiter().GetResult(),
                  "Outbound service also rejects filtered typed text")

            Dim buffer = New TimingJitterBuffer(0)
            Dim outputs = New List(Of SilentOutput)()
            ' The factory records every output it creates, so the checks can see how many
            ' per-sender players exist and whether each was started or disposed.
            Using timing As New TimingPlaybackService(
                    buffer, False,
                    Function()
                        Dim output As New SilentOutput()
                        outputs.Add(output)
                        Return output
                    End Function)
                Dim packet = New List(Of ClassTiming) From {
                    New ClassTiming With {.TimingType = 0,
                                           .TimingMicroSeconds = 60_000,
                                           .SequenceNumber = 1}}
                ' "other" is pushed in lower case while the block below uses "OTHER", so the
                ' playback block must match callsigns without regard to case.
                timing.Push("other", packet)
                timing.Push("FRIEND", packet)
                ' The "other" output is created first, which is why outputs(0) belongs to the
                ' sender that is blocked later.
                Invoke(timing, "RenderAndPush", "other", packet, 600)
                Invoke(timing, "RenderAndPush", "FRIEND", packet, 650)
                Check(outputs.Count = 2 AndAlso outputs.All(Function(output) output.Started),
                      "Independent sender audio outputs start without hardware")
                ' Blocking through the shared instance, without any direct call on the playback
                ' service, must dispose that sender's output and drop its buffered timings.
                safety.SetBlocked("OTHER", True, "SELF")
                Check(outputs(0).Disposed AndAlso Not outputs(1).Disposed,
                      "Block stops only that sender's queued PCM/output")
                Check(buffer.GetBufferedDuration("other") = 0 AndAlso
                      buffer.GetBufferedDuration("FRIEND") > 0,
                      "Block drops only that sender's timing queue")
                ' A packet that arrives after the block must neither refill the buffer nor make
                ' the factory build a third output.
                timing.Push("other", packet)
                Invoke(timing, "RenderAndPush", "other", packet, 600)
                Check(buffer.GetBufferedDuration("other") = 0 AndAlso outputs.Count = 2,
                      "In-flight blocked packets cannot restart audio")
            End Using

            ' The forms are built under a design-time license context. The previous context is
            ' restored after the Using block and again in Finally.
            LicenseManager.CurrentContext = New DesigntimeLicenseContext()
            Using chat As New FormChat(), selection As New FormChatSelection()
                Prepare(chat)
                Prepare(selection)
                SetField(chat, "_currentCallsign", "SELF")
                SetField(selection, "_chatService", service)
                selection.TextBoxCallsign.Text = "SELF"
                ' A fixed UTC value lets the report-timestamp check compare the row's Tag exactly.
                Dim utc = New DateTime(2026, 10, 3, 18, 15, 0, DateTimeKind.Utc)
                Invoke(chat, "Chat_OnMessageReceived", "FRIEND", "fuck", utc)
                ' Cells(2) holds the message text. A filtered message is stored as the
                ' FilteredMessage placeholder, and the queue check below shows no CW is scheduled
                ' for it.
                Check(chat.DataGridViewChat.Rows.Count = 1 AndAlso
                      CStr(chat.DataGridViewChat.Rows(0).Cells(2).Value) = safety.FilteredMessage,
                      "Filtered received text creates only a placeholder, no glyphs")
                Check(CType(GetField(chat, "_morseQueue"),
                            Collections.ICollection).Count = 0,
                      "Filtered received text never queues CW")
                Invoke(selection, "Chat_OnLobbyMessageReceived", "FRIEND", "ARSCHLOCH", utc)
                Check(CStr(selection.DataGridViewLobbyChat.Rows(0).Cells(2).Value) =
                      safety.FilteredMessage,
                      "Lobby receives the same typed-text placeholder")
                Check(CDate(chat.DataGridViewChat.Rows(0).Cells(0).Tag) = utc,
                      "Report retains full UTC timestamp")
                ' OTHER must be unblocked here so its chat row and invitation are accepted as the
                ' setup for the block that follows.
                safety.SetBlocked("OTHER", False, "SELF")
                Invoke(chat, "AddToChat", "OTHER", "old text", utc)
                Invoke(selection, "Chat_OnLobbyPrivateQsoReceived",
                       "OTHER", "SELF", "PQ-SECRET", "request")
                Dim pending = CType(GetField(selection,
                    "_pendingPrivateQsoRequests"), Dictionary(Of String, String))
                Check(pending.ContainsKey("OTHER"), "Existing invitation fixture is pending")
                ' With CW playback on and the queue flagged as running, both enqueued messages are
                ' expected to stay in _morseQueue; the later count of one relies on that.
                chat.CBPlayMessagesAsCW.Checked = True
                SetField(chat, "_morseQueueRunning", True)
                Invoke(chat, "EnqueueMorseMessage", "OTHER", "TU", False)
                Invoke(chat, "EnqueueMorseMessage", "FRIEND", "73", False)
                ' Playback of an OTHER message is simulated by a cancellation source the test
                ' keeps, so it can tell whether the block cancelled it.
                Dim active = New Threading.CancellationTokenSource()
                SetField(chat, "_activeMessageUser", "OTHER")
                SetField(chat, "_activeMessageCts", active)
                safety.SetBlocked("OTHER", True, "SELF")
                ' SafetyBlocksChanged is called directly on both forms, so their cleanup has
                ' finished before the checks.
                Invoke(chat, "SafetyBlocksChanged")
                Invoke(selection, "SafetyBlocksChanged")
                ' The grid held the FRIEND placeholder and the OTHER row; only the FRIEND row
                ' should remain, and the active OTHER playback should be cancelled.
                Check(chat.DataGridViewChat.Rows.Count = 1 AndAlso
                      active.IsCancellationRequested,
                      "Block removes prior sender rows and cancels active text playback")
                Check(CType(GetField(chat, "_morseQueue"),
                            Collections.ICollection).Count = 1,
                      "Other participant's queued text playback survives")
                Check(pending.Count = 0 AndAlso
                      CStr(GetField(selection, "_incomingPrivateQsoFrom")) = "",
                      "Block dismisses the pending invitation locally")
                ' These calls stand for UI callbacks that were already queued when the block
                ' happened. Both must respect the current block and add no row.
                Invoke(chat, "SymbolRow_Opened", "OTHER", utc)
                Invoke(chat, "Chat_OnMessageReceived", "OTHER", "TU", utc)
                Check(chat.DataGridViewChat.Rows.Count = 1,
                      "Queued UI callbacks cannot re-add blocked content")
                Check(chat.DataGridViewParticipants.ContextMenuStrip Is chat.ChatContextMenu AndAlso
                      selection.DataGridViewLobbyChat.ContextMenuStrip Is selection.ParticipantContextMenu,
                      "Existing menus cover participant and message rows in both windows")
                chat.DataGridViewChat.Rows(0).Selected = True
                Check(ClassChatSafetyUi.SelectedRow(chat.DataGridViewChat) Is chat.DataGridViewChat.Rows(0),
                      "Keyboard menus target the selected row")
                ' Row and column -1 describe a right-click outside any cell; the handler must
                ' clear the menu target rather than keep the earlier selection.
                Dim blankMenu As New DataGridViewCellMouseEventArgs(
                    -1, -1, 0, 0,
                    New MouseEventArgs(Windows.Forms.MouseButtons.Right, 1, 0, 0, 0))
                Invoke(chat, "DataGridViewChat_CellMouseDown", chat.DataGridViewChat, blankMenu)
                Check(ClassChatSafetyUi.SelectedRow(chat.DataGridViewChat) Is Nothing,
                      "Empty-space menu cannot target a stale participant")
                ' Stops the simulated playback before the forms are disposed.
                Invoke(chat, "StopMessagePlaybackAsync")
            End Using
            LicenseManager.CurrentContext = previousLicenseContext

            ' The 1100-character last field checks the length limit: the body must end with
            ' exactly 1000 x's and contain no run of 1001.
            Dim body = ClassChatSafety.ReportBody("OTHER", "SELF", "PQ-SECRET",
                                                   DateTime.UtcNow,
                                                   "selected &bcc=evil@example.com",
                                                   New String("x"c, 1100))
            Dim mailto = ClassChatSafety.ReportMailto(body)
            Check(body.Contains("Private QSO") AndAlso Not body.Contains("PQ-SECRET"),
                  "Report conceals the private room code")
            ' The recipient prefix is fixed, and the body is escaped, so an "&" from user text
            ' must not appear raw and start an extra mailto field.
            Check(mailto.StartsWith("mailto:support@bratenia.example?subject=MorseChat%20report&body=") AndAlso
                  Not mailto.Contains("&bcc="),
                  "Fixed recipient and escaped body prevent mail header injection")
            Check(body.EndsWith(New String("x"c, 1000)) AndAlso
                  Not body.Contains(New String("x"c, 1001)),
                  "Report fields are bounded")
            ' The generation number lets keying snapshots notice that a dialog opened or closed.
            ' Entering must change it, and entering plus leaving must add exactly two, for example
            ' 5 to 7.
            Dim generationBeforeModal = safety.ModalGeneration
            safety.EnterDialog()
            Check(safety.ModalOpen AndAlso safety.ModalGeneration <> generationBeforeModal,
                  "Modal entry invalidates keying snapshots")
            safety.LeaveDialog()
            Check(Not safety.ModalOpen AndAlso
                  safety.ModalGeneration = generationBeforeModal + 2,
                  "Modal exit invalidates buffered keying before resume")

            ' Every layout check runs once per UI language, because translated text changes label
            ' sizes.
            For Each language In {"en", "de"}
                safety.SetLanguage(language)
                Using firstUse As New FormChatSafety(True, "SELF"),
                      manage As New FormChatSafety(False, "SELF"),
                      reportForm As New FormChatReport()
                    reportForm.SetReport("OTHER", "SELF", "3530", DateTime.UtcNow, "TU")
                    ' The first-use dialog (True) leaves out the blocked list and unblock button
                    ' and must be shorter than the management dialog.
                    Check(Not firstUse.Controls.Contains(firstUse.BlockedList) AndAlso
                          Not firstUse.Controls.Contains(firstUse.UnblockButton) AndAlso
                          firstUse.ClientSize.Height < manage.ClientSize.Height,
                          language & " agreement shows the rules only")
                    Check(manage.Controls.Contains(manage.BlockedList) AndAlso
                          manage.Controls.Contains(manage.UnblockButton),
                          language & " menu dialog keeps blocked-callsign management")
                    For Each dialog As Form In {firstUse, manage, reportForm}
                        ' Every direct child control must lie fully inside the client area.
                        Check(dialog.Controls.Cast(Of Control)() _
                                .All(Function(c) dialog.ClientRectangle.Contains(c.Bounds)),
                              language & " dialog controls fit")
                        For Each promptLabel In dialog.Controls.OfType(Of Label)()
                            ' Each label's text is measured with word wrapping at the label's
                            ' width and unlimited height; the result must fit the label's height.
                            ' The check title uses only the first line of the text.
                            Dim measured = TextRenderer.MeasureText(
                                promptLabel.Text,
                                promptLabel.Font,
                                New Size(promptLabel.Width, Integer.MaxValue),
                                TextFormatFlags.WordBreak)
                            Check(measured.Height <= promptLabel.Height,
                                  language & " label fits: " &
                                  promptLabel.Text.Split(ControlChars.Cr)(0))
                        Next
                        ' Screenshots are saved only when this environment variable names a
                        ' folder. Each dialog is shown off-screen, the pending paint is processed,
                        ' and the dialog is saved as TypeName[-manage]-language.png.
                        Dim fixtures = Environment.GetEnvironmentVariable(
                            "BRATENIA_CHAT_SAFETY_FIXTURES")
                        If Not String.IsNullOrEmpty(fixtures) Then
                            IO.Directory.CreateDirectory(fixtures)
                            dialog.StartPosition = FormStartPosition.Manual
                            dialog.Location = New Point(-32000, -32000)
                            dialog.ShowInTaskbar = False
                            dialog.Show()
                            Windows.Forms.Application.DoEvents()
                            Using bitmap As New Bitmap(dialog.Width, dialog.Height)
                                dialog.DrawToBitmap(bitmap, dialog.ClientRectangle)
                                Dim suffix = If(dialog Is manage, "-manage", "")
                                bitmap.Save(IO.Path.Combine(
                                    fixtures,
                                    $"{dialog.GetType().Name}{suffix}-{language}.png"))
                            End Using
                            dialog.Hide()
                        End If
                    Next
                    ' Editing the reason must update the draft text immediately, with the reason
                    ' at the end.
                    reportForm.ReasonText.Text = "Spam"
                    Check(reportForm.DraftText.Text.EndsWith("Spam"),
                          language & " editable reason updates the reviewable draft")
                End Using
            Next

            report.AppendLine($"{passed} passed, 0 failed.")
        Catch ex As Exception
            ' The exception text is followed by "1 failed", because Check stops at the first
            ' failing assertion.
            report.AppendLine(ex.ToString())
            report.AppendLine($"{passed} passed, 1 failed.")
        Finally
            ClassChatSafety.Current = previous
            LicenseManager.CurrentContext = previousLicenseContext
            IO.Directory.Delete(directory, True)
        End Try
        Return report.ToString()
    End Function

    ''' <summary>
    ''' Runs the private InitializeV2Shell setup, then shows the form far off-screen and out of the
    ''' taskbar, so its controls are live without a visible window.
    ''' </summary>
    Private Sub Prepare(form As Form)
        Invoke(form, "InitializeV2Shell")
        form.StartPosition = FormStartPosition.Manual
        form.Location = New Point(-32000, -32000)
        form.ShowInTaskbar = False
        form.Show()
    End Sub

    ''' <summary>
    ''' Looks a method up by name only; a missing name returns Nothing, and the next call then
    ''' throws. The outer Catch reports this as a failure.
    ''' </summary>
    Private Function Invoke(target As Object, name As String,
                            ParamArray arguments() As Object) As Object
        Return target.GetType().GetMethod(name, Flags).Invoke(target, arguments)
    End Function

    Private Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, Flags).SetValue(target, value)
    End Sub

    Private Function GetField(target As Object, name As String) As Object
        Return target.GetType().GetField(name, Flags).GetValue(target)
    End Function

    ''' <summary>
    ''' Fake IWavePlayer that plays nothing and only records Play and Dispose, so playback tests run
    ''' without an audio device.
    ''' </summary>
    Private Class SilentOutput
        Implements NAudio.Wave.IWavePlayer

        Public Started, Disposed As Boolean
        Public Event PlaybackStopped As EventHandler(Of NAudio.Wave.StoppedEventArgs) _
            Implements NAudio.Wave.IWavePlayer.PlaybackStopped
        Public Property Volume As Single Implements NAudio.Wave.IWavePlayer.Volume
        Public ReadOnly Property OutputWaveFormat As NAudio.Wave.WaveFormat _
            Implements NAudio.Wave.IWavePlayer.OutputWaveFormat
            Get
                ' Reports 44,100 Hz, 16-bit, mono as the output format.
                Return New NAudio.Wave.WaveFormat(44100, 16, 1)
            End Get
        End Property
        Public ReadOnly Property PlaybackState As NAudio.Wave.PlaybackState _
            Implements NAudio.Wave.IWavePlayer.PlaybackState
            Get
                ' Reports Playing only while started and not yet disposed.
                Return If(Started AndAlso Not Disposed,
                          NAudio.Wave.PlaybackState.Playing,
                          NAudio.Wave.PlaybackState.Stopped)
            End Get
        End Property

        Public Sub Init(provider As NAudio.Wave.IWaveProvider) _
            Implements NAudio.Wave.IWavePlayer.Init
        End Sub

        Public Sub Play() Implements NAudio.Wave.IWavePlayer.Play
            Started = True
        End Sub

        Public Sub Pause() Implements NAudio.Wave.IWavePlayer.Pause
        End Sub

        Public Sub [Stop]() Implements NAudio.Wave.IWavePlayer.Stop
            Started = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only marks the player as disposed; the block check reads this flag to tell which
            ' sender's output was stopped.
            Disposed = True
        End Sub
    End Class
End Module
End Namespace
