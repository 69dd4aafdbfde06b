Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormMain
    Inherits ClassRemoteControlV2FormBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Single-column root layout that fills the form inside its padding. Row 0 sizes to content and
    ''' gets no control here. Row 1 takes all remaining height for the cards. Row 2 auto-sizes for
    ''' notifications, so the card area shrinks whenever that row grows.
    ''' </summary>
    Friend WithEvents TableLayoutMain As TableLayoutPanel
    ''' <summary>
    ''' Scrolling host for the feature cards, docked into the 100 percent middle row of
    ''' TableLayoutMain so it absorbs any spare height.
    ''' </summary>
    Friend WithEvents FlowLayoutCards As ClassRemoteControlV2FlowPanel
    ''' <summary>
    ''' Starts hidden, so its auto-sized bottom row takes no height. Showing it pushes the card
    ''' flow's bottom edge up rather than overlapping it.
    ''' </summary>
    Friend WithEvents PnlNotifications As Panel

    Public HardwareIsConnected As Boolean
    ''' <summary>
    ''' One field per child window, each starting as Nothing, so the main form can keep a reference
    ''' to every window kind it opens.
    ''' </summary>
    Dim formTx As FormTX
    Dim formGenerierung As FormGenerierung
    Dim FormQualitaetshoeren As FormQualitaetshoeren
    Dim formRxGroups As FormRxGroups
    Dim formGehoerlesen As FormGehoerlesen
    Dim formRufzXPTX As FormRufzXPTX
    Dim formPileUpCompetition As FormPileUpCompetition
    Dim formPileUpTest As FormPileUpMorsePlayerTest
    Dim formCompetition As FormCompetition
    Dim formPersonalBest As FormPersonalBest
    Dim _chatForm As FormMorseChat
    Dim _chatSelectionForm As FormChatSelection
    Dim formKeyboardSim As FormKeyboardSimulator
    Dim formAudioGen As FormAudioGenerator
    Dim formRemoteConnect As FormRemoteConnect
    Dim formRemoteHostSimulator As FormRemoteHostSimulator
    Dim formHardwareSettings As FormHardwareSettings
    Dim formMorseTrainer As FormMorseTrainer
    Dim formMorseAlphabet As FormMorseAlphabet
    Dim formAdvancedTrainer As FormAdvancedTrainer
    Dim formContestArena As FormContestArena
    Dim formBalloonBurst As FormMorseGame
    Dim formCwSummit As FormCwSummit
    Dim formKeyer As FormKeyer
    Dim formFlexKeyer As FormFlexKeyer
    Dim formPaddleAnalyzer As FormPaddleAnalyzer
    Dim formCwLink As FormCwLink
    ''' <summary>
    ''' Same type as formCwLink but a separate field, so a Network Box window and a CW Link window
    ''' are tracked independently.
    ''' </summary>
    Dim formNetworkBox As FormCwLink
    Dim formDXCluster As FormDXCluster
    Dim formAdmin As FormAdmin

    ' ===================== MENU =====================

    Private ReadOnly _normalModeMenuItems As List(Of MenuItemDefinition)
    Private ReadOnly _competitionModeMenuItems As List(Of MenuItemDefinition)
    ''' <summary>
    ''' Pairs each card button with the definition it was built from, so a card can be traced back
    ''' to its menu item.
    ''' </summary>
    Private ReadOnly _featureCards As List(Of (Item As MenuItemDefinition, Card As ClassRemoteControlV2RigButton))

    ''' <summary>
    ''' Rebuilds the list on every read. Competition mode returns the competition list untouched.
    ''' Otherwise each Where/ToList filter yields a new list, so _normalModeMenuItems itself is
    ''' never modified. When neither filter applies, the field's own list instance is returned.
    ''' </summary>
    Private ReadOnly Property _menuItems As List(Of MenuItemDefinition)
        Get
            If IsCompetitionModeEnabled() Then Return _competitionModeMenuItems
            Dim items = _normalModeMenuItems
            ' Holders of a Remote license never see the Network Box entry. Titles are compared
            ' with <>, by exact text.
            If ClassLicenseService.Instance.HasRemote Then
                items = items.Where(Function(m) m.Title <> "Network Box").ToList()
            End If
            ' Both beta titles are removed together when beta features are unavailable. There is
            ' no way to keep one and drop the other.
            If Not ClassLicenseService.Instance.AreBetaFeaturesAvailable Then
                items = items.Where(Function(m) m.Title <> "CW Lab Decoder" AndAlso m.Title <> "Host Simulator").ToList()
            End If
            Return items
        End Get
    End Property

    ' ===================== LICENSE GATING =====================
    ' In non-competition mode each category shows only when the matching
    ' OpenShack license is present. LicenseType values: "CW", "REMOTE",
    ' "CW_OR_REMOTE" (shows for both holders), "ADMIN". A category missing from
    ' _heroLicenses is always shown.
    Private Shared ReadOnly _heroGroups As New Dictionary(Of String, String()) From {
        {"REMOTE WORLD", New String() {"Operate"}},
        {"CW WORLD", New String() {"Learn", "Improve", "Train", "Chat", "High Scores", "PileUp", "RufzXP", "TX", "RX", "Tools"}},
        {"OPERATE", New String() {"Standalone Tools"}},
        {"Settings", New String() {"Settings"}},
        {"Admin", New String() {"Admin"}}
    }
    ''' <summary>
    ''' Subtitles per category. About has a subtitle here but no group list in _heroGroups, so no
    ''' menu group resolves to it.
    ''' </summary>
    Private Shared ReadOnly _heroDescriptions As New Dictionary(Of String, String) From {
        {"REMOTE WORLD", "Remote · CW Link · Flex"},
        {"CW WORLD", "Train · Chat · Compete"},
        {"OPERATE", "Standalone tools"},
        {"Settings", "Box · App · Config"},
        {"Admin", "Licenses · News · Version"},
        {"About", "Version · Support · Licenses"}
    }
    ''' <summary>
    ''' Keys ignore case, so a lookup of "cw world" finds the CW entry. Settings and About have no
    ''' entry here.
    ''' </summary>
    Private Shared ReadOnly _heroLicenses As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"REMOTE WORLD", "REMOTE"},
        {"CW WORLD", "CW"},
        {"OPERATE", "CW_OR_REMOTE"},
        {"Admin", "ADMIN"}
    }
    ' Program titles that stay available regardless of license.
    Private Shared ReadOnly _freeProgramTitles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "DX Arena", "Remote Station"}

    ''' <summary>
    ''' Tooltip text per category, keyed without regard to case. Exit has text here although it is
    ''' not a category in _heroGroups.
    ''' </summary>
    Private Shared ReadOnly _heroToolTipTexts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"REMOTE WORLD", "Operate your own station from anywhere: remote audio, rig control and CW/PTT, plus CW Link, DX Cluster, Keyer and Audio Decoder."},
        {"CW WORLD", "Learn and practice Morse code: lessons, games, sending and receiving practice, Morse Chat and scored runs to build speed and accuracy."},
        {"OPERATE", "Tools for your own radio, no remote session needed: TX Decoder, Keyer, Audio Decoder and DX Cluster."},
        {"Settings", "OpenShack Box settings, Network Box, Paddle Analyzer and the application settings."},
        {"Admin", "Admin tools: licenses, news and versions."},
        {"About", "Your OpenShack version, support and the software licenses."},
        {"Exit", "Close OpenShack."}
    }

    ''' <summary>
    ''' Tooltip text per program title, keyed without regard to case, so a title needs no exact
    ''' capitalization to find its text.
    ''' </summary>
    Private Shared ReadOnly _menuToolTipTexts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Remote Station", "Operate your station remotely in CW, SSB or digital: audio, rig control and CW/PTT over the internet."},
        {"DX Cluster", "Watch live DX spots, filtered by band, mode and age, and see where the action is."},
        {"Host Simulator", "Runs the DX Arena as a remote demo station: visitors connect with Remote Station and work the pile-up, no radio needed."},
        {"CW Link", "Send CW and PTT to a remote radio with low delay: Box to Box, PC to Box, or to a FlexRadio or K4."},
        {"Keyer", "Ten CW memories on F-keys, free-text sending and a voice keyer with recordable messages and PTT."},
        {"Audio Decoder", "Turns the CW you hear into text, from rig or remote audio, with a live spectrum."},
        {"CW Lab Decoder", "Decodes several CW signals in the audio at once and shows each as text."},
        {"TX Decoder", "See what you are sending, with live timing charts. Your logger can key through the Box as a WinKeyer at the same time."},
        {"Morse Trainer", "Learn Morse code one character at a time at full speed. Move to the next lesson once you copy the current set well."},
        {"Advanced Trainer", "Build speed and accuracy with the full character set: numbers, punctuation, prosigns, words, groups and callsigns."},
        {"The Alphabet", "A quick reference of every character as dots and dashes. Click a card to hear it."},
        {"Balloon Burst", "A fast game: type or key the character, word or callsign on each balloon before it reaches the ceiling."},
        {"CW Summit", "A timed game: copy characters, words or callsigns while the speed climbs with each correct answer."},
        {"DX Arena", "Practice CW QSOs, DX and contest pile-ups with simulated stations that answer what you send."},
        {"RufzXP TX!", "Hear a callsign and key it back on your paddle. The built-in decoder checks your CW."},
        {"RufzXP Classic", "Hear a callsign and type it on your keyboard. Listening and copy practice."},
        {"PileUp Training", "Several stations call at once on different tones and speeds. Copy as many callsigns as you can before time runs out."},
        {"Leaderboard", "Review your best results, publish selected runs and compare them with the world leaderboard."},
        {"Morse Chat", "Chat in CW with other operators over the internet. Your real keying timing is sent, not just text."},
        {"AI Chat", "Practice CW conversation anytime: key your message on the paddle and the AI partner replies in CW."},
        {"TX", "Key a shown text on your paddle or straight key. Every character is decoded and scored."},
        {"Generate Texts for TX", "Create random practice texts for TX: letter groups, numbers, mixed or callsigns."},
        {"Quality RX (Newcomer)", "Copy a short random CW text and type what you hear, with extra spacing between characters to build confidence."},
        {"Quality RX (Competition)", "Copy a longer random CW text at standard spacing, type what you hear, and get a score."},
        {"RX Groups", "Copy one minute of five-character groups (letters, figures or mixed) at your chosen speed and get your copy scored."},
        {"Listening (Training)", "Listen to a Morse text at your chosen speed, then pick the right answer from four choices."},
        {"Listening (Competition Text)", "The listening quiz with the event question set: hear a Morse text, then pick the right answer from four choices."},
        {"Keyboard Simulator", "Use your paddle as a keyboard: each character you key is typed into the active program."},
        {"CW Audio Generator", "Turn any text into Morse audio at the speed and tone you choose."},
        {"PileUp Sound Config", "Set up and preview how pile-up stations sound: chirp, bug, flutter, hum and other signal styles."},
        {"Paddle Analyzer", "Shows your paddle touches next to the dots and dashes the keyer sent, so you can find keyer settings that fit your fist."},
        {"OpenShack Box Settings", "Configure your OpenShack Box: connection, WiFi, Bluetooth, audio, keyer, PTT and macros."},
        {"Network Box", "Set up your Box once so it connects over the network on its own and works with the web trainers."},
        {"Settings", "Global application settings, the theme and your licenses."},
        {"Exit", "Close OpenShack."},
        {"Admin Panel", "Admin tools: licenses, news and versions."},
        {"Competition", "Run a supervised event from one window: register competitors, start each test in turn and collect results on one scoreboard."}
    }

    ''' <summary>
    ''' Returns True for a Nothing name, an unlisted category, or any license code not matched
    ''' below. Example: "OPERATE" maps to CW_OR_REMOTE, so a user with only HasRemote unlocks it.
    ''' "CW WORLD" maps to CW and stays locked unless HasCW is true.
    ''' </summary>
    Private Shared Function IsHeroUnlocked(heroName As String, ls As ClassLicenseService) As Boolean
        Dim required As String = Nothing
        If heroName Is Nothing OrElse Not _heroLicenses.TryGetValue(heroName, required) Then Return True
        Select Case required
            Case "CW" : Return ls.HasCW
            Case "REMOTE" : Return ls.HasRemote
            Case "CW_OR_REMOTE" : Return ls.HasCW OrElse ls.HasRemote
            Case "ADMIN" : Return ls.IsAdmin
            Case Else : Return True
        End Select
    End Function

    ''' <summary>
    ''' Linear search of the categories for one whose group list contains groupName, ignoring case.
    ''' If no category lists the group, it returns a name that matches no key in _heroLicenses, so
    ''' IsHeroUnlocked treats such a group as unlocked.
    ''' </summary>
    Private Shared Function HeroOfGroup(groupName As String) As String
        For Each kv In _heroGroups
            If kv.Value.Contains(groupName, StringComparer.OrdinalIgnoreCase) Then Return kv.Key
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Competition mode and titles in _freeProgramTitles are never locked, regardless of group or
    ''' license. Example: an item in group "PileUp" resolves to CW WORLD, so it is locked unless
    ''' HasCW is true, while "Remote Station" stays open whatever its group.
    ''' </summary>
    Private Function IsMenuItemLocked(item As MenuItemDefinition) As Boolean
        If item Is Nothing OrElse IsCompetitionModeEnabled() Then Return False
        If _freeProgramTitles.Contains(item.Title) Then Return False
        Return Not IsHeroUnlocked(HeroOfGroup(item.Group), ClassLicenseService.Instance)
    End Function

    ''' <summary>
    ''' Names the license a locked category needs, for user-facing text. Admin and every other name
    ''' fall through to the generic word "license".
    ''' </summary>
    Private Shared Function LicenseNeedText(heroName As String) As String
        Select Case heroName
            Case "REMOTE WORLD" : Return "OpenShack Remote license"
            Case "CW WORLD"     : Return "OpenShack CW license"
            Case "OPERATE"      : Return "OpenShack CW or Remote license"
            Case Else           : Return "license"
        End Select
    End Function

    Private _hwOk As Boolean
    Private _backButton As ClassRemoteControlV2RigButton
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ''' <summary>
    ''' Declared WithEvents so handler methods in this class can attach to the decoding window's
    ''' events with Handles clauses.
    ''' </summary>
    Private WithEvents _decodingForm As FormDecoding
    Dim formAudioDecoder As FormAudioDecoder
    Dim formCwPileupDecoder As FormCwPileupDecoder
    Private _menuToolTip As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' Each upgrade context is stored at most once. The set lives only in memory, so it starts
    ''' empty for every new FormMain instance.
    ''' </summary>
    Private ReadOnly _freeCardsShownThisSession As HashSet(Of FormUpgrade.UpgradeContext)

    Private Const FreeLaunchCardFirstOpen As Integer = 3
    Private Const FreeLaunchCardEveryNthOpen As Integer = 2


    ''' <summary>
    ''' Pairs a control with the tooltip text meant for it, kept in a list until the texts are
    ''' applied.
    ''' </summary>
    Private ReadOnly _pendingMenuTips As List(Of (Control As Control, Text As String))
    Private _welcomeCardDeferredForBoxPort As Boolean

    ''' <summary>
    ''' Both suffixes begin with "!", the separator between the package family name and the
    ''' application ID in a packaged app's user model ID.
    ''' </summary>
    Private Const RemoteTileAumidSuffix As String = "!RemoteConnect"
    Private Const CwLinkTileAumidSuffix As String = "!CwLink"

    ''' <summary>
    ''' Win32 call that writes the current process's application user model ID into the buffer and
    ''' returns 0 on success. If the buffer is too small it fails and sets the length parameter, so
    ''' a caller can size the buffer and call again. A process without package identity gets a
    ''' nonzero code.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function GetCurrentApplicationUserModelId(ByRef applicationUserModelIdLength As UInteger, applicationUserModelId As Char()) As Integer
    End Function

    Private ReadOnly _dismissedNewsPath As String
    ''' <summary>
    ''' A HashSet, so each news ID counts once however many times it is recorded.
    ''' </summary>
    Private _dismissedNewsIds As HashSet(Of String)
    Private _allNewsItems As List(Of Newtonsoft.Json.Linq.JObject)

    ' The version/news server comes from the backend profile (a setting), not from a fixed address.
    Private Shared ReadOnly Property NotifyServerUrl As String
        Get
            ' Reads the effective profile on every access, so a changed backend setting applies at
            ' the next read. TrimEnd strips every trailing slash, so a path appended with its own
            ' leading slash does not produce a double slash.
            Return ClassBackendProfileProvider.GetEffectiveProfile().NotifyServerUrl.TrimEnd("/"c)
        End Get
    End Property
    Private Const NotifyAnonKey As String = "YOUR_SUPABASE_ANON_KEY"

    Private _whatsNewBtn As Button

    Private _hardwareStrip As Panel
    Private _activationStrip As Panel
    Private _hardwareRetryTimer As Timer
    Private _hardwareRetryAttempts As Integer
    Private _hardwareRetryActive As Boolean
    ''' <summary>
    ''' With these two values, two attempts spaced 3000 ms apart cover about 6000 ms before retrying
    ''' stops.
    ''' </summary>
    Private Const HardwareRetryIntervalMs As Integer = 3000
    Private Const HardwareRetryMaxAttempts As Integer = 2

    Private _displacedStrip As Panel

    Private Const BATTERY_NOTICE_KEY As String = "box-battery"
    ''' <summary>
    ''' Kept apart from _batteryNoticeDismissed, so the notice that was shown and the one the user
    ''' dismissed can be compared.
    ''' </summary>
    Private _batteryNoticeShown As String
    Private _batteryNoticeDismissed As String

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        TableLayoutMain = New TableLayoutPanel()
        FlowLayoutCards = New ClassRemoteControlV2FlowPanel()
        PnlNotifications = New Panel()
        TableLayoutMain.SuspendLayout()
        SuspendLayout()
        ' 
        ' TableLayoutMain
        ' 
        TableLayoutMain.ColumnCount = 1
        TableLayoutMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutMain.Controls.Add(FlowLayoutCards, 0, 1)
        TableLayoutMain.Controls.Add(PnlNotifications, 0, 2)
        TableLayoutMain.Dock = DockStyle.Fill
        TableLayoutMain.BackColor = Color.FromArgb(28, 31, 38)
        TableLayoutMain.Location = New Point(3, 40)
        TableLayoutMain.Name = "TableLayoutMain"
        TableLayoutMain.Padding = New Padding(18, 16, 18, 14)
        TableLayoutMain.RowCount = 3
        TableLayoutMain.RowStyles.Add(New RowStyle())
        TableLayoutMain.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutMain.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        TableLayoutMain.Size = New Size(894, 608)
        TableLayoutMain.TabIndex = 0
        ' 
        ' FlowLayoutCards
        ' 
        FlowLayoutCards.AutoScroll = True
        FlowLayoutCards.BackColor = Color.FromArgb(28, 31, 38)
        FlowLayoutCards.Dock = DockStyle.Fill
        FlowLayoutCards.Location = New Point(19, 16)
        FlowLayoutCards.Margin = New Padding(3, 0, 3, 3)
        FlowLayoutCards.Name = "FlowLayoutCards"
        FlowLayoutCards.Padding = New Padding(0, 4, 0, 0)
        FlowLayoutCards.Size = New Size(852, 573)
        FlowLayoutCards.TabIndex = 1
        FlowLayoutCards.TabStop = False
        ' 
        ' PnlNotifications
        ' 
        PnlNotifications.AutoSize = True
        PnlNotifications.AutoSizeMode = AutoSizeMode.GrowAndShrink
        PnlNotifications.BackColor = Color.FromArgb(28, 31, 38)
        PnlNotifications.Dock = DockStyle.Fill
        PnlNotifications.Margin = New Padding(0, 4, 0, 0)
        PnlNotifications.Name = "PnlNotifications"
        PnlNotifications.TabIndex = 2
        PnlNotifications.Visible = False
        ' 
        ' FormMain
        ' 
        AutoScaleDimensions = New SizeF(9F, 21F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(28, 31, 38)
        ClientSize = New Size(900, 651)
        Controls.Add(TableLayoutMain)
        Font = New Font("Segoe UI", 12F)
        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = True
        MinimumSize = New Size(830, 400)
        Name = "FormMain"
        Padding = New Padding(3, 40, 3, 3)
        Text = "OpenShack"
        TableLayoutMain.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

End Class
End Namespace
