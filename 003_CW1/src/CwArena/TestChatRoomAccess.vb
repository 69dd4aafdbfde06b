' Runs headless checks of managed room access and returns a PASS/FAIL report as text. `RunTests`
' swaps process-wide state (the license context and `ClassChatSafety.Current`) for throwaway
' values under a unique temp folder, and its `Finally` block restores that state and deletes the
' folder. It checks room-access rules and join encoding, then drives `FormChatRoomAccess` through
' `RenderState` by reflection. When environment variables ask for it, it saves a screenshot of the
' dialog or runs `LiveChecks`. `LiveChecks` uses two clients against a real backend and polls with
' `UntilAsync` until shared room state converges.
Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json.Linq
Namespace CW1

''' <summary>Headless checks for managed room access and its one fixed dialog.</summary>
Public Module TestChatRoomAccess
    ''' <summary>
    ''' Matches private instance members, so the tests can reach `RenderState` and the `ChatService`
    ''' fields that have no public setter.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
    ''' <summary>Run the deterministic UI and protocol checks.</summary>
    Public Function RunTests() As String
        Dim output As New Text.StringBuilder()
        Dim passed As Integer = 0
        Dim licenseContext As ComponentModel.LicenseContext = ComponentModel.LicenseManager.CurrentContext
        Dim safety As ClassChatSafety = ClassChatSafety.Current
        ' A fresh GUID suffix gives each run its own folder, so key profiles from earlier or
        ' parallel runs are never reused.
        Dim keyFolder As String = Path.Combine(Path.GetTempPath(), "openshack-room-keys-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(keyFolder)
        ' Throws on the first false condition, so later checks are skipped and the report shows at
        ' most one failure. `passed` counts only the checks that ran before it.
        Dim check As Action(Of Boolean, String) = Sub(ok As Boolean, label As String)
                                                      If Not ok Then Throw New Exception(label)
                                                      passed += 1
                                                      output.AppendLine("PASS " & label)
                                                  End Sub
        Try
            ComponentModel.LicenseManager.CurrentContext = New ComponentModel.Design.DesigntimeLicenseContext()
            ' Points the safety settings at a file inside the temp folder and accepts the rules
            ' there before any room-access code runs.
            ClassChatSafety.Current = New ClassChatSafety(Path.Combine(keyFolder, "safety.json"))
            ClassChatSafety.Current.AcceptRules()
            ' Preset rooms and names with the `PQ-` prefix must not use the managed-access path; a
            ' custom name with non-ASCII characters and `&` must use it.
            check(Not ClassChatRoomAccess.Applies("Meeting Point") AndAlso Not ClassChatRoomAccess.Applies("PQ-test"), "Preset and private-QSO entry stays unchanged")
            check(ClassChatRoomAccess.Applies("Grüße & CW class"), "Custom Unicode room uses authority")
            Dim join = "{""event"":""phx_join"",""payload"":{""config"":{""private"":true}}}"
            ' For a private join, the token must be placed inside `payload` as `access_token`.
            check(CStr(JObject.Parse(ChatService.EncodeRoomJoin(join, "fixture-token"))("payload")("access_token")) = "fixture-token", "Private join carries room JWT before subscription")
            ' The join text contains `true` only once, so this turns only the `private` flag off.
            Dim publicJoin = join.Replace("true", "false")
            ' Plain string equality requires the public join to come back exactly as given, not
            ' re-serialized.
            check(ChatService.EncodeRoomJoin(publicJoin, "fixture-token") = publicJoin, "Public join bytes stay unchanged")

            Using dialog As New FormChatRoomAccess()
                dialog.Result = JObject.Parse("{'managed':true,'role':'admin','admin_key':'ABCDE','student_key':'23456','require_key':false}")
                ' Fills the fields from `Result` the same way the dialog does, without showing a
                ' window.
                GetType(FormChatRoomAccess).GetMethod("RenderState", Flags).Invoke(dialog, Nothing)
                check(dialog.AdminKey.Text = "ABCDE" AndAlso dialog.StudentKey.Text = "23456" AndAlso Not dialog.RequireKey.Checked, "Admin keys shown with access off by default")
                check(dialog.AdminKey.ReadOnly AndAlso dialog.StudentKey.ReadOnly, "Generated keys are read-only")
                check(dialog.KeyEntry.UseSystemPasswordChar AndAlso dialog.KeyEntry.MaxLength = 5, "Key entry masks and limits input")
                ' Checks only the dialog's direct child controls; controls nested inside
                ' containers are not checked.
                For Each control As Control In dialog.Controls
                    check(dialog.ClientRectangle.Contains(control.Bounds), "Dialog contains " & control.[GetType]().Name)
                Next
                check(Not dialog.CopyAdmin.Bounds.IntersectsWith(dialog.NewAdmin.Bounds), "Admin copy and rotation controls fit separately")
                ' A guest result has no key properties, so this check shows that `RenderState`
                ' clears fields that an earlier admin render had filled.
                dialog.Result = JObject.Parse("{'managed':true,'role':'guest','require_key':false}")
                GetType(FormChatRoomAccess).GetMethod("RenderState", Flags).Invoke(dialog, Nothing)
                check(dialog.AdminKey.Text = "" AndAlso dialog.StudentKey.Text = "", "Non-admin UI retains no keys")
                Dim fixtureFolder = Environment.GetEnvironmentVariable("OPENSHACK_CHAT_KEY_FIXTURES")
                ' Screenshot capture is opt-in. When the variable is unset or empty, nothing is
                ' drawn.
                If Not String.IsNullOrEmpty(fixtureFolder) Then
                    Directory.CreateDirectory(fixtureFolder)
                    dialog.Result = JObject.Parse("{'managed':true,'role':'admin','admin_key':'ABCDE','student_key':'23456','require_key':false}")
                    GetType(FormChatRoomAccess).GetMethod("RenderState", Flags).Invoke(dialog, Nothing)
                    ClassChatSafetyUi.StyleDialog(dialog)
                    dialog.StartPosition = FormStartPosition.Manual
                    ' Shows the form far off-screen so it gets a real handle and layout without
                    ' appearing to the user. `DoEvents` lets pending paint and layout messages run
                    ' before the capture.
                    dialog.Location = New Drawing.Point(-32000, -32000)
                    dialog.ShowInTaskbar = False
                    dialog.Show()
                    Application.DoEvents()
                    Using bitmap As New Drawing.Bitmap(dialog.Width, dialog.Height)
                        ' The bitmap is sized to the whole window, but only the client rectangle
                        ' is drawn into it.
                        dialog.DrawToBitmap(bitmap, dialog.ClientRectangle)
                        bitmap.Save(Path.Combine(fixtureFolder, "room-keys.png"), Drawing.Imaging.ImageFormat.Png)
                    End Using
                    dialog.Hide()
                End If
            End Using

            ' Live checks run only when the variable is exactly `1`. `Task.Run` lets their awaits
            ' resume on pool threads instead of this thread, and `GetResult` rethrows the original
            ' exception into the `Catch` below.
            If Environment.GetEnvironmentVariable("OPENSHACK_CHAT_KEYS_LIVE") = "1" Then Task.Run(Function() LiveChecks(keyFolder, check)).GetAwaiter().GetResult()
            output.AppendLine($"{passed} passed, 0 failed.")
        Catch ex As Exception
            output.AppendLine("FAIL " & ex.ToString())
            output.AppendLine($"{passed} passed, 1 failed.")
        Finally
            ComponentModel.LicenseManager.CurrentContext = licenseContext
            ClassChatSafety.Current = safety
            Directory.Delete(keyFolder, True)
        End Try
        Return output.ToString()
    End Function
    Private Async Function LiveChecks(folder As String, check As Action(Of Boolean, String)) As Task
        Dim profile = ClassBackendProfileProvider.GetEffectiveProfile()
        ' Ten hex characters from a new GUID make the room name unique for each run.
        Dim room = "VERIFY-DTM-KEYS-" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' Separate profile files let the teacher and learner hold separate access state inside the
        ' temp folder.
        Dim teacherApi = New ClassChatRoomAccess(profile.SupabaseUrl, Path.Combine(folder, "teacher.json"))
        Dim learnerApi = New ClassChatRoomAccess(profile.SupabaseUrl, Path.Combine(folder, "learner.json"))
        ' Both services join the same lobby channel for the room.
        Dim teacher = New ChatService(profile.SupabaseUrl, profile.SupabaseAnonKey, "room:" & room & "-lobby")
        Dim learner = New ChatService(profile.SupabaseUrl, profile.SupabaseAnonKey, "room:" & room & "-lobby")
        AddHandler teacher.OnLog, Sub(message) Console.WriteLine("Teacher: " & message)
        AddHandler learner.OnLog, Sub(message) Console.WriteLine("Student: " & message)
        ' Sets the private fields so that each service enables authority and uses its own access
        ' client.
        For Each pair In {Tuple.Create(teacher, teacherApi), Tuple.Create(learner, learnerApi)}
            Dim enabledField = GetType(ChatService).GetField("_authorityEnabled", Flags)
            enabledField.SetValue(pair.Item1, True)
            Dim authorityField = GetType(ChatService).GetField("_roomAuthority", Flags)
            authorityField.SetValue(pair.Item1, pair.Item2)
        Next
        ' `created` limits the final delete to rooms that were actually made. `failure` lets both
        ' clients leave and the room be deleted before the error is rethrown.
        Dim created = False
        Dim failure As Exception = Nothing
        Try
            Dim createdAccess = Await teacherApi.RequestAsync(room, "DTMTEACH", "create", Nothing)
            created = True
            check(CStr(createdAccess("role")) = "admin" AndAlso Not CBool(createdAccess("require_key")), "Live DTM creates an open room")
            ' A new instance reading the same profile file still gets `admin`, so the capability
            ' is stored in the file rather than only in memory.
            Dim teacherAgain = New ClassChatRoomAccess(profile.SupabaseUrl, Path.Combine(folder, "teacher.json"))
            Dim rejoined = Await teacherAgain.RequestAsync(room, "DTMTEACH", "join", Nothing)
            check(CStr(rejoined("role")) = "admin", "DPAPI capability survives a new client instance")
            check(Not File.ReadAllText(Path.Combine(folder, "teacher.json")).Contains(CStr(createdAccess("admin_key"))), "Profile contains no plaintext admin key")
            ' Protection is turned on before the learner joins, so the learner's join must go
            ' through `RoomKeyPrompt`, which answers with the student key.
            Await teacherApi.RequestAsync(room, "DTMTEACH", "settings", JObject.Parse("{'require_key':true}"))
            learner.RoomKeyPrompt = Async Function(name, user) Await learnerApi.RequestAsync(name, user, "join", New JObject(New JProperty("key", createdAccess("student_key"))))
            ' Each client connects to the lobby first, then connects, then joins the room. The
            ' wait that follows polls until both report being joined.
            Await teacher.ConnectLobbyAsync("DTMTEACH")
            Await learner.ConnectLobbyAsync("DTMSTUD")
            Await teacher.ConnectAsync()
            Await learner.ConnectAsync()
            Await teacher.JoinRoomAsync(room, "DTMTEACH")
            Await learner.JoinRoomAsync(room, "DTMSTUD")
            Await UntilAsync(Function() teacher.IsJoinedRoom(room) AndAlso learner.IsJoinedRoom(room))
            check(CStr(learner.RoomAccess("role")) = "student", "DTM key prompt joins protected room as student")
            ' `RunContinuationsAsynchronously` keeps the awaiting check from running inline inside
            ' the message handler. `TrySetResult` lets the first received message decide the
            ' result and ignores later ones.
            Dim receivedGeneratedMessage = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            AddHandler learner.OnMessageReceived, Sub(user, message, time) receivedGeneratedMessage.TrySetResult(message = "KEY TEST")
            check(Await teacher.TrySendMessageAsync("KEY TEST"), "Private DTM send acknowledged")
            ' Passes only if a message arrives within 8000 ms and that first message is exactly
            ' `KEY TEST`.
            check(Await Task.WhenAny(receivedGeneratedMessage.Task, Task.Delay(8000)) Is receivedGeneratedMessage.Task AndAlso Await receivedGeneratedMessage.Task, "Private DTM peer receives message")
            Await teacher.SendAdminListenOnlyAsync(True)
            Await UntilAsync(Function() CBool(learner.RoomAccess("settings")("listen_only")))
            ' Reached only if the wait above did not time out, so the condition is already proven.
            check(True, "Server moderation reaches another DTM client")
            ' The learner claims admin with the admin key, and the returned access is applied to
            ' the learner's live session.
            Dim granted = Await learnerApi.RequestAsync(room, "DTMSTUD", "claim", New JObject(New JProperty("key", createdAccess("admin_key"))))
            Await learner.ApplyRoomAccessChangeAsync(granted)
            check(CStr(learner.RoomAccess("role")) = "admin", "Admin key promotes a participant on another DTM client")
            ' Setting the teacher's token expiry to 0 makes it stale. The wait then requires a new
            ' expiry later than the current time in Unix milliseconds.
            GetType(ChatService).GetField("_roomTokenExpiresAt", Flags).SetValue(teacher, 0L)
            Await UntilAsync(Function() CLng(GetType(ChatService).GetField("_roomTokenExpiresAt", Flags).GetValue(teacher)) > DateTimeOffset.UtcNow.ToUnixTimeMilliseconds())
            check(teacher.IsJoinedRoom(room), "Polling refreshes the applied private token")
            ' Reopening the room must bring both clients back, and the learner must see
            ' `require_key` false while joined.
            Dim opened = Await teacherApi.RequestAsync(room, "DTMTEACH", "settings", JObject.Parse("{'require_key':false}"))
            Await teacher.ApplyRoomAccessChangeAsync(opened)
            Await UntilAsync(Function() learner.RoomAccess IsNot Nothing AndAlso Not CBool(learner.RoomAccess("require_key")) AndAlso learner.IsJoinedRoom(room))
            check(teacher.IsJoinedRoom(room), "Both DTM clients reconnect after returning to open access")
        Catch ex As Exception
            failure = ex
        End Try
        Await teacher.LeaveAsync()
        Await learner.LeaveAsync()
        If created Then Await teacherApi.RequestAsync(room, "DTMTEACH", "delete", Nothing)
        If failure IsNot Nothing Then Throw failure
    End Function
    ''' <summary>
    ''' Checks the predicate every 50 ms and throws `TimeoutException` once 15 seconds have passed
    ''' without it holding.
    ''' </summary>
    Private Async Function UntilAsync(predicate As Func(Of Boolean)) As Task
        Dim deadline = DateTime.UtcNow.AddSeconds(15)
        While Not predicate()
            If DateTime.UtcNow > deadline Then Throw New TimeoutException("Room state did not converge.")
            Await Task.Delay(50)
        End While
    End Function
End Module
End Namespace
