' Regression checks for the N1MM+ integration. The first test installs the bridge executable into
' a throwaway user folder and drives its setup form. The second parses broadcast datagrams,
' rewrites the N1MM+ ini and feeds contacts into the contest arena form. Both tests swap the
' shared ClassN1mmContactListener.N1mmRunningCheck probe and the thread's SynchronizationContext,
' then restore them and delete their GUID-named temp folders in Finally blocks. The checks inside
' each test must run in order, because each one reads files or log entries that earlier steps left
' behind.
Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' Detection, install, update and the setup form all work on one temp folder. Each GetState
    ''' expectation depends on what the previous step wrote, so reordering the checks changes their
    ''' results.
    ''' </summary>
    Private Sub TestN1mmBridgeInstaller()
        ' -- the bridge ships in the build -----------------------------
        Check("the N1MM+ bridge ships in the build output",
              System.IO.File.Exists(ClassN1mmBridgeInstaller.BundledBridgePath))

        ' The install test is skipped while a real Morse Runner is running
        ' on this machine.
        If ClassN1mmBridgeInstaller.IsMorseRunnerRunning() Then
            ' The test returns before the temp folder is created, so nothing needs cleaning up and
            ' the shared probe is still untouched.
            _output.AppendLine("[SKIP] N1MM+ bridge install: morserunner4.exe is running on this machine")
            Return
        End If

        ' The GUID in "N" format is 32 hex digits with no hyphens, so concurrent or leftover runs
        ' never share a folder.
        Dim dir = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
                                         "openshack-n1mm-test-" & Guid.NewGuid().ToString("N"))
        ' Constructing a WinForms form can install a WindowsFormsSynchronizationContext on this
        ' thread, so the current context is captured here and put back in Finally.
        Dim prevContext = System.Threading.SynchronizationContext.Current
        ' The real probe is kept so Finally can restore it even when a check throws, and later
        ' tests then see the machine's actual N1MM+ state.
        Dim savedN1mmProbe = ClassN1mmContactListener.N1mmRunningCheck
        Try
            IO.Directory.CreateDirectory(dir)

            ' -- detection ----------------------------------------------
            Check("an empty folder is not an N1MM+ user folder",
                  ClassN1mmBridgeInstaller.GetState(dir) = N1mmBridgeInstallState.UserDirNotFound)

            ' The empty-folder check above had no ini. With this ini plus a file at TargetPath,
            ' GetState is expected to move from UserDirNotFound to NotInstalled.
            IO.File.WriteAllText(IO.Path.Combine(dir, "N1MM Logger.ini"), "[Settings]")
            ' The directory of TargetPath is created explicitly, so that WriteAllBytes cannot fail
            ' on a missing parent folder.
            Dim target = ClassN1mmBridgeInstaller.TargetPath(dir)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
            ' These bytes are kept so that the parked copy can later be compared byte for byte
            ' against what was there before the install.
            Dim foreign = Text.Encoding.ASCII.GetBytes("not a real morse runner, but not ours either")
            IO.File.WriteAllBytes(target, foreign)
            Check("a foreign morserunner4.exe reads as not installed",
                  ClassN1mmBridgeInstaller.GetState(dir) = N1mmBridgeInstallState.NotInstalled)

            ' -- install: parks the original and drops the bridge -------
            Check("install succeeds", ClassN1mmBridgeInstaller.Install(dir) = "")
            ' Install is expected to leave the previous file beside the target, under the same
            ' name with ".real" appended.
            Dim parked = IO.Path.Combine(IO.Path.GetDirectoryName(target),
                                         "morserunner4.exe.real")
            ' Besides the Installed state, the copied bridge must be at least 1,000,000 bytes
            ' long.
            Check("the bridge is installed and passes N1MM+'s size floor",
                  ClassN1mmBridgeInstaller.GetState(dir) = N1mmBridgeInstallState.Installed AndAlso
                  New IO.FileInfo(target).Length >= 1000000)
            ' The parked file must be exactly the foreign bytes, which proves Install moved the
            ' original aside rather than deleting or replacing it.
            Check("the real Morse Runner is parked as morserunner4.exe.real",
                  IO.File.ReadAllBytes(parked).SequenceEqual(foreign))

            ' -- update replaces an older bridge, keeps the original ----
            Using f = New IO.FileStream(target, IO.FileMode.Append)
                ' Appending one zero byte changes both the size and the content of the installed
                ' bridge, and GetState is expected to read that as Outdated.
                f.WriteByte(0)
            End Using
            Check("an older bridge reads as outdated",
                  ClassN1mmBridgeInstaller.GetState(dir) = N1mmBridgeInstallState.Outdated)
            ' Install is called a second time on a folder that already holds a bridge, and it must
            ' return "" and leave the state Installed again.
            Check("updating an older bridge succeeds",
                  ClassN1mmBridgeInstaller.Install(dir) = "" AndAlso
                  ClassN1mmBridgeInstaller.GetState(dir) =
                    N1mmBridgeInstallState.Installed)
            ' The second Install must not park the older bridge over morserunner4.exe.real, so the
            ' parked file must still hold the foreign bytes.
            Check("an update never overwrites the parked original with the bridge",
                  IO.File.ReadAllBytes(parked).SequenceEqual(foreign))

            ' -- the setup form -----------------------------------------
            ' The setup check reads ClassN1mmContactListener.N1mmRunningCheck;
            ' a probe that never finds a running N1MM+ is set here, and the
            ' original is restored once the form is gone.
            ' The setup form reads this probe, so N1MM+ is reported as closed regardless of the
            ' machine.
            ClassN1mmContactListener.N1mmRunningCheck = Function() False
            ' The form is given the temp folder directly, and it is never shown.
            Using form = New FormN1mmBridgeSetup(dir)
                ' The form is not displayed, so its Load handler is invoked by reflection to run
                ' the initial status refresh.
                InvokePrivate(form, "FormN1mmBridgeSetup_Load", form, EventArgs.Empty)
                Check("setup dialog opens on the given folder and reports the install",
                      form.TxtUserDir.Text = dir AndAlso form.BtnInstall.Enabled AndAlso
                      form.LblStatus.Text.Contains("already installed"))
                ' Only key phrases are checked, so rewording the rest of the help text does not
                ' break this test.
                Check("setup dialog explains MorseRunner Mode in N1MM+ (step 3)",
                      form.LblMorseRunnerHelp.Text.Contains("New Log in Database") AndAlso
                      form.LblMorseRunnerHelp.Text.Contains("MorseRunner Mode") AndAlso
                      form.LblMorseRunnerHelp.Text.Contains("Start MorseRunner"))
                ' The probe currently returns False, so the broadcast step must offer the
                ' switch-on button and report Off.
                Check("setup dialog offers to switch on the contact broadcast (step 2)",
                      form.LblBroadcastStatus.Text.StartsWith("Off") AndAlso
                      form.BtnBroadcast.Enabled)
                ' With N1MM+ running, step 2 asks to close it first.
                ClassN1mmContactListener.N1mmRunningCheck = Function() True
                ' RefreshStatus re-reads the probe; without this call the labels would still show
                ' the state computed while the probe returned False.
                InvokePrivate(form, "RefreshStatus")
                ' The button must be disabled as well, so that the ini cannot be rewritten while
                ' N1MM+ holds it open.
                Check("with N1MM+ running, step 2 asks to close it first",
                      form.LblBroadcastStatus.Text.Contains("Close N1MM+ first") AndAlso
                      Not form.BtnBroadcast.Enabled)
                ' The probe returns False again, so the next status is decided by the folder alone
                ' and not by N1MM+ running.
                ClassN1mmContactListener.N1mmRunningCheck = Function() False
                ' No refresh is invoked after this assignment, so the next check relies on the
                ' form reacting to the text change by itself.
                form.TxtUserDir.Text = IO.Path.Combine(dir, "missing")
                Check("setup dialog refuses a folder without N1MM+",
                      Not form.BtnInstall.Enabled AndAlso form.LblStatus.Text.Contains(
                        "not an N1MM+ user folder"))
                ' Every control on the card must end within 85% of the card's client width. For
                ' example, on a 600-pixel card no control may end right of pixel 510.
                Check("setup dialog controls fit the card",
                      form.PnlCard.Controls.Cast(Of Control)().All(
                        Function(c) c.Right <= CInt(form.PnlCard.ClientSize.Width * 0.85)))
            End Using
        Finally
            ' The probe and the context are restored before the folder is deleted, so a failed
            ' delete cannot leave them swapped.
            ClassN1mmContactListener.N1mmRunningCheck = savedN1mmProbe
            System.Threading.SynchronizationContext.SetSynchronizationContext(prevContext)
            Try
                ' Errors are swallowed because a file in the folder may still be locked, and
                ' cleanup must not fail the test.
                IO.Directory.Delete(dir, True)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Parsing, ini setup detection, ini rewriting and arena logging are covered in that order. The
    ''' info parsed first is reused later as the first N1MM+ contact.
    ''' </summary>
    Private Sub TestN1mmContactBroadcast()
        ' -- the broadcast datagram protocol ------------------------
        ' N1MM+ pushes each contact / edit / delete as a small XML
        ' datagram to the configured address (localhost:12060).
        Dim info = ClassN1mmContactListener.Parse(
            "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<contactinfo><contestname>CQWWCW</contestname>" &
            "<timestamp>2026-10-16 11:13:22</timestamp>" &
            "<mycall>RENREDEX</mycall><call>UR9QZX</call>" &
            "<snt>599</snt><sntnr>1</sntnr><rcv>599</rcv><rcvnr>0</rcvnr>" &
            "<exchange1></exchange1><zone>16</zone></contactinfo>")
        ' For CQ WW, ReceivedField1 returns the zone element ("16") rather than the received
        ' serial, which here is 0.
        Check("contactinfo parses call, report and zone",
              info IsNot Nothing AndAlso info.Kind = "contactinfo" AndAlso
              info.CallSign = "UR9QZX" AndAlso info.Rcv = "599" AndAlso
              info.ReceivedField1("cqww") = "16")

        ' This datagram has no XML declaration, which shows Parse accepts bare elements.
        Dim rep = ClassN1mmContactListener.Parse(
            "<contactreplace><call>K4QZX</call><oldcall>K4QZ</oldcall>" &
            "<rcv>599</rcv><rcvnr>123</rcvnr><zone>5</zone></contactreplace>")
        ' For CQ WPX, ReceivedField1 returns rcvnr ("123") instead of the zone ("5").
        Check("contactreplace carries the old call; CQ WPX uses the received serial",
              rep IsNot Nothing AndAlso rep.Kind = "contactreplace" AndAlso
              rep.OldCall = "K4QZ" AndAlso rep.ReceivedField1("wpx") = "123")
        ' Parse returns Nothing both for well-formed XML that is not a contact element and for
        ' text that is not XML at all.
        Check("radio and other XML is not a contact",
              ClassN1mmContactListener.Parse(
                "<RadioInfo><Freq>1402500</Freq></RadioInfo>") Is Nothing AndAlso
              ClassN1mmContactListener.Parse("not xml at all, contact") Is Nothing)

        ' -- the one-time broadcast setup, read from the N1MM+ ini -
        ' N1MM+'s running state is faked below and always restored afterwards.
        Dim savedN1mmProbe = ClassN1mmContactListener.N1mmRunningCheck
        Dim dir = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
                                         "openshack-n1mm-ini-" & Guid.NewGuid().ToString("N"))
        ' This stays Nothing during the ini checks and is captured just before the arena part
        ' starts.
        Dim prevContext As System.Threading.SynchronizationContext = Nothing
        Try
            IO.Directory.CreateDirectory(dir)
            Dim ini = IO.Path.Combine(dir, "N1MM Logger.ini")
            IO.File.WriteAllText(ini,
                "[ExternalBroadcast]" & vbCrLf &
                "BroadcastContactAddr=127.0.0.1:12060" & vbCrLf &
                "IsBroadcastContact=True")
            ' An empty string from DescribeBroadcastSetup means the broadcast is set up correctly.
            ' Any other text is guidance for the user.
            Check("contact broadcast to 127.0.0.1:12060 is recognised",
                  ClassN1mmContactListener.DescribeBroadcastSetup(dir, 12060) = "")

            ' The [ExternalBroadcast] header is left out here, and the address check must still
            ' find the other host.
            IO.File.WriteAllText(ini,
                "BroadcastContactAddr=192.168.1.5:12060" & vbCrLf &
                "IsBroadcastContact=True")
            Check("a broadcast to another host asks for 127.0.0.1:12060",
                  ClassN1mmContactListener.DescribeBroadcastSetup(dir, 12060).Contains(
                  "127.0.0.1:12060"))

            IO.File.WriteAllText(ini,
                "BroadcastContactAddr=127.0.0.1:12060" & vbCrLf &
                "IsBroadcastContact=False")
            ' The address is correct, so the only complaint left is the disabled flag, reported as
            ' "TICK CONTACTS".
            Check("a disabled broadcast asks to tick Contacts",
                  ClassN1mmContactListener.DescribeBroadcastSetup(dir, 12060).Contains(
                  "TICK CONTACTS"))

            IO.File.WriteAllText(ini,
                "[ExternalBroadcast]" & vbCrLf &
                "BroadcastContactAddr=Use_Default" & vbCrLf &
                "IsBroadcastContact=True")
            Check("Use_Default reaches 127.0.0.1:12060",
                  ClassN1mmContactListener.IsBroadcastSetUp(dir, 12060))

            ' -- in-app switch-on via the ini ----------------------------
            ' A disabled Contacts tick plus a broadcast aimed at another
            ' host: setting it up from the app rewrites only the two
            ' broadcast keys (a 127.0.0.1:12060 entry is ADDED, keeping the
            ' other target), keeps everything else and leaves a backup.
            IO.File.WriteAllText(ini,
                "[Configurer]" & vbCrLf & "Call=RENREDEX" & vbCrLf &
                "[ExternalBroadcast]" & vbCrLf &
                "BroadcastContactAddr=192.168.1.5:12060" & vbCrLf &
                "IsBroadcastContact=False" & vbCrLf &
                "IsBroadcastRadio=True" & vbCrLf)
            ' With the probe reporting N1MM+ as running, EnableContactBroadcast must refuse and
            ' leave the ini unchanged, so IsBroadcastSetUp stays False.
            ClassN1mmContactListener.N1mmRunningCheck = Function() True
            Check("switching the broadcast on refuses while N1MM+ runs",
                  ClassN1mmContactListener.EnableContactBroadcast(dir, 12060).StartsWith(
                    "Close N1MM+ first") AndAlso
                  Not ClassN1mmContactListener.IsBroadcastSetUp(dir, 12060))
            ClassN1mmContactListener.N1mmRunningCheck = Function() False
            Check("switching the broadcast on works with N1MM+ closed",
                  ClassN1mmContactListener.EnableContactBroadcast(dir, 12060) = "" AndAlso
                  ClassN1mmContactListener.IsBroadcastSetUp(dir, 12060))
            Dim written = IO.File.ReadAllText(ini)
            ' The new target is appended to the existing one, separated by a space, and not
            ' substituted for it. Unrelated keys in both sections survive, and the old file is
            ' kept with ".before-openshack" appended.
            Check("switch-on adds 127.0.0.1:12060, keeps the other target and settings, and keeps a backup",
                  written.Contains("BroadcastContactAddr=192.168.1.5:12060 127.0.0.1:12060") AndAlso
                  written.Contains("IsBroadcastContact=True") AndAlso
                  written.Contains("IsBroadcastRadio=True") AndAlso
                  written.Contains("Call=RENREDEX") AndAlso
                  IO.File.Exists(ini & ".before-openshack"))
        Finally
            ClassN1mmContactListener.N1mmRunningCheck = savedN1mmProbe
            Try
                ' Errors during deletion are ignored for the same reason as in the install test.
                IO.Directory.Delete(dir, True)
            Catch
            End Try
        End Try

        ' -- N1MM+ logging reaches the DX arena ---------------------
        ' A QSO logged in N1MM+ must reach the DX Arena log, and the zone
        ' the broadcast supplies must grade like an in-app entry: a
        ' wrong-zone entry logs a wrong exchange.
        prevContext = System.Threading.SynchronizationContext.Current
        ' The arena part has its own Try, so the context captured just above is restored even if
        ' the form's setup throws.
        Try
            Using form = New FormContestArena()
                ' Reading Handle creates the combo's window handle without showing the form,
                ' before its items and selection are set.
                Dim _handle = form.CmbStyle.Handle
                InvokePrivate(form, "PopulateCombos")
                InvokePrivate(form, "SetupLogGrid")
                Dim styles = GetField(Of List(Of QsoStyleDefinition))(form, "_styles")
                ' The style is chosen by its index in the form's _styles list, found by the id
                ' "cqww".
                form.CmbStyle.SelectedIndex = styles.FindIndex(
                    Function(st) st.Id = "cqww")
                Dim contest = ClassContestDefinition.BuiltIns().Single(
                    Function(x) x.Id = "cqww")
                Dim engine = GetField(Of ClassContestArenaEngine)(form, "_engine")
                ' The engine is seeded with a CQ WW session for RENREDEX, and a fresh scorer is
                ' set so QsoCount starts from this test's contacts only.
                SeedEngine(engine, New ContestArenaSessionConfig() With {
                    .Style = QsoStyleDefinition.FromContest(contest),
                    .Contest = contest, .MyCall = "RENREDEX"})
                SetField(engine, "_scorer", New ClassContestScorer(contest))
                SetField(form, "_logOwner", engine)
                ' The bridge link and the broadcast watch link are both live.
                SetField(form, "_bridgeLinkActive", True)
                SetField(form, "_n1mmLogFromBroadcast", True)
                InvokePrivate(form, "WireEngine")

                ' The pool gets an already-cancelled token, at most two voices, a fixed DL9QZX
                ' persona and no-op callbacks, so no caller activity runs during the test.
                Dim pool = New ClassContestCallerPool(New ContestPoolConfig() With {
                    .Contest = contest, .StyleId = "cqww",
                    .UserCall = "RENREDEX", .MaxVoices = 2}, Nothing,
                    New Threading.CancellationToken(True),
                    Function() Persona("DL9QZX"),
                    Sub(x) Return, Sub(x, y) Return, Sub(x, y) Return,
                    Sub() Return, Sub() Return)
                SetField(engine, "_pool", pool)

                Dim addQso = New Action(Of String, Integer)(AddressOf AddFixtureQso)
                Dim log = GetField(Of List(Of QsoLogEntry))(engine, "_sessionLog")
                ' UR9QZX is registered as a fixture caller with zone 16, which is the zone the
                ' first broadcast reports, so it grades as correct.
                addQso("UR9QZX", 16)

                ' Contact 1: N1MM+'s contactinfo, rcvnr 0, the zone in its
                ' own field.
                InvokePrivate(form, "OnN1mmContact", info)
                ' The zone from the broadcast lands in OpName and in the grid's ColName column,
                ' and both call and exchange grade as correct.
                Check("N1MM+'s contactinfo writes the DX Arena log with its zone",
                      log.Count = 1 AndAlso log(0).Callsign = "UR9QZX" AndAlso
                      log(0).OpName = "16" AndAlso log(0).NameOk AndAlso
                      log(0).CallOk AndAlso form.DgvLog.Rows.Count = 1 AndAlso
                      CStr(form.DgvLog.Rows(0).Cells("ColName").Value) =
                        "16")

                ' The same N1MM+ entry again must not log a second QSO.
                InvokePrivate(form, "OnN1mmContact", info)
                ' The identical contactinfo is delivered a second time, and the log must still
                ' hold one entry.
                Check("the same N1MM+ entry again is no second QSO", log.Count = 1)

                ' Contact 2: logged with Enter in N1MM+ (no TU).
                Dim p = ("<?xml version=""1.0"" encoding=""utf-8""?>" &
                    "<contactinfo><contestname>CQWWCW</contestname>" &
                    "<timestamp>2026-10-16 11:13:22</timestamp>" &
                    "<mycall>RENREDEX</mycall><call>UR9QZX</call>" &
                    "<snt>599</snt><sntnr>1</sntnr><rcv>599</rcv><rcvnr>0</rcvnr>" &
                    "<exchange1></exchange1><zone>16</zone></contactinfo>").Replace(
                      "UR9QZX", "K4QZX").Replace(">16<", ">5<").Replace(
                      "11:13:22", "11:13:39")
                ' K4QZX is registered with zone 5, so the zone in the datagram is correct.
                addQso("K4QZX", 5)
                InvokePrivate(form, "OnN1mmContact", ClassN1mmContactListener.Parse(p))
                Check("a QSO logged with Enter in N1MM+ (no TU) reaches the log too",
                      log.Count = 2 AndAlso log(1).NameOk)

                ' A later edit of the first QSO in N1MM+ (contactreplace)
                ' rewrites its zone and grades the resent zone.
                InvokePrivate(form, "OnN1mmContact", ClassN1mmContactListener.Parse(
                    "<contactreplace><timestamp>2026-10-16 11:13:22</timestamp>" &
                    "<call>UR9QZX</call>" &
                    "<rcv>599</rcv><zone>17</zone>" &
                    "<oldtimestamp>2026-10-16 11:13:22</oldtimestamp>" &
                    "<oldcall>UR9QZX</oldcall></contactreplace>"))
                ' The replace carries the old call and old timestamp of the first QSO. Its new
                ' zone 17 differs from the fixture's 16, so NameOk must turn False, and the grid
                ' must show 17.
                Check("an N1MM+ log edit (contactreplace) edits that QSO",
                      log.Count = 2 AndAlso log(0).OpName = "17" AndAlso
                      Not log(0).NameOk AndAlso
                      CStr(form.DgvLog.Rows(0).Cells("ColName").Value) = "17")

                ' An N1MM+ delete (contactdelete) removes the QSO from log,
                ' grid and score.
                InvokePrivate(form, "OnN1mmContact", ClassN1mmContactListener.Parse(
                    "<contactdelete><timestamp>2026-10-16 11:13:39</timestamp>" &
                    "<call>K4QZX</call></contactdelete>"))
                ' The delete names K4QZX at 11:13:39, which are the second contact's call and
                ' time. The log, the grid and the scorer must each drop back to one QSO.
                Check("an N1MM+ delete removes the QSO from log, grid and score",
                      log.Count = 1 AndAlso log(0).Callsign = "UR9QZX" AndAlso
                      form.DgvLog.Rows.Count = 1 AndAlso
                      GetField(Of ClassContestScorer)(engine, "_scorer").QsoCount = 1)

                ' N1MM+'s TU key, with the call already logged and the field
                ' wiped, sends TU.
                Dim router = New ControlledRouter() With {.CompleteNormally = True}
                ' The ControlledRouter records outgoing messages, so the TU sent by the bridge key
                ' can be observed.
                SetField(engine, "_router", router)
                form.TxtCall.Text = ""
                ' The call field was cleared above, so the ADD key must send TU from the already
                ' logged call rather than from the text box.
                InvokePrivate(form, "DispatchBridgeKey", "ADD")
                ' The send may complete asynchronously. The loop pumps messages and waits up to
                ' 100 × 10 ms, about one second, for a message to arrive.
                For i = 1 To 100
                    If router.Messages.Count > 0 Then Exit For
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                Next
                Check("N1MM+'s TU key sends TU with the call already logged and wiped",
                      router.Messages.Any(Function(m) m.StartsWith("TU",
                        StringComparison.Ordinal)))

                ' Without the broadcast switched on, N1MM+ contacts do not log.
                SetField(form, "_n1mmLogFromBroadcast", False)
                ' W1AW is a new call, so it would add a third entry if the contact were logged,
                ' and the count must stay at 1.
                InvokePrivate(form, "OnN1mmContact", ClassN1mmContactListener.Parse(
                    p.Replace("K4QZX", "W1AW")))
                Check("without the broadcast set up at link-on, contacts do not log",
                      log.Count = 1)

                ' The link is switched off before EndFixture tears down the engine.
                SetField(form, "_bridgeLinkActive", False)
                EndFixture(engine)
            End Using
        Finally
            ' Restoring the thread's original context undoes the WinForms context that
            ' constructing FormContestArena can install.
            System.Threading.SynchronizationContext.SetSynchronizationContext(
                prevContext)
        End Try
    End Sub
End Module
End Namespace
