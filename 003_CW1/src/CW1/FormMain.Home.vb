Imports Newtonsoft.Json

Namespace CW1
''' <summary>
''' The home screen: heroes, their groups' program cards (licence-gated as FormMain.vb states),
''' the windows each card opens, and the notice strips under the cards.
''' </summary>
Partial Public Class FormMain

    ''' <summary>One program card: its title, the group it is listed under and what it opens.</summary>
    Friend NotInheritable Class MenuItemDefinition
        Public Property Title As String
        Public Property Group As String
        Public Property Open As Action

        Public ReadOnly Property CardId As String
            Get
                Return Group & "/" & Title
            End Get
        End Property
    End Class

    ''' <summary>The window that dialogs opened from a notice strip belong to.</summary>
    Friend NotInheritable Class MainWindowContext
        Public Owner As IWin32Window
    End Class

    Private Shared ReadOnly _heroOrder() As String = {"REMOTE WORLD", "CW WORLD", "OPERATE", "Settings", "Admin", "About", "Exit"}
    Private _currentHero As String = ""
    Private _freeLaunchCount As Integer
    Private ReadOnly _homeContext As MainWindowContext

    Public Sub New()
        InitializeComponent()
        _normalModeMenuItems = New List(Of MenuItemDefinition) From {
            Item("Remote Station", "Operate", AddressOf OpenFormRemoteConnect),
            Item("CW Link", "Operate", AddressOf OpenFormCwLink),
            Item("DX Cluster", "Operate", AddressOf OpenFormDXCluster),
            Item("Keyer", "Operate", AddressOf OpenFormKeyer),
            Item("Audio Decoder", "Operate", AddressOf OpenFormAudioDecoder),
            Item("Host Simulator", "Operate", AddressOf OpenFormRemoteHostSimulator),
            Item("TX Decoder", "Standalone Tools", AddressOf OpenFormDecoding),
            Item("Keyer", "Standalone Tools", AddressOf OpenFormKeyer),
            Item("Audio Decoder", "Standalone Tools", AddressOf OpenFormAudioDecoder),
            Item("CW Lab Decoder", "Standalone Tools", AddressOf OpenFormCwPileupDecoder),
            Item("DX Cluster", "Standalone Tools", AddressOf OpenFormDXCluster),
            Item("Morse Trainer", "Learn", AddressOf OpenFormMorseTrainer),
            Item("The Alphabet", "Learn", AddressOf OpenFormMorseAlphabet),
            Item("Advanced Trainer", "Improve", AddressOf OpenFormAdvancedTrainer),
            Item("Balloon Burst", "Train", AddressOf OpenFormMorseGame),
            Item("CW Summit", "Train", AddressOf OpenFormCwSummit),
            Item("DX Arena", "Train", AddressOf OpenFormContestArena),
            Item("Morse Chat", "Chat", AddressOf OpenFormChatSelection),
            Item("AI Chat", "Chat", AddressOf OpenFormMorseChat),
            Item("Leaderboard", "High Scores", AddressOf OpenFormPersonalBest),
            Item("PileUp Training", "PileUp", AddressOf OpenFormPileUpCompetition),
            Item("PileUp Sound Config", "PileUp", AddressOf OpenFormPileUpMorsePlayerTest),
            Item("RufzXP TX!", "RufzXP", AddressOf OpenFormRufzXPTX),
            Item("RufzXP Classic", "RufzXP", AddressOf OpenFormRufzXPClassic),
            Item("TX", "TX", AddressOf OpenFormTX),
            Item("Generate Texts for TX", "TX", AddressOf OpenFormGenerierung),
            Item("Quality RX (Newcomer)", "RX", AddressOf OpenFormQualitaetshoerenNewcomer),
            Item("Quality RX (Competition)", "RX", AddressOf OpenFormQualitaetshoeren),
            Item("RX Groups", "RX", AddressOf OpenFormRxGroups),
            Item("Listening (Training)", "RX", AddressOf OpenFormGehoerlesen),
            Item("Listening (Competition Text)", "RX", AddressOf OpenFormGehoerlesenCompetition),
            Item("Keyboard Simulator", "Tools", AddressOf OpenFormKeyboardSimulator),
            Item("CW Audio Generator", "Tools", AddressOf OpenFormAudioGenerator),
            Item("OpenShack Box Settings", "Settings", AddressOf OpenFormHardwareSettings),
            Item("Network Box", "Settings", AddressOf OpenFormNetworkBox),
            Item("Paddle Analyzer", "Settings", AddressOf OpenFormPaddleAnalyzer),
            Item("Settings", "Settings", AddressOf OpenFormSettings),
            Item("Admin Panel", "Admin", AddressOf OpenFormAdmin)}
        ' Competition mode lists the event's disciplines on the home screen itself.
        _competitionModeMenuItems = New List(Of MenuItemDefinition) From {Item("Competition", "Competition", AddressOf OpenFormCompetition)}
        If ClassGeneralSettingsStore.CompEnableTx Then _competitionModeMenuItems.Add(Item("TX", "Competition", AddressOf OpenFormTX))
        If ClassGeneralSettingsStore.CompEnableNewcomer Then _competitionModeMenuItems.Add(Item("Quality RX (Newcomer)", "Competition", AddressOf OpenFormQualitaetshoerenNewcomer))
        If ClassGeneralSettingsStore.CompEnableQualityRx Then _competitionModeMenuItems.Add(Item("Quality RX (Competition)", "Competition", AddressOf OpenFormQualitaetshoeren))
        If ClassGeneralSettingsStore.CompEnableListening Then _competitionModeMenuItems.Add(Item("Listening (Competition Text)", "Competition", AddressOf OpenFormGehoerlesenCompetition))
        If ClassGeneralSettingsStore.CompEnableRufzXP Then _competitionModeMenuItems.Add(Item("RufzXP TX!", "Competition", AddressOf OpenFormRufzXPTX))
        If ClassGeneralSettingsStore.CompEnablePileUp Then _competitionModeMenuItems.Add(Item("PileUp Training", "Competition", AddressOf OpenFormPileUpCompetition))
        _competitionModeMenuItems.Add(Item("Settings", "Competition", AddressOf OpenFormSettings))
        _featureCards = New List(Of (Item As MenuItemDefinition, Card As ClassRemoteControlV2RigButton))()
        _freeCardsShownThisSession = New HashSet(Of FormUpgrade.UpgradeContext)()
        _pendingMenuTips = New List(Of (Control As Control, Text As String))()
        _dismissedNewsPath = IO.Path.Combine(ClassAppDataPaths.GetRoot(), "dismissed-news.json")
        _dismissedNewsIds = New HashSet(Of String)(StringComparer.Ordinal)
        _homeContext = New MainWindowContext With {.Owner = Me}
        _menuToolTip = New ToolTip()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            _chromeBar = New ClassRemoteControlV2ChromeBar With {
                .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
                .BrandText = "OPENSHACK", .ShowMinimize = True, .StatusText = "HOME"}
            Controls.Add(_chromeBar)
            _chromeBar.BringToFront()
            _backButton = New ClassRemoteControlV2RigButton With {.Caption = "‹ HOME", .Size = New Size(120, 44), .Margin = New Padding(6)}
            AddHandler _backButton.Click, Sub() ShowHero("")
            ClassBranding.ApplyApplicationIcon(Me)
            AddHandler Load, AddressOf FormMain_Load
            AddHandler FormClosed, Sub()
                                       RemoveHandler ClassLicenseService.Instance.LicenseStateChanged, AddressOf OnLicenseStateChanged
                                       RemoveHandler ClassBoxBatteryStatus.Changed, AddressOf OnBoxBatteryStatusChanged
                                       RemoveHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanging, AddressOf OnDisplaySettingsChanging
                                       RemoveHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanged, AddressOf OnDisplaySettingsChanged
                                   End Sub
        End If
    End Sub

    Private Shared Function Item(title As String, group As String, open As Action) As MenuItemDefinition
        Return New MenuItemDefinition With {.Title = title, .Group = group, .Open = open}
    End Function

    Private Function IsCompetitionModeEnabled() As Boolean
        Return ClassGeneralSettingsStore.CompetitionModeEnabled
    End Function

