Namespace CW1
Partial Public Class FormMain
    Inherits ClassRemoteControlV2FormBase

    Private Async Sub FormMain_Load(sender As Object, e As EventArgs)
        ' Open only ONE time in application loop (at program start), never in the designer.
        If ClassDesignerHelper.IsInDesignerHost() = False Then

            ' Sicherstellen, dass %LocalAppData%\OpenShack existiert, bevor es
            ' irgendwelche Dateien darin braucht.
            Try
                ' CreateDirectory does nothing if the folder exists; failures are swallowed so
                ' start-up goes on.
                System.IO.Directory.CreateDirectory(
                    System.IO.Path.Combine(
                        System.Environment.GetFolderPath(
                            System.Environment.SpecialFolder.LocalApplicationData),
                        "OpenShack"))
            Catch
            End Try

            ' License state change hook: keeps tab feature gating responsive
            ' to license refreshes without an app restart.
            AddHandler ClassLicenseService.Instance.LicenseStateChanged,
                AddressOf OnLicenseStateChanged

            ' Battery pill on the Home welcome page.
            AddHandler ClassBoxBatteryStatus.Changed, AddressOf OnBoxBatteryStatusChanged

            ' Primary monitor changed: make sure OpenShack is still visible.
            AddHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanging,
                AddressOf OnDisplaySettingsChanging
            AddHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanged,
                AddressOf OnDisplaySettingsChanged

            ' Boot the audio-enhancement watcher for as long as OpenShack runs.
            ClassBoxAudioEnhancements.Start()

            ' Build the Home welcome tile grid before any window can pop up.
            BuildHomeTiles()

            ' Load the user's persisted news dismissals.
            LoadDismissedNews()

            ' Show "DETECTING BOX…" in the chrome bar BEFORE any blocking work.
            If _chromeBar IsNot Nothing AndAlso
               ClassHardware.Instance.HasConfiguredTarget AndAlso
               Not FormHardwareSettings.IsBoxDisabledByUser() Then
                _chromeBar.StatusText = "DETECTING BOX…"
                _chromeBar.StatusColor = ClassRemoteControlV2Theme.DigitActive
            End If

            ' === Hardware detection first ===
            _hardwareRetryActive = True
            ' Detection runs on a worker thread so the UI thread can paint the splash and the
            ' "DETECTING BOX…" status while the box is probed; _hardwareRetryActive stays True for
            ' exactly that span.
            Dim hwOk As Boolean = Await System.Threading.Tasks.Task.Run(AddressOf FindBoxOrApollo)
            _hwOk = hwOk
            _hardwareRetryActive = False

            ' Firmware version, SCP.DB refresh and license refresh are independent
            ' and run in parallel. Reading the firmware version only makes sense
            ' when a box answered.
            Dim updateDue As Boolean = ClassMasterScpList.IsAutoUpdateDue()
            Dim roadmap As String = (If(hwOk, "Reading firmware version and checking your license…",
                                        "Checking your license…"))
            FormSplash.SetMessage("Finishing startup",
                                  roadmap & If(updateDue,
                                               Environment.NewLine & "Updating the callsign database (SCP.DB)…",
                                               ""))
            Dim updateCts As New System.Threading.CancellationTokenSource()
            If updateDue Then
                FormSplash.SetSkipAction("Esc: skip the callsign list update", Sub() updateCts.Cancel())
            End If
            Dim scpTask = ClassMasterScpList.RefreshIfDueAsync(
                updateCts.Token, Sub(byteCount) FormSplash.SetMessage(
                    "Downloading the callsign database (SCP.DB)",
                    "Downloaded: " & ClassUpdateHistory.FormatByteSize(byteCount)))
            ' Without a box there is no firmware to read, so a completed task stands in and the
            ' Await below needs no branch.
            Dim updateTask As Task = If(hwOk,
                                        System.Threading.Tasks.Task.Run(Sub() ReadVersion()),
                                        System.Threading.Tasks.Task.CompletedTask)
            ' The licence refresh still runs without a box, just with no MAC to match against.
            Dim licTask = ClassLicenseService.Instance.RefreshLicensesAsync(
                If(hwOk, ClassHardware.Instance.ConnectedDeviceMAC, Nothing))

            ' CheckForUpdatesAsync is started only after the firmware version read has finished,
            ' and before the licence result is awaited.
            Await updateTask
            CheckForUpdatesAsync()

            Await licTask

            ' scpTask is awaited only when an update was due; the skip action was registered only
            ' in that case too.
            If updateDue Then
                Await scpTask
                ' Callsign database up to date - hand the splash Esc back.
                FormSplash.ClearSkipAction()
            End If

            ' The token source is disposed after the skip action has been cleared, so Esc can no
            ' longer call Cancel on it.
            updateCts.Dispose()

            ' === Close the splash BEFORE any dialog pops up ===
            FormSplash.CloseSplash()

            ' === Update chrome-bar dropdowns based on feature permissions ===
            ApplyFeatureState(hwOk)
            ' Show red RHC notification strip if applicable
            UpdateRhcNotificationStrip()

            ShowFreeNewsletterStripIfDue()
            If ClassLicenseService.Instance.WasJustActivated Then
                ShowActivationStrip()
            End If
            UpdateDisplacedStrip()
            ' Offer the hardware-retry window only when the box isn't answering,
            ' the user hasn't switched it off and hardware is configured at all.
            If Not hwOk AndAlso
               Not FormHardwareSettings.IsBoxDisabledByUser() AndAlso
               ClassHardware.Instance.HasConfiguredTarget Then
                StartHardwareRetryWindow()
            End If

            ' Both forms are created only to make sure the practice texts exist, and are disposed
            ' straight after.
            Dim generierungtexte As New FormGenerierung()
            generierungtexte.LoadTextsFromSettingsAndGenerateIfNecessary()
            generierungtexte.Dispose()

            Dim qsoInbankenText As New FormQualitaetshoeren
            qsoInbankenText.checkIfTextsExistAndIfNotCreateTexts()
            qsoInbankenText.Dispose()

            Me.Cursor = Cursors.Default

            ' === Auto-start flow: Host Simulator / Remote / CW-Link ===
            If WantsHostSimulatorAutoStart() Then
                If AutostartAllowedByRemoteLicense("Host Simulator") Then StartHostSimulatorAutoStart()
            ElseIf WantsRemoteAutoStart() Then
                If AutostartAllowedByRemoteLicense("Remote Station") Then Await StartRemoteAutoConnectAsync()
            ElseIf WantsCwLinkAutoStart() Then
                If AutostartAllowedByRemoteLicense("CW Link") Then Await StartCwLinkAutoStartAsync()
            Else
                ShowFreeWelcomeCardIfDue()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Box search on user request: searches the box, refreshes the licenses
    ''' for the found box and reports the outcome to the welcome page.
    ''' </summary>
    Friend Async Function FindBoxOnRequestAsync() As Task(Of FormWelcome.BoxFindOutcome)
        ' User switched the box off in the hardware settings.
        If FormHardwareSettings.IsBoxDisabledByUser() Then Return FormWelcome.BoxFindOutcome.BoxSwitchedOff
        ' Start the search explicitly, not waiting for the retry timer.
        StopHardwareRetryWindow(False)
        Dim res As ClassHardware.BoxSearchResult =
            Await System.Threading.Tasks.Task.Run(
                Function()
                    ' Any exception in the search counts as NotFound, so the awaiting caller never
                    ' sees it.
                    Try
                        Return ClassHardware.Instance.FindBoxOnUserRequest()
                    Catch
                        Return ClassHardware.BoxSearchResult.NotFound
                    End Try
                End Function)
        ' The window can close during the search; then report NotFound and touch no controls.
        If Me.IsDisposed Then Return FormWelcome.BoxFindOutcome.NotFound
        If res = ClassHardware.BoxSearchResult.SeveralPorts Then Return FormWelcome.BoxFindOutcome.SeveralPorts
        If res <> ClassHardware.BoxSearchResult.Found Then Return FormWelcome.BoxFindOutcome.NotFound

        HardwareIsConnected = True

        Dim lic = ClassLicenseService.Instance
        Await lic.RefreshLicensesAsync(ClassHardware.Instance.ConnectedDeviceMAC)
        If Me.IsDisposed Then Return FormWelcome.BoxFindOutcome.NotFound
        ' Show the newly found license tabs directly in the chrome bar.
        ApplyFeatureState(True)
        If lic.WasJustActivated Then ShowActivationStrip()
        UpdateDisplacedStrip()
        ' Any one of the three licences counts; otherwise an unreachable server is reported apart
        ' from a real lack of licence.
        If lic.HasCW OrElse lic.HasRemote OrElse lic.HasCompetition Then Return FormWelcome.BoxFindOutcome.Licensed
        If Not lic.LastRefreshReachedServer Then Return FormWelcome.BoxFindOutcome.LicenseServerUnreachable
        Return FormWelcome.BoxFindOutcome.FoundNoLicense
    End Function

    ''' <summary>
    ''' Remote auto-start: optionally switches the station on via the UrlSwitcher
    ''' (Host only), waits the configured delay and opens FormRemoteConnect in
    ''' auto-connect mode.
    ''' </summary>
    Private Async Function StartRemoteAutoConnectAsync() As Task
        Dim tgt As FormRemoteConnect = Nothing
        Dim delaySec As Integer = 0
        Try
            Dim cfg As ClassRemoteConnectSettings = Nothing
            ' Delay of the autostart (clamp to 0..120).
            Try
                ' If loading fails, cfg stays Nothing, so isAutoHost is False and the UrlSwitcher
                ' step is skipped.
                cfg = ClassRemoteConnectSettingsStore.Load()
                ' Clamped to 0..120: a stored 300 gives 120, -5 gives 0.
                delaySec = Math.Max(0, Math.Min(120, cfg.StartupDelaySeconds))
            Catch
                delaySec = 0
            End Try
            Dim isAutoHost As Boolean = (cfg IsNot Nothing AndAlso
                                         String.Equals(cfg.HostOrClient, "Host",
                                                       StringComparison.OrdinalIgnoreCase))
            ' Host mode requires a current RHC license - stop the autostart
            ' before the station is switched on.
            If isAutoHost AndAlso Not ClassLicenseService.Instance.HasCurrentRHC Then
                ' The flag is set before the form is opened here, and also when AutoOn URLs fire
                ' below; every other path sets it False.
                FormRemoteConnect.AutoOnHandledByAutostart = True
                FormSplash.CloseSplash()
                OpenFormRemoteConnect()
                tgt = FormRemoteConnect.ActiveInstance
                If tgt IsNot Nothing AndAlso Not tgt.IsDisposed Then
                    Await tgt.BeginAutoConnectAsync()
                    FormRhcStatus.ShowStatus(tgt,
                        "Shortcut autostart was stopped before station power-on " &
                        "because Host mode requires current RHC.")
                End If
                ' Exit Try skips the UrlSwitcher, the delay and the second open below.
                Exit Try
            End If
            FormRemoteConnect.AutoOnHandledByAutostart = False

            ' UrlSwitcher entries flagged AutoOn fire as part of the Host autostart.
            Try
                If cfg IsNot Nothing AndAlso
                   String.Equals(cfg.HostOrClient, "Host", StringComparison.OrdinalIgnoreCase) Then
                    Dim ucfg = cfg.UrlSwitcher
                    ' Only enabled switchers with at least one AutoOn entry that has a non-blank
                    ' URL show the splash and fire; progress messages are discarded.
                    If ucfg IsNot Nothing AndAlso ucfg.Enabled AndAlso
                       ucfg.Entries IsNot Nothing AndAlso
                       ucfg.Entries.Any(Function(en) en IsNot Nothing AndAlso en.AutoOn AndAlso
                                                      Not String.IsNullOrWhiteSpace(en.Url)) Then
                        FormRemoteConnect.AutoOnHandledByAutostart = True
                        FormSplash.SetMessage("Starting Remote Station", "Switching station on…")
                        FormSplash.ShowSplash(True)
                        Await ClassAuxDevUrlSwitcher.FireAutoUrlsAsync(ucfg, True, 5,
                                                                       Sub(msg)
                                                                       End Sub,
                                                                       System.Threading.CancellationToken.None)
                    End If
                End If
            Catch
            End Try

            ' Configured startup delay with countdown on the splash.
            If delaySec > 0 Then
                ' Finally closes the splash even if the countdown throws.
                Try
                    FormSplash.SetMessage("Starting Remote Station",
                                          $"Waiting for devices… {delaySec} s")
                    FormSplash.ShowSplash(True)
                    Dim remaining As Integer = delaySec
                    While remaining > 0
                        FormSplash.SetMessage("Starting Remote Station",
                                              $"Waiting for devices… {remaining} s")
                        ' One-second steps: a 3 s delay shows 3, 2, 1 and waits about 3 s in
                        ' total.
                        Await System.Threading.Tasks.Task.Delay(1000)
                        remaining -= 1
                    End While
                Finally
                    FormSplash.CloseSplash()
                End Try
            Else
                FormSplash.CloseSplash()
            End If

            ' IsDisposed guard: the form may already be disposed.
            OpenFormRemoteConnect()
            ' ActiveInstance can be Nothing or already disposed if opening failed or the window
            ' was closed.
            Dim target As FormRemoteConnect = FormRemoteConnect.ActiveInstance
            If target IsNot Nothing AndAlso Not target.IsDisposed Then
                Await target.BeginAutoConnectAsync()
            End If

        Catch
        End Try
    End Function

End Class
End Namespace
