' Drives the Morse trainer's group practice end to end in code. It checks layout, the speed and
' group-length steppers, keyboard editing of the answer box, scoring and the session report.
' RunTests starts a dedicated STA thread, and RunOnStaThread builds the real form, reaches its
' private fields and methods through the reflection helpers, and types answers as window messages
' through SendMessageW. Each check either counts a pass or throws, so the first failing check ends
' the run with its label. Session steps depend on order, because each group's answer is typed
' after NextItem and the running totals carry from one block to the next.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace CW1
Module TestMorseTrainerGroups

    ' Keystrokes reach the answer box as window messages, the same way the
    ' keyboard delivers them.
    <DllImport("user32.dll", EntryPoint:="SendMessageW", CharSet:=CharSet.Unicode)>
    Private Function SendMessageWNative(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ' Where user32 lacks the entry point (Mono), the message goes to the control's own window
    ' procedure, as the system would deliver it.
    Private Function SendMessageW(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        ' The native call is tried first; only a missing library or entry point falls back, and
        ' any other exception passes out to the caller.
        Try
            Return SendMessageWNative(hWnd, msg, wParam, lParam)
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            ' WndProc takes its Message by reference, so the argument array is kept: reflection
            ' writes the updated structure back into it, and Result is read from there after the
            ' call.
            Dim args As Object() = {Message.Create(hWnd, msg, wParam, lParam)}
            GetType(Control).GetMethod("WndProc", Flags).Invoke(Control.FromHandle(hWnd), args)
            Return DirectCast(args(0), Message).Result
        End Try
    End Function

    ''' <summary>
    ''' Standard Win32 message ids: key-down carries a virtual key code, WM_CHAR carries the typed
    ''' character.
    ''' </summary>
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_CHAR As Integer = &H102
    ''' <summary>
    ''' Covers public and non-public instance members, so one flag set serves the reflective lookups
    ''' of instance members in the module.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    ' The form and its engine keep their state below the UI and expose little of
    ' it, so the test reaches it by reflection.
    Private Function Field(form As FormMorseTrainer, name As String, Optional value As Object = Nothing) As Object
        ' An unknown name leaves info as Nothing and the next line throws, which fails the whole
        ' run. Passing Nothing for value only reads, so this helper cannot set a field to Nothing.
        Dim info = GetType(FormMorseTrainer).GetField(name, Flags)
        If value IsNot Nothing Then info.SetValue(form, value)
        Return info.GetValue(form)
    End Function

    Private Function Call_(form As FormMorseTrainer, name As String, ParamArray args As Object()) As Object
        ' Arguments go through Invoke as given; the method's return value, if any, comes back
        ' boxed.
        Dim method = GetType(FormMorseTrainer).GetMethod(name, Flags)
        Return method.Invoke(form, args)
    End Function

    ''' <summary>
    ''' Binds the form's handler method to the form instance and adds it to the engine's event, so
    ''' the engine raises that event into this form.
    ''' </summary>
    Private Sub Wire(engine As ClassTrainerEngine, form As FormMorseTrainer, eventName As String, handlerName As String)
        Dim [event] = GetType(ClassTrainerEngine).GetEvent(eventName)
        Dim handler = GetType(FormMorseTrainer).GetMethod(handlerName, Flags)
        [event].AddEventHandler(engine, [Delegate].CreateDelegate([event].EventHandlerType, form, handler))
    End Sub

    Private Sub ShowOffScreen(form As Form)
        ' Finds the static key under which Form stores its Load handlers by searching its
        ' non-public static fields for a name containing LOAD, then removes whatever handler is
        ' stored under that key, so showing the form runs none of its Load handlers.
        Dim loadField = GetType(Form).GetFields(BindingFlags.NonPublic Or BindingFlags.Static).First(Function(f As FieldInfo) f.Name.ToUpperInvariant.Contains("LOAD"))
        Dim loadEvent As Object = loadField.GetValue(Nothing)
        Dim events = DirectCast(GetType(Component).GetProperty("Events", Flags).GetValue(form), EventHandlerList)
        events.RemoveHandler(loadEvent, events(loadEvent))
        ' Manual placement far off the desktop gives the window real handles and layout for
        ' rendering without it appearing on screen.
        form.StartPosition = FormStartPosition.Manual
        form.Location = New Point(-4000, -4000)
        form.ShowInTaskbar = False
        form.Show()
        ' Pumps pending messages so the window finishes creating and painting before anything is
        ' measured.
        Application.DoEvents()
    End Sub

    Private Sub SaveRender(form As Form, pngPath As String)
        ' Processes queued layout and paint messages first so the image shows the latest state.
        Application.DoEvents()
        Using bitmap As New Bitmap(form.Width, form.Height)
            ' Draws the whole window at its current size; the bitmap is disposed after saving.
            form.DrawToBitmap(bitmap, New Rectangle(Point.Empty, form.Size))
            bitmap.Save(pngPath)
        End Using
    End Sub

    Private Sub DeleteThrowawayProfile(profileId As String)
        ' GetProfilePath is a private static method of the profile store, called by reflection to
        ' find where this profile would be written.
        Dim path = CStr(GetType(ClassTrainerProfileStore).GetMethod("GetProfilePath", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, New Object() {profileId}))
        If String.IsNullOrEmpty(path) Then Return

        ' Every file in that folder whose name starts with the profile file name is removed, so
        ' longer names that begin with it match too; an empty path deletes nothing.
        For Each p In IO.Directory.GetFiles(IO.Path.GetDirectoryName(path), IO.Path.GetFileName(path) & "*")
            IO.File.Delete(p)
        Next
    End Sub

    ''' <summary>
    ''' Runs the groups tests on a throwaway STA thread and returns a summary
    ''' line. Throws when anything was wrong, so the caller shows it.
    ''' </summary>
    Public Function RunTests(Optional pngPath As String = Nothing) As String
        ' The forms need an STA thread of their own.
        Dim outcome As String = Nothing
        ' Both locals are written by the worker thread and read only after Join.
        Dim failure As Exception = Nothing
        Dim thread As New Threading.Thread(Sub()
                                               Try
                                                   outcome = RunOnStaThread(pngPath)
                                               Catch ex As Exception
                                                   failure = ex
                                               End Try
                                           End Sub)
        ' Apartment state has to be set before Start, and Windows Forms controls need a
        ' single-threaded apartment.
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.Start()
        ' Blocks the caller until every check has run and the Finally cleanup is done.
        thread.Join()

        ' The inner exception is kept, and its message, the failing check's label, becomes the
        ' outer message.
        If failure IsNot Nothing Then Throw New InvalidOperationException(failure.Message, failure)
        Return outcome
    End Function

    ''' <summary>
    ''' Returns a summary only when every check passed; the Finally cleanup runs on both paths.
    ''' </summary>
    Private Function RunOnStaThread(pngPath As String) As String
        Dim passed = 0
        ' A failing check throws at once with its label; the passes before it are not reported.
        Dim check As Action(Of Boolean, String) = Sub(ok As Boolean, label As String)
                                                      If Not ok Then Throw New InvalidOperationException(label)
                                                      passed += 1
                                                  End Sub

        ' Creating the form installs a synchronization context; the previous
        ' one comes back at the end.
        Dim savedContext = Threading.SynchronizationContext.Current

        ' Creating the form also creates its engine, which is read back from the private field.
        Dim form As New FormMorseTrainer()
        Dim engine = DirectCast(Field(form, "_engine"), ClassTrainerEngine)
        ' A fresh GUID id keeps this profile apart from others and lets DeleteThrowawayProfile
        ' find its files afterwards.
        Dim profile As New ClassTrainerProfile() With {.Id = $"groups-test-{Guid.NewGuid():N}"}

        Try
            ' A silent Read Mode session of ten items on a throwaway profile.
            profile.CurrentKochLevel = 3
            profile.Settings.AudioSource = "PC"
            profile.Settings.ReadModeEnabled = True
            profile.Settings.KeyingEnabled = False
            profile.Settings.ItemsPerSession = 10
            profile.Settings.FeedbackDelayMs = 60000
            profile.Settings.PcVolume = 0F
            engine.Initialize(profile)
            ' The player volume is zeroed again after Initialize, alongside the PcVolume setting,
            ' so the run stays silent.
            engine.MorsePlayer.Volume = 0F
            Wire(engine, form, "PromptReady", "Engine_PromptReady")
            Wire(engine, form, "EvaluationComplete", "Engine_EvaluationComplete")
            Wire(engine, form, "SessionComplete", "Engine_SessionComplete")
            ' The base client size is set before the width sweep and restored after it.
            form.ClientSize = New Size(1040, 760)
            If Not String.IsNullOrEmpty(pngPath) Then ShowOffScreen(form)
            ' Reading Handle forces the answer box's window to exist, so messages sent to it have
            ' a target.
            Dim inputHandle As IntPtr = form.TxtInput.Handle

            ' The top buttons and the Read Mode switch fit at every width from
            ' the minimum up.
            Dim widths As Integer() = {0, 1000, 1040, 1400}
            ' The placeholder first entry becomes the form's minimum width, so the sweep starts
            ' there.
            widths(0) = form.MinimumSize.Width
            For Each width In widths
                form.Width = width
                ' Layout runs on the form and on the right panel, then messages are pumped, so
                ' bounds are final before they are compared.
                form.PerformLayout()
                form.PnlRight.PerformLayout()
                Application.DoEvents()
                check(form.FlpTopButtons.Bottom <= form.NumCharWpm.Top, $"Top buttons clear the sliders at {width} px: {form.FlpTopButtons.Bounds}")
                check(form.SwReadMode.Right <= form.PnlRight.ClientSize.Width, $"Read Mode fits at {width} px: {form.SwReadMode.Bounds} in {form.PnlRight.ClientSize}")
            Next
            form.ClientSize = New Size(1040, 760)

            ' The advanced trainer allows groups up to ten characters.
            Using advanced As New FormAdvancedTrainer()
                If Not String.IsNullOrEmpty(pngPath) Then ShowOffScreen(advanced)
                ' Forces the advanced form's window to be created before messages go to its text
                ' box.
                Dim advancedHandle As IntPtr = advanced.Handle
                check(advanced.NumGroupLength.Maximum = 10, "Advanced group length reaches 10")
                Dim advancedType = GetType(FormAdvancedTrainer)
                Dim advancedEngine = DirectCast(advancedType.GetField("_engine", Flags).GetValue(advanced), ClassTrainerEngine)
                Dim advancedProfile As New ClassTrainerProfile() With {.Id = $"groups-test-{Guid.NewGuid():N}"}
                advancedProfile.Settings.ReadModeEnabled = True
                advancedProfile.Settings.KeyingEnabled = False
                advancedProfile.Settings.NumberOfCharacters = 5
                advancedEngine.Initialize(advancedProfile)
                advancedEngine.StartSession()
                ' Puts the advanced form into its waiting-for-input state directly, without a
                ' prompt being played.
                advancedType.GetField("_waitingForInput", Flags).SetValue(advanced, True)
                ' Character 13 is Enter; with an empty box the engine's item count must stay at
                ' zero.
                SendMessageW(advanced.TxtInput.Handle, WM_CHAR, New IntPtr(13), IntPtr.Zero)
                check(advancedEngine.ItemsInSession = 0, "Advanced: Enter on an empty box sends nothing")
                advanced.TxtInput.Text = "K"
                ' One character against a five-character group still counts as a sent answer.
                SendMessageW(advanced.TxtInput.Handle, WM_CHAR, New IntPtr(13), IntPtr.Zero)
                check(advancedEngine.ItemsInSession = 1, "Advanced: Enter sends a short answer")
                ' The advanced engine is cleaned up here because the Finally block covers only the
                ' main engine.
                advancedEngine.Cleanup()

                Dim advancedWidths As Integer() = {0, 1000, 1040, 1400}
                ' Same sweep as the main form, with two more overlap checks for the Read Mode
                ' switch.
                advancedWidths(0) = advanced.MinimumSize.Width
                For Each width In advancedWidths
                    advanced.Width = width
                    advanced.PerformLayout()
                    advanced.PnlRight.PerformLayout()
                    Application.DoEvents()
                    check(advanced.FlpTopButtons.Bottom <= advanced.NumCharWpm.Top, $"Advanced buttons clear the sliders at {width} px: {advanced.FlpTopButtons.Bounds}")
                    check(advanced.SwReadMode.Right <= advanced.PnlRight.ClientSize.Width, $"Advanced Read Mode fits at {width} px")
                    check(Not advanced.SwReadMode.Bounds.IntersectsWith(advanced.ChkLettersOnly.Bounds), "Read Mode clears A-Z only")
                    check(advanced.NumGroupLength.Right <= advanced.SwReadMode.Left, "Read Mode clears the steppers")
                Next
                If Not String.IsNullOrEmpty(pngPath) Then
                    advanced.Width = 1000
                    ' ChangeExtension turns a path like out.png into out.advanced.png.
                    SaveRender(advanced, IO.Path.ChangeExtension(pngPath, ".advanced.png"))
                End If
            End Using

            ' The group length stepper runs from 1 to 5 characters.
            Call_(form, "SyncWpmControlsFromProfile")
            ' A new profile yields a length of 1. The steps then go 1+2 = 3, then 3+9 clamps to 5,
            ' then 5-2 = 3, which leaves the length at 3 for the session below.
            check(form.NumGroupLength.Value = 1, "Group length starts at 1")
            form.NumGroupLength.StepBy(2)
            check(profile.Settings.NumberOfCharacters = 3, "The stepper sets the group length")
            form.NumGroupLength.StepBy(9)
            check(profile.Settings.NumberOfCharacters = 5, "The stepper stops at 5")
            form.NumGroupLength.StepBy(-2)

            ' Moving character speed leaves the effective speed alone until it
            ' reaches it, and once at or below it the two stay level.
            form.NumCharWpm.Value = 20
            ' Trace of the speed rules: char 20 with eff 10; char +3 gives 23/10; char -15 gives 8
            ' and pulls eff to 8; eff +4 gives 12 and lifts char to 12; char +8 gives 20 with eff
            ' still 12, and eff -2 then gives 10.
            form.NumEffWpm.Value = 10
            form.NumCharWpm.StepBy(3)
            check(profile.Settings.WpmChar = 23 AndAlso profile.Settings.WpmEffective = 10, "Character speed leaves Farnsworth alone")
            form.NumCharWpm.StepBy(-15)
            check(profile.Settings.WpmChar = 8 AndAlso profile.Settings.WpmEffective = 8, "A lower character speed pulls effective speed down")
            form.NumEffWpm.StepBy(4)
            check(profile.Settings.WpmChar = 12 AndAlso profile.Settings.WpmEffective = 12, "Effective speed past character speed raises both")
            form.NumCharWpm.StepBy(8)
            form.NumEffWpm.StepBy(-2)
            check(profile.Settings.WpmChar = 20 AndAlso profile.Settings.WpmEffective = 10, "Farnsworth holds below character speed")

            ' The landing says what to do in each mode.
            form.SwReadMode.Checked = True
            ' Toggling the switch rewrites the landing text, and the Read Mode text must not
            ' mention repeating.
            check(form.LblLandingInfo.Text.Contains("key what you see") AndAlso Not form.LblLandingInfo.Text.Contains("Repeat"), "Read Mode says key what you see")
            form.SwReadMode.Checked = False
            check(form.LblLandingInfo.Text.Contains("type what you hear"), "Listening says type what you hear")

            ' A session in progress locks the length.
            profile.Settings.ReadModeEnabled = True
            ' Passing True locks the training controls as a running session does, and the length
            ' stepper must be among them.
            Call_(form, "SetTrainingControlsEnabled", True)
            check(Not form.NumGroupLength.Enabled, "A session locks the group length")
            ' Clears the earlier displays so the session below starts from blank counters.
            Call_(form, "ResetSessionDisplays")

            ' A group is the unit of practice.
            engine.StartSession()
            ' The prompt length of 3 comes from the stepper value set above.
            check(engine.CurrentPrompt.Text.Length = 3, "Prompt follows the group length")
            check(form.TxtInput.MaxLength = 3, "The answer box takes the whole group")

            form.TxtInput.Focus()
            ' Called through reflection and not awaited; the label is read straight after the
            ' call.
            Call_(form, "PlayCurrentItemAsync", False)
            check(form.LblInputInstruction.Text = "Type the 3 characters you hear:", "The instruction counts the group")

            ' Input arrives one character at a time; backspace edits what is
            ' typed before the group is complete.
            Dim send = Sub(c As Char) SendMessageW(inputHandle, WM_CHAR, New IntPtr(AscW(c)), IntPtr.Zero)
            Dim sent = engine.CurrentPrompt.Text
            ' A lower-case letter is sent to check that the box upper-cases input.
            send(Char.ToLowerInvariant(sent(0)))
            check(form.TxtInput.Text = sent(0).ToString, "The first character lands in the box, upper case")
            ' With one character typed, nothing is scored yet.
            check(CInt(Field(form, "_sessionTotal")) = 0, "A partial group is not scored")
            send("E"c)
            ' Character 8 is Backspace, removing the stray E.
            send(ChrW(8))
            check(form.TxtInput.Text = sent(0).ToString, "Backspace corrects a group")
            send(sent(1))
            send(sent(2))
            ' The third character completes the group and submits it without Enter.
            check(CInt(Field(form, "_sessionTotal")) = 1 AndAlso CInt(Field(form, "_sessionCorrect")) = 1, "The last character submits the group")
            check(form.TxtInput.Text = sent, "The whole answer stays visible")

            ' One wrong character in a group of three.
            engine.MorsePlayer.StopPlayback()
            engine.NextItem()
            Dim wrongAnswer = Function(text As String, wrong As Boolean)
                                  If Not wrong Then Return text
                                  ' Swaps only the first character, K to M and anything else to K,
                                  ' so exactly one character of three is wrong.
                                  Return If(text(0) = "K"c, "M"c, "K"c) & text.Substring(1)
                              End Function
            sent = engine.CurrentPrompt.Text
            For Each c In wrongAnswer(sent, True)
                send(c)
            Next
            ' Accuracy is counted in characters: the first group gave 3 of 3 and this one 2 of 3,
            ' so 5 of 6 rounds to 83%, while Correct stays at 1 group.
            check(form.LblSessionStats.Text.Contains("Correct: 1") AndAlso form.LblSessionStats.Text.Contains("Accuracy: 83%"), $"Live accuracy counts characters: {form.LblSessionStats.Text}")
            check(form.LblFeedback.Text.Contains("1 of 3 wrong"), "Feedback names the wrong character count")
            ' The correction diff fits beside the answer box.
            check(form.PnlCopyDiff.Width > 0 AndAlso form.PnlCopyDiff.Right <= form.PnlRight.ClientSize.Width, $"The answer diff fits beside the box: {form.PnlCopyDiff.Bounds}")

            ' Arrows move the caret, Home and End jump along, and Delete
            ' removes at the caret.
            Dim pressKey = Sub(key As Keys) SendMessageW(inputHandle, WM_KEYDOWN, New IntPtr(CInt(key)), IntPtr.Zero)
            ' The first and third characters are typed, Left puts the caret between them and the
            ' middle one is inserted there, so the third group scores and the totals reach 3
            ' groups with 2 right.
            engine.NextItem()
            sent = engine.CurrentPrompt.Text
            send(sent(0))
            send(sent(2))
            pressKey(Keys.Left)
            check(form.TxtInput.Text = sent(0) & sent(2), "Left only moves the caret")
            send(sent(1))
            check(CInt(Field(form, "_sessionTotal")) = 3 AndAlso CInt(Field(form, "_sessionCorrect")) = 2, "A character inserted at the caret completes the group")
            check(form.TxtInput.Text = sent, "The inserted character lands in its place")

            engine.NextItem()
            sent = engine.CurrentPrompt.Text
            ' A stray E is typed first. Home and Delete remove it, the first character goes in at
            ' the start, and End moves the caret back so the last one completes the group.
            send("E"c)
            send(sent(1))
            pressKey(Keys.Home)
            pressKey(Keys.Delete)
            check(form.TxtInput.Text = sent(1).ToString, "Home and Delete edit the group")
            send(sent(0))
            pressKey(Keys.End)
            send(sent(2))
            check(CInt(Field(form, "_sessionCorrect")) = 3, "The edited group is right")

            ' Enter on an empty box sends nothing; on a short group it sends it.
            engine.NextItem()
            sent = engine.CurrentPrompt.Text
            ' Enter on an empty box leaves the total at 4.
            send(ChrW(13))
            check(CInt(Field(form, "_sessionTotal")) = 4, "Enter on an empty box sends nothing")
            send(sent(0))
            send(sent(1))
            ' Two of three characters plus Enter submits the group, which counts as a wrong group
            ' with one missing character.
            send(ChrW(13))
            check(CInt(Field(form, "_sessionTotal")) = 5 AndAlso CInt(Field(form, "_sessionCorrect")) = 3, "Enter sends a short group, wrong as a group")

            ' Groups six to ten are typed correctly, so the totals reach 10 groups with 8 right,
            ' and 28 of 30 characters, with one miss each in groups two and five.
            For groupIndex = 6 To 10
                engine.NextItem()
                For Each c In engine.CurrentPrompt.Text
                    send(c)
                Next
            Next
            check(CInt(Field(form, "_sessionTotal")) = 10 AndAlso CInt(Field(form, "_sessionCorrect")) = 8, "Ten groups scored")
            ' The Koch level must stay at 3 even though the session passes; the pass shows only as
            ' ReadyToAdvance below.
            check(profile.CurrentKochLevel = 3, "Thirty characters over four cannot auto-advance")
            ' Moving past the tenth item ends the session.
            engine.NextItem()
            check(Not engine.IsRunning, "Session ended")
            check(form.LblFeedback.Text = "", "The result line clears when the session ends")
            ' The report counts characters: 28 of 30 is a pass.
            check(form.LblSessionCompleteSummary.Text.Contains("Great session"), $"28 of 30 characters pass: {form.LblSessionCompleteSummary.Text}")
            check(profile.ReadyToAdvance, "The pass is kept as the Next Lesson offer")
            ' Every symbol's average response time must stay under one hour (3,600,000 ms).
            check(profile.Symbols.Values.All(Function(state) state.AvgResponseTimeMs < 3600000.0), "Response times are real when no audio finished for the prompt")
            Dim session = profile.SessionHistory.Last()
            check(session.NumberOfCharacters = 3 AndAlso session.TotalCharacters = 30 AndAlso session.CorrectCharacters = 28, "The session record keeps the group length")

            ' The start card counts characters as well.
            check(ClassMorseTrainerProgressSummary.Build(profile, Date.Now).LastAccuracy = "93 %", "The start card shows the character accuracy")
            If Not String.IsNullOrEmpty(pngPath) Then SaveRender(form, IO.Path.ChangeExtension(pngPath, ".report.png"))

            ' The length unlocks after the session and the next session follows it.
            form.PnlSessionComplete.Visible = False
            ' Passing False unlocks the controls so the length can change between sessions.
            Call_(form, "SetTrainingControlsEnabled", False)
            check(form.NumGroupLength.Enabled, "The group length unlocks after the session")
            ' Stepping down by 5 from 3 stops at the minimum of 1, which the one-character box
            ' check below confirms.
            form.NumGroupLength.StepBy(-5)
            Call_(form, "SetTrainingControlsEnabled", True)
            Call_(form, "ResetSessionDisplays")
            engine.StartSession()
            check(form.TxtInput.MaxLength = 1, "Single characters keep the one-character box")
            send(engine.CurrentPrompt.Text(0))
            check(CInt(Field(form, "_sessionTotal")) = 1 AndAlso CInt(Field(form, "_sessionCorrect")) = 1, "One key answers a single character")

            ' Read Mode starts the response clock when the prompt is played.
            Dim promptStartTime = GetType(ClassTrainerEngine).GetField("_promptStartTime", Flags)
            ' The clock is first set to Date.MinValue so the check proves that
            ' PlayCurrentItemAsync wrote a new time.
            promptStartTime.SetValue(engine, Date.MinValue)
            ' Field with a value writes the private Read Mode flag, which is cleared again after
            ' the check.
            Field(form, "_isReadMode", True)
            Call_(form, "PlayCurrentItemAsync", False)
            check(Date.UtcNow - CDate(promptStartTime.GetValue(engine)) < TimeSpan.FromMinutes(1), "Read Mode starts the response clock")
            Field(form, "_isReadMode", False)

            ' A render of the trainer mid session, with a wrong group typed in.
            If Not String.IsNullOrEmpty(pngPath) Then
                engine.NextItem()
                ' The waiting flag is cleared and the controls unlocked so the length can step
                ' from 1 up to the maximum of 5 before the rendered group.
                Field(form, "_waitingForInput", False)
                Call_(form, "SetTrainingControlsEnabled", False)
                form.NumGroupLength.StepBy(5)
                Call_(form, "SetTrainingControlsEnabled", True)
                form.TxtInput.Enabled = True
                ' A fresh item at length 5 gets the one-wrong-character answer typed into it.
                engine.NextItem()
                form.LblLandingInfo.Visible = False
                For Each c In wrongAnswer(engine.CurrentPrompt.Text, True)
                    send(c)
                Next
                SaveRender(form, pngPath)
            End If

            ' The stop is marked as requested on the form before the engine is stopped.
            Field(form, "_manualStopRequested", True)
            engine.StopSession()
        Finally
            ' Runs whether or not a check failed: the engine is cleaned up, the form disposed, the
            ' profile files removed and the caller's synchronization context restored, in that
            ' order.
            engine.Cleanup()

            form.Dispose()
            DeleteThrowawayProfile(profile.Id)
            Threading.SynchronizationContext.SetSynchronizationContext(savedContext)
        End Try

        ' Any failed check would have thrown, so only the pass count varies here.
        Return $"Morse Trainer groups: {passed} passed, 0 failed."
    End Function

End Module
End Namespace