#Region "Home tiles"

    ''' <summary>Fills the card area: the heroes on the home view, a hero's cards once one is picked, the disciplines in competition mode.</summary>
    Private Sub BuildHomeTiles()
        FlowLayoutCards.SuspendLayout()
        FlowLayoutCards.Controls.Clear()
        _featureCards.Clear()
        _menuToolTip.RemoveAll()
        Dim ls = ClassLicenseService.Instance
        If IsCompetitionModeEnabled() Then
            For Each menuItem In _menuItems
                AddCard(menuItem)
            Next
            AddHeroTile("About", True)
            AddHeroTile("Exit", True)
        ElseIf _currentHero = "" Then
            For Each hero In _heroOrder
                ' Admin is shown to admins only; the other heroes show locked with their upgrade card.
                If hero = "Admin" AndAlso Not ls.IsAdmin Then Continue For
                AddHeroTile(hero, IsHeroUnlocked(hero, ls))
            Next
        Else
            FlowLayoutCards.Controls.Add(_backButton)
            FlowLayoutCards.SetFlowBreak(_backButton, True)
            For Each group In _heroGroups(_currentHero)
                Dim groupItems = _menuItems.Where(Function(m) String.Equals(m.Group, group, StringComparison.OrdinalIgnoreCase)).ToList()
                If groupItems.Count = 0 Then Continue For
                Dim header As New Label With {.Text = group.ToUpperInvariant(), .AutoSize = True, .Margin = New Padding(6, 10, 6, 2),
                                              .ForeColor = ClassRemoteControlV2Theme.EngravedLight, .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)}
                FlowLayoutCards.Controls.Add(header)
                FlowLayoutCards.SetFlowBreak(header, True)
                For Each menuItem In groupItems
                    AddCard(menuItem)
                Next
                FlowLayoutCards.SetFlowBreak(FlowLayoutCards.Controls(FlowLayoutCards.Controls.Count - 1), True)
            Next
        End If
        FlowLayoutCards.ResumeLayout()
        If _chromeBar IsNot Nothing Then _chromeBar.StatusText = If(IsCompetitionModeEnabled(), "COMPETITION", If(_currentHero = "", "HOME", _currentHero.ToUpperInvariant()))
    End Sub

    Private Sub ShowHero(hero As String)
        _currentHero = hero
        BuildHomeTiles()
    End Sub

    Private Sub AddHeroTile(hero As String, unlocked As Boolean)
        Dim description As String = Nothing
        _heroDescriptions.TryGetValue(hero, description)
        Dim tile As New ClassRemoteControlV2RigButton With {
            .Caption = hero.ToUpperInvariant(),
            .SubCaption = If(unlocked, If(description, ""), "LOCKED · " & LicenseNeedText(hero)),
            .Size = New Size(260, 110), .Margin = New Padding(8), .ShowActiveLed = False}
        Dim tip As String = Nothing
        If _heroToolTipTexts.TryGetValue(hero, tip) Then _menuToolTip.SetToolTip(tile, tip)
        AddHandler tile.Click, Sub() HeroClicked(hero)
        FlowLayoutCards.Controls.Add(tile)
    End Sub

    Private Sub HeroClicked(hero As String)
        Select Case hero
            Case "About"
                Using about As New FormAbout()
                    about.ShowDialog(Me)
                End Using
            Case "Exit"
                Close()
            Case Else
                ' A locked hero still lists its cards: the free titles stay open, the rest show their upgrade card.
                ShowHero(hero)
        End Select
    End Sub

    Private Sub AddCard(menuItem As MenuItemDefinition)
        Dim locked = IsMenuItemLocked(menuItem)
        Dim card As New ClassRemoteControlV2RigButton With {
            .Caption = menuItem.Title,
            .SubCaption = If(locked, "LOCKED · " & LicenseNeedText(HeroOfGroup(menuItem.Group)), ""),
            .Size = New Size(200, 80), .Margin = New Padding(6), .ShowActiveLed = True,
            .IsActive = IsCardWindowOpen(menuItem.Title)}
        Dim tip As String = Nothing
        If _menuToolTipTexts.TryGetValue(menuItem.Title, tip) Then _menuToolTip.SetToolTip(card, tip)
        AddHandler card.Click, Sub() CardClicked(menuItem)
        _featureCards.Add((menuItem, card))
        FlowLayoutCards.Controls.Add(card)
    End Sub

    Private Function IsCardWindowOpen(title As String) As Boolean
        Return _openCardTitles.Contains(title)
    End Function

    Private ReadOnly _openCardTitles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private Sub CardClicked(menuItem As MenuItemDefinition)
        If IsMenuItemLocked(menuItem) Then
            FormUpgrade.ShowCard(Me, UpgradeContextOf(HeroOfGroup(menuItem.Group)), HardwareIsConnected)
            Return
        End If
        If _freeProgramTitles.Contains(menuItem.Title) AndAlso Not IsCompetitionModeEnabled() AndAlso
           Not IsHeroUnlocked(HeroOfGroup(menuItem.Group), ClassLicenseService.Instance) Then
            ShowFreeLaunchCardIfDue(If(menuItem.Title = "DX Arena", FormUpgrade.UpgradeContext.ArenaLaunch, UpgradeContextOf(HeroOfGroup(menuItem.Group))))
        End If
        menuItem.Open.Invoke()
    End Sub

    ''' <summary>Unlicensed users see the offer card on the third free launch and every second one after, once per session and context.</summary>
    Private Sub ShowFreeLaunchCardIfDue(context As FormUpgrade.UpgradeContext)
        _freeLaunchCount += 1
        Dim due = _freeLaunchCount = FreeLaunchCardFirstOpen OrElse
                  (_freeLaunchCount > FreeLaunchCardFirstOpen AndAlso (_freeLaunchCount - FreeLaunchCardFirstOpen) Mod FreeLaunchCardEveryNthOpen = 0)
        If due AndAlso _freeCardsShownThisSession.Add(context) Then FormUpgrade.ShowCard(Me, context, HardwareIsConnected)
    End Sub

    Private Shared Function UpgradeContextOf(hero As String) As FormUpgrade.UpgradeContext
        Select Case hero
            Case "REMOTE WORLD" : Return FormUpgrade.UpgradeContext.RemoteWorld
            Case "OPERATE" : Return FormUpgrade.UpgradeContext.Operate
            Case Else : Return FormUpgrade.UpgradeContext.CwWorld
        End Select
    End Function

    Private Sub SetCardHighlight(cardId As String, highlighted As Boolean)
        Dim title = cardId.Substring(cardId.IndexOf("/"c) + 1)
        If highlighted Then _openCardTitles.Add(title) Else _openCardTitles.Remove(title)
        For Each entry In _featureCards.Where(Function(c) c.Item.Title = title)
            entry.Card.IsActive = highlighted
        Next
    End Sub

    Private Sub OnLicenseStateChanged()
        If IsDisposed OrElse Not IsHandleCreated Then Return
        BeginInvoke(Sub()
                        If IsDisposed Then Return
                        BuildHomeTiles()
                        UpdateRhcNotificationStrip()
                        UpdateDisplacedStrip()
                    End Sub)
    End Sub

    ''' <summary>Shows the Box state in the chrome bar and redraws the cards for the licences now held.</summary>
    Private Sub ApplyFeatureState(hwOk As Boolean)
        HardwareIsConnected = hwOk
        _hwOk = hwOk
        If _chromeBar IsNot Nothing Then
            _chromeBar.StatusText = If(hwOk, "BOX CONNECTED", If(ClassHardware.Instance.HasConfiguredTarget, "NO BOX", "HOME"))
            _chromeBar.StatusColor = If(hwOk, ClassRemoteControlV2Theme.LedGreenOn, ClassRemoteControlV2Theme.DigitActive)
        End If
        If ClassLicenseService.Instance.LastRefreshReachedServer Then
            RemoveStrip("licence-server")
        Else
            AddStrip("The licence server is unreachable: programs that need a licence stay locked until it answers.",
                     Color.FromArgb(183, 28, 28), Color.FromArgb(255, 235, 238), "", Nothing, "licence-server", Nothing)
        End If
        BuildHomeTiles()
    End Sub

#End Region

#Region "Windows of the cards"

    ''' <summary>Shows the card's window, creating it when none is open, and lights its card until it closes.</summary>
    Private Sub ShowForm(Of T As {Form, New})(ByRef field As T, cardTitle As String)
        ShowForm(field, cardTitle, Function() New T())
    End Sub

    Private Sub ShowForm(Of T As Form)(ByRef field As T, cardTitle As String, create As Func(Of T))
        If field Is Nothing OrElse field.IsDisposed Then
            field = create()
            FormCompetition.FollowAttempts(field)
            Dim reset As New CardHighlightReset With {.CardId = "/" & cardTitle, .Owner = Me}
            AddHandler field.FormClosed, AddressOf reset.OnFormClosed
        End If
        If field.WindowState = FormWindowState.Minimized Then field.WindowState = FormWindowState.Normal
        field.Show()
        field.BringToFront()
        SetCardHighlight("/" & cardTitle, True)
    End Sub

    Private Sub OpenFormRemoteConnect()
        ShowForm(formRemoteConnect, "Remote Station")
    End Sub

    Private Sub OpenFormCwLink()
        ShowForm(formCwLink, "CW Link")
    End Sub

    Private Sub OpenFormNetworkBox()
        ShowForm(formNetworkBox, "Network Box", Function() New FormCwLink(True))
    End Sub

    Private Sub OpenFormDXCluster()
        ShowForm(formDXCluster, "DX Cluster")
    End Sub

    Private Sub OpenFormKeyer()
        ShowForm(formKeyer, "Keyer")
    End Sub

    Private Sub OpenFormAudioDecoder()
        ShowForm(formAudioDecoder, "Audio Decoder")
    End Sub

    Private Sub OpenFormRemoteHostSimulator()
        ShowForm(formRemoteHostSimulator, "Host Simulator")
    End Sub

    Private Sub OpenFormDecoding()
        ShowForm(_decodingForm, "TX Decoder")
    End Sub

    Private Sub OpenFormCwPileupDecoder()
        ShowForm(formCwPileupDecoder, "CW Lab Decoder")
    End Sub

    Private Sub OpenFormMorseTrainer()
        ShowForm(formMorseTrainer, "Morse Trainer")
    End Sub

    Private Sub OpenFormMorseAlphabet()
        ShowForm(formMorseAlphabet, "The Alphabet")
    End Sub

    Private Sub OpenFormAdvancedTrainer()
        ShowForm(formAdvancedTrainer, "Advanced Trainer")
    End Sub

    Private Sub OpenFormMorseGame()
        ShowForm(formBalloonBurst, "Balloon Burst")
    End Sub

    Private Sub OpenFormCwSummit()
        ShowForm(formCwSummit, "CW Summit")
    End Sub

    Private Sub OpenFormContestArena()
        ShowForm(formContestArena, "DX Arena")
    End Sub

    Private Sub OpenFormChatSelection()
        ShowForm(_chatSelectionForm, "Morse Chat")
    End Sub

    Private Sub OpenFormMorseChat()
        ShowForm(_chatForm, "AI Chat")
    End Sub

    Private Sub OpenFormPersonalBest()
        ShowForm(formPersonalBest, "Leaderboard")
    End Sub

    Private Sub OpenFormPileUpCompetition()
        ShowForm(formPileUpCompetition, "PileUp Training")
    End Sub

    Private Sub OpenFormPileUpMorsePlayerTest()
        ShowForm(formPileUpTest, "PileUp Sound Config")
    End Sub

    ''' <summary>RufzXP TX! keys the callsign on the paddle; RufzXP Classic types it (keyboard input).</summary>
    Private Sub OpenFormRufzXPTX()
        ShowForm(formRufzXPTX, "RufzXP TX!", Function() New FormRufzXPTX(False))
    End Sub

    Private Sub OpenFormRufzXPClassic()
        ShowForm(formRufzXPTX, "RufzXP Classic", Function() New FormRufzXPTX(True))
    End Sub

    Private Sub OpenFormTX()
        ShowForm(formTx, "TX")
    End Sub

    Private Sub OpenFormGenerierung()
        ShowForm(formGenerierung, "Generate Texts for TX")
    End Sub

    ''' <summary>Quality RX in its two settings: the newcomer one spaces the characters wider.</summary>
    Private Sub OpenFormQualitaetshoerenNewcomer()
        ShowForm(FormQualitaetshoeren, "Quality RX (Newcomer)", Function() New FormQualitaetshoeren(True))
    End Sub

    Private Sub OpenFormQualitaetshoeren()
        ShowForm(FormQualitaetshoeren, "Quality RX (Competition)", Function() New FormQualitaetshoeren(False))
    End Sub

    Private Sub OpenFormRxGroups()
        ShowForm(formRxGroups, "RX Groups")
    End Sub

    ''' <summary>Listening in its two settings: training texts or the event's competition text.</summary>
    Private Sub OpenFormGehoerlesen()
        ShowForm(formGehoerlesen, "Listening (Training)", Function() New FormGehoerlesen(False))
    End Sub

    Private Sub OpenFormGehoerlesenCompetition()
        ShowForm(formGehoerlesen, "Listening (Competition Text)", Function() New FormGehoerlesen(True))
    End Sub

    Private Sub OpenFormKeyboardSimulator()
        ShowForm(formKeyboardSim, "Keyboard Simulator")
    End Sub

    Private Sub OpenFormAudioGenerator()
        ShowForm(formAudioGen, "CW Audio Generator")
    End Sub

    Private Sub OpenFormPaddleAnalyzer()
        ShowForm(formPaddleAnalyzer, "Paddle Analyzer")
    End Sub

    Private Sub OpenFormCompetition()
        ShowForm(formCompetition, "Competition")
    End Sub

    Private Sub OpenFormAdmin()
        ShowForm(formAdmin, "Admin Panel")
    End Sub

    ''' <summary>Box settings; closing them re-checks the Box and the licences (HardwareSettingsForm_Closed).</summary>
    Private Sub OpenFormHardwareSettings()
        Dim isNew = formHardwareSettings Is Nothing OrElse formHardwareSettings.IsDisposed
        ShowForm(formHardwareSettings, "OpenShack Box Settings")
        If isNew Then AddHandler formHardwareSettings.FormClosed, AddressOf HardwareSettingsForm_Closed
    End Sub

    Private Sub OpenFormSettings()
        SettingsToolStripMenuItem1_Click(Me, EventArgs.Empty)
    End Sub

#End Region

#Region "Box"

    ''' <summary>Start-up search for the Box on its configured target; runs off the UI thread.</summary>
    Private Function FindBoxOrApollo() As Boolean
        If FormHardwareSettings.IsBoxDisabledByUser() OrElse Not ClassHardware.Instance.HasConfiguredTarget Then Return False
        Try
            Dim found = ClassHardware.Instance.FindBoxOnUserRequest() = ClassHardware.BoxSearchResult.Found
            HardwareIsConnected = found
            Return found
        Catch
            Return False
        End Try
    End Function

    Private Function QueryHardwareConnected() As Boolean
        Return FindBoxOrApollo()
    End Function

    ''' <summary>After Settings the Box may have a new target, so its wake-up is sent again.</summary>
    Private Function QueryHardwareConnectedAfterSettings() As Boolean
        ClassHardware.Instance.ResetBootWakeState()
        Return FindBoxOrApollo()
    End Function

    ''' <summary>The Box's firmware date (read during the search) goes to the chrome bar.</summary>
    Private Sub ReadVersion()
        Dim firmware = ClassHardware.Instance.FirmwareBuildDate
        If Not firmware.HasValue OrElse _chromeBar Is Nothing OrElse Not IsHandleCreated Then Return
        BeginInvoke(Sub() _chromeBar.StatusText = "BOX FW " & firmware.Value.ToString("yyyy-MM-dd"))
    End Sub

    Private Sub StartHardwareRetryWindow()
        _hardwareRetryAttempts = 0
        _hardwareRetryActive = True
        If _hardwareRetryTimer Is Nothing Then
            _hardwareRetryTimer = New Timer With {.Interval = HardwareRetryIntervalMs}
            AddHandler _hardwareRetryTimer.Tick, AddressOf HardwareRetryTimer_Tick
        End If
        _hardwareRetryTimer.Start()
    End Sub

    Private Sub StopHardwareRetryWindow(showStrip As Boolean)
        _hardwareRetryTimer?.Stop()
        _hardwareRetryActive = False
        UpdateHardwareNotificationStrip(showStrip)
    End Sub

    Private Async Sub HardwareRetryTimer_Tick(sender As Object, e As EventArgs)
        _hardwareRetryTimer.Stop()
        _hardwareRetryAttempts += 1
        Dim found = Await Task.Run(AddressOf FindBoxOrApollo)
        If IsDisposed OrElse Not _hardwareRetryActive Then Return
        If found Then
            StopHardwareRetryWindow(False)
            Await ClassLicenseService.Instance.RefreshLicensesAsync(ClassHardware.Instance.ConnectedDeviceMAC)
            ApplyFeatureState(True)
        ElseIf _hardwareRetryAttempts >= HardwareRetryMaxAttempts Then
            StopHardwareRetryWindow(True)
        Else
            _hardwareRetryTimer.Start()
        End If
    End Sub

    Private Sub OnBoxBatteryStatusChanged(sender As Object, e As EventArgs)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        BeginInvoke(Sub()
                        Dim status = ClassBoxBatteryStatus.Current
                        Dim text = If(status IsNot Nothing AndAlso status.Warn, status.NoticeText(), "")
                        If text = "" Then
                            RemoveStrip(BATTERY_NOTICE_KEY)
                            _batteryNoticeShown = ""
                        ElseIf text <> _batteryNoticeShown AndAlso text <> _batteryNoticeDismissed Then
                            Dim handler As New BatteryNoticeHandler With {.BatteryNoticeText = text, .Owner = Me}
                            _batteryNoticeShown = text
                            ShowNotification(text, Color.FromArgb(230, 81, 0), Color.FromArgb(255, 243, 224), "", "", "", "", False, BATTERY_NOTICE_KEY, AddressOf handler.OnDismissBatteryNotice)
                        End If
                    End Sub)
    End Sub

#End Region

#Region "Start-up choices"

    ''' <summary>The desktop shortcuts start OpenShack with --hostsim, --remote or --cwlink.</summary>
    Private Shared Function HasStartArgument(argument As String) As Boolean
        Return Environment.GetCommandLineArgs().Skip(1).Any(Function(a) String.Equals(a, argument, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function WantsHostSimulatorAutoStart() As Boolean
        Return HasStartArgument("--hostsim")
    End Function

    Private Function WantsRemoteAutoStart() As Boolean
        Return HasStartArgument("--remote")
    End Function

    Private Function WantsCwLinkAutoStart() As Boolean
        Return HasStartArgument("--cwlink")
    End Function

    ''' <summary>An auto-start of a Remote World program needs the Remote licence unless the title is free; otherwise the offer card shows.</summary>
    Private Function AutostartAllowedByRemoteLicense(title As String) As Boolean
        If _freeProgramTitles.Contains(title) OrElse ClassLicenseService.Instance.HasRemote Then Return True
        FormSplash.CloseSplash()
        FormUpgrade.ShowCard(Me, FormUpgrade.UpgradeContext.RemoteWorld, HardwareIsConnected)
        Return False
    End Function

    Private Sub StartHostSimulatorAutoStart()
        FormSplash.CloseSplash()
        OpenFormRemoteHostSimulator()
        formRemoteHostSimulator.BeginAutoStart()
    End Sub

    ''' <summary>The welcome card for users without any licence, until they tick "don't show again".</summary>
    Private Sub ShowFreeWelcomeCardIfDue()
        Dim ls = ClassLicenseService.Instance
        If IsCompetitionModeEnabled() OrElse ClassGeneralSettingsStore.WelcomeCardDismissed OrElse
           ls.HasCW OrElse ls.HasRemote OrElse ls.HasCompetition Then Return
        Dim answer = FormWelcome.ShowCard(Me, AddressOf FindBoxOnRequestAsync)
        If answer.DontShowAgain Then
            ClassGeneralSettingsStore.WelcomeCardDismissed = True
            ClassGeneralSettingsStore.Save()
        End If
        Select Case answer.Choice
            Case FormWelcome.WelcomeChoice.License : OpenFormSettings()
            Case FormWelcome.WelcomeChoice.Arena : OpenFormContestArena()
            Case FormWelcome.WelcomeChoice.Remote : OpenFormRemoteConnect()
            Case FormWelcome.WelcomeChoice.BoxSettings
                ' The card comes back once the Box settings close.
                _welcomeCardDeferredForBoxPort = Not answer.DontShowAgain
                OpenFormHardwareSettings()
        End Select
    End Sub

#End Region

#Region "Notice strips"

    ''' <summary>Adds a strip under the cards: text, an optional link, and a close box. A key replaces the strip of the same key.</summary>
    Private Function AddStrip(text As String, accent As Color, back As Color, linkText As String,
                              linkClicked As LinkLabelLinkClickedEventHandler, key As String, onClose As EventHandler) As Panel
        If key <> "" Then RemoveStrip(key)
        Dim strip As New Panel With {.Dock = DockStyle.Top, .Height = 34, .BackColor = back, .Padding = New Padding(10, 0, 4, 0), .Tag = key}
        Dim closeBox As New Button With {.Text = "×", .Dock = DockStyle.Right, .Width = 32, .FlatStyle = FlatStyle.Flat, .ForeColor = accent}
        closeBox.FlatAppearance.BorderSize = 0
        AddHandler closeBox.Click, Sub()
                                       RemoveStrip(strip)
                                       onClose?.Invoke(Me, EventArgs.Empty)
                                   End Sub
        Dim textLabel As New Label With {.Text = text, .Dock = DockStyle.Fill, .ForeColor = accent, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}
        strip.Controls.Add(textLabel)
        If Not String.IsNullOrEmpty(linkText) AndAlso linkClicked IsNot Nothing Then
            Dim link As New Button With {.Text = linkText, .Dock = DockStyle.Right, .FlatStyle = FlatStyle.Flat, .ForeColor = accent}
            link.Width = TextRenderer.MeasureText(linkText, Font).Width + 24
            link.FlatAppearance.BorderSize = 0
            AddHandler link.Click, Sub(s, e) linkClicked(s, New LinkLabelLinkClickedEventArgs(Nothing))
            strip.Controls.Add(link)
        End If
        strip.Controls.Add(closeBox)
        ' The filling text is docked last, into the room the link and close box leave.
        textLabel.BringToFront()
        PnlNotifications.Controls.Add(strip)
        PnlNotifications.Visible = True
        Return strip
    End Function

    Private Sub RemoveStrip(key As String)
        For Each strip In PnlNotifications.Controls.OfType(Of Panel)().Where(Function(p) Equals(p.Tag, key)).ToList()
            RemoveStrip(strip)
        Next
    End Sub

    Private Sub RemoveStrip(strip As Panel)
        If strip Is Nothing Then Return
        PnlNotifications.Controls.Remove(strip)
        strip.Dispose()
        PnlNotifications.Visible = PnlNotifications.Controls.Count > 0
    End Sub

    ''' <summary>
    ''' A server notice: a download link, a firmware update (asks first), or release notes / news
    ''' text behind "Details". Closing a news item keeps it dismissed.
    ''' </summary>
    Private Sub ShowNotification(message As String, accent As Color, back As Color, linkText As String, linkUrl As String,
                                 releaseNotes As String, newsId As String, isFirmware As Boolean, key As String, onDismiss As EventHandler)
        Dim clicked As LinkLabelLinkClickedEventHandler = Nothing
        If isFirmware AndAlso Not String.IsNullOrWhiteSpace(linkUrl) Then
            clicked = AddressOf New FirmwareUpdatePrompt With {.BrowserUrl = linkUrl, .Owner = _homeContext}.OnFirmwareLinkClicked
        ElseIf Not String.IsNullOrWhiteSpace(linkUrl) Then
            ' A link that cannot be opened (no browser) is ignored, as the program's other links do.
            clicked = Sub(s, e)
                          Try
                              Process.Start(New ProcessStartInfo(linkUrl) With {.UseShellExecute = True})
                          Catch ex As Exception
                          End Try
                      End Sub
        ElseIf Not String.IsNullOrWhiteSpace(releaseNotes) Then
            clicked = AddressOf New ReleaseNotesDisplay With {.ReleaseNotes = releaseNotes, .Owner = _homeContext}.OnReleaseNotesLinkClicked
            If String.IsNullOrEmpty(linkText) Then linkText = "Details"
        End If
        AddStrip(message, accent, back, linkText, clicked, If(key <> "", key, newsId),
                 Sub(s, e)
                     If Not String.IsNullOrWhiteSpace(newsId) AndAlso _dismissedNewsIds.Add(newsId) Then SaveDismissedNews()
                     onDismiss?.Invoke(s, e)
                 End Sub)
    End Sub

    Private Sub LoadDismissedNews()
        Try
            If IO.File.Exists(_dismissedNewsPath) Then
                _dismissedNewsIds = New HashSet(Of String)(JsonConvert.DeserializeObject(Of List(Of String))(IO.File.ReadAllText(_dismissedNewsPath)), StringComparer.Ordinal)
            End If
        Catch
            _dismissedNewsIds = New HashSet(Of String)(StringComparer.Ordinal)
        End Try
    End Sub

    Private Sub SaveDismissedNews()
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(_dismissedNewsPath))
            IO.File.WriteAllText(_dismissedNewsPath, JsonConvert.SerializeObject(_dismissedNewsIds.ToList()))
        Catch
        End Try
    End Sub

    ''' <summary>The "What's new" button lists every news item the server sent, dismissed ones included.</summary>
    Private Sub EnsureWhatsNewButton()
        If _whatsNewBtn IsNot Nothing Then Return
        _whatsNewBtn = New Button With {.Text = "WHAT'S NEW", .AutoSize = True, .FlatStyle = FlatStyle.Flat, .ForeColor = ClassRemoteControlV2Theme.DigitActive, .Margin = New Padding(6)}
        AddHandler _whatsNewBtn.Click, Sub()
                                           Dim lines = _allNewsItems.Select(Function(n) CStr(If(n("title"), "")) & Environment.NewLine & CStr(If(n("body"), "")))
                                           Call New ReleaseNotesDisplay With {.ReleaseNotes = String.Join(Environment.NewLine & Environment.NewLine, lines), .Owner = _homeContext}.ShowReleaseNotes()
                                       End Sub
        TableLayoutMain.Controls.Add(_whatsNewBtn, 0, 0)
    End Sub

    Private Sub UpdateHardwareNotificationStrip(show As Boolean)
        If Not show Then
            RemoveStrip(_hardwareStrip)
            _hardwareStrip = Nothing
            Return
        End If
        If _hardwareStrip IsNot Nothing Then Return
        _hardwareStrip = AddStrip("No OpenShack Box answered. Box programs work once it is found.", Color.FromArgb(183, 28, 28), Color.FromArgb(255, 235, 238), "", Nothing, "hardware", Sub() _hardwareStrip = Nothing)
        Dim find As New Button With {.Text = "FIND MY BOX", .Dock = DockStyle.Right, .AutoSize = True, .FlatStyle = FlatStyle.Flat}
        AddHandler find.Click, AddressOf HardwareStripFind_Click
        _hardwareStrip.Controls.Add(find)
    End Sub

    Private Sub ShowActivationStrip()
        RemoveStrip(_activationStrip)
        _activationStrip = AddStrip("Your licence is active: its programs are unlocked.", Color.FromArgb(27, 94, 32), Color.FromArgb(232, 245, 233), "", Nothing, "activation", Nothing)
    End Sub

    ''' <summary>Shown while the server reports this machine's licence seat taken by another machine.</summary>
    Private Sub UpdateDisplacedStrip()
        If Not ClassLicenseService.Instance.WasDisplaced Then
            RemoveStrip(_displacedStrip)
            _displacedStrip = Nothing
        ElseIf _displacedStrip Is Nothing Then
            _displacedStrip = AddStrip("Your licence is now active on another machine. Activate it here again in Settings.", Color.FromArgb(183, 28, 28), Color.FromArgb(255, 235, 238),
                                       "Settings", Sub() OpenFormSettings(), "displaced", Sub() _displacedStrip = Nothing)
        End If
    End Sub

    Private Sub UpdateRhcNotificationStrip()
        Dim ls = ClassLicenseService.Instance
        If ls.HasRemote AndAlso ls.ShouldOfferRhcRenewal Then
            AddStrip(ls.GetRhcStatusText(), Color.FromArgb(183, 28, 28), Color.FromArgb(255, 235, 238), "RHC status", Sub() FormRhcStatus.ShowStatus(Me), "rhc", Nothing)
        Else
            RemoveStrip("rhc")
        End If
    End Sub

    ''' <summary>Users without a licence get one strip with the upgrade offers, until they close it.</summary>
    Private Sub ShowFreeNewsletterStripIfDue()
        Const StripId As String = "free-newsletter"
        Dim ls = ClassLicenseService.Instance
        If IsCompetitionModeEnabled() OrElse ls.HasCW OrElse ls.HasRemote OrElse _dismissedNewsIds.Contains(StripId) Then Return
        ShowNotification("You are using OpenShack Free: DX Arena and Remote Station are open, the other programs come with a licence.",
                         Color.FromArgb(21, 101, 192), Color.FromArgb(227, 242, 253), "See the offers",
                         FormUpgrade.BuildShopUrl(FormUpgrade.ShopCwSuiteLicense, "home-strip"), "", StripId, False, "", Nothing)
    End Sub

#End Region

#Region "Screens"

    Private Sub OnDisplaySettingsChanging(sender As Object, e As EventArgs)
        OnDisplaySettingsChanged(sender, e)
    End Sub

    ''' <summary>Around a monitor change the window is moved onto the primary screen when no screen shows it any more.</summary>
    Private Sub OnDisplaySettingsChanged(sender As Object, e As EventArgs)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        BeginInvoke(Sub()
                        If Not Screen.AllScreens.Any(Function(s) s.WorkingArea.IntersectsWith(Bounds)) Then
                            Location = Screen.PrimaryScreen.WorkingArea.Location
                        End If
                    End Sub)
    End Sub

#End Region

End Class
End Namespace
