' Holds the controls and state for the keyer window's CW, voice and settings tabs, and wraps them
' in the themed control-room shell. The constructor runs InitializeComponent first. Only outside
' the designer host does it attach the audio enhancements menu to both voice device combo boxes
' and call InitializeV2Shell. InitializeV2Shell adds a chrome bar, collapses the tab strip and
' then recolours every nested control through StyleControlsRecursive. GetDecoderRelay returns a
' standalone decoding window as a relay only when neither the remote route nor the box service is
' in use. The fields keep UI state such as PTT timing, the voice recording slot, and a queue with
' a lock object and draining flag for mode 3 CW sends.
Namespace CW1
Partial Public Class FormKeyer
    Inherits ClassRemoteControlV2FormBase

#Region "CONTROLS"

    ''' <summary>
    ''' WithEvents lets methods of this partial class bind to these controls' events through Handles
    ''' clauses.
    ''' </summary>
    Friend WithEvents CmbVoiceSource As ComboBox
    Friend WithEvents LblVoiceTarget As Label
    Friend WithEvents CmbVoiceTarget As ComboBox
    Friend WithEvents BtnVoiceRecordMode As ClassRemoteControlV2RigButton
    Friend WithEvents LblVoiceMonitor As Label
    Friend WithEvents SliderVoiceMonitor As TrackBar
    Friend WithEvents BtnVoicePtt As ClassRemoteControlV2RigButton
    Friend WithEvents SwVoicePttToggle As ClassRemoteControlV2CheckBox
    Friend WithEvents LblVoicePttMode As Label
    Friend WithEvents LblVoicePttCountdown As Label
    Friend WithEvents LblVoicePttState As Label
    Friend WithEvents LblVoiceHint As Label
    Friend WithEvents LblVoiceEscHint As Label
    Friend WithEvents FlpVoiceButtonsRow1 As FlowLayoutPanel
    Friend WithEvents FlpVoiceNamesRow1 As FlowLayoutPanel
    Friend WithEvents FlpVoiceButtonsRow2 As FlowLayoutPanel
    Friend WithEvents FlpVoiceNamesRow2 As FlowLayoutPanel
    Friend WithEvents BtnVoice1 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnVoice2 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnVoice3 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnVoice4 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnVoice5 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnVoice6 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnVoice7 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnVoice8 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnVoice9 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnVoice10 As ClassRemoteControlV2RigButton
    Friend WithEvents TxtVoiceName1 As TextBox
    Friend WithEvents TxtVoiceName2 As TextBox
    Friend WithEvents TxtVoiceName3 As TextBox
    Friend WithEvents TxtVoiceName4 As TextBox
    Friend WithEvents TxtVoiceName5 As TextBox
    Friend WithEvents TxtVoiceName6 As TextBox
    Friend WithEvents TxtVoiceName7 As TextBox
    Friend WithEvents TxtVoiceName8 As TextBox
    Friend WithEvents TxtVoiceName9 As TextBox
    Friend WithEvents TxtVoiceName10 As TextBox
    Friend WithEvents BtnCwStop As ClassRemoteControlV2RigButton
    Friend WithEvents ChkImmediateSend As ClassRemoteControlV2CheckBox
    Friend WithEvents SwCommandListener As ClassRemoteControlV2CheckBox
    Friend WithEvents LblN1mmCommandListener As Label
    Friend WithEvents LblCmdListenerPort As Label

#End Region

#Region "FIELDS"

    Private _settings As New ClassKeyerCwSettings()
    Private _voiceSettings As New ClassKeyerVoiceSettings()
    Private _suppressValueEvents As Boolean = False
    Private _isUiInitialized As Boolean = False
    Private _useRemoteRoute As Boolean = False
    Private _isRemoteVoiceRouteAvailable As Boolean = False
    Private _voiceRecordMode As Boolean = False
    Private _voiceRecordingSlot As Integer = 0
    Private _designClientHeight As Integer = 0
    Private _pageTopInClient As Integer = 0
    Private _tabSizingReady As Boolean = False
    Private _voicePttRemainingSeconds As Integer = 60
    Private _voicePttIsOn As Boolean = False
    Private _voicePttSpaceKeyLatched As Boolean = False
    Private _voiceNameHandlersWired As Boolean = False
    Private _voicePttViaAuthority As Boolean = False
    Private _voiceKeyerOverInProgress As Integer = 0
    Private _audioDeviceService As New ClassRemoteAudioDeviceService()
    Private ReadOnly _voiceCaptureDevices As New List(Of ClassRemoteAudioDevice)()
    Private ReadOnly _voiceRenderDevices As New List(Of ClassRemoteAudioDevice)()
    Private _voicePttTimeoutSeconds As Integer = 120
    Private _voiceSlotMenuTargetSlot As Integer = 0
    Private _immediateSentLength As Integer = 0

    ''' <summary>
    ''' Mode 3 CW sends are queued here; _mode3CwLock is the object for synchronising access to the
    ''' queue and to the _mode3CwDraining flag.
    ''' </summary>
    Private _mode3CwQueue As New Queue(Of Mode3CwSend)()
    Private _mode3CwLock As New Object()
    Private _mode3CwDraining As Boolean = False

    ''' <summary>
    ''' Captured once from the shared Instance when the form is constructed, so BoxService always
    ''' returns that same object.
    ''' </summary>
    Private ReadOnly _BoxService As ClassRenredexBoxService = ClassRenredexBoxService.Instance
    Private ReadOnly Property BoxService As ClassRenredexBoxService
        Get
            Return _BoxService
        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
        ConnectionManagedExternally = False
        InitializeComponent()
        ' Skipping this block in the designer keeps the shell, theming and audio menus out of
        ' design-time rendering.
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ClassAudioEnhancementsMenu.AttachRemote(CmbVoiceSource)
            ClassAudioEnhancementsMenu.AttachRemote(CmbVoiceTarget)
            InitializeV2Shell()
        End If
    End Sub

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Returns Nothing in three cases: a remote route is selected, the box service is connected, or
    ''' no standalone decoder with connected hardware exists. Otherwise it returns that decoder
    ''' window.
    ''' </summary>
    Private Function GetDecoderRelay() As FormDecoding
        ' These two checks run before the decoder lookup, so a remote route or a connected box
        ' always takes precedence over a local decoder relay.
        If _useRemoteRoute Then Return Nothing
        If BoxService.IsConnected Then Return Nothing
        Dim dec = FormDecoding.ActiveStandaloneInstance
        ' OrElse short-circuits, so IsHardwareConnected is read only when an instance exists.
        If dec Is Nothing OrElse Not dec.IsHardwareConnected Then Return Nothing
        Return dec
    End Function

#End Region

#Region "ControlRoom V2"

    Private Sub InitializeV2Shell()
        ' The width comes from ClientSize at this moment; the left-and-right anchor then keeps the
        ' bar stretched as the form resizes.
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "KEYER"
        }
        Controls.Add(_chromeBar)
        ' A newly added control sits at the back of the z-order, so the bar is raised to draw
        ' above the controls InitializeComponent created.
        _chromeBar.BringToFront()

        ' The status text is copied from the window title once here; later title changes are not
        ' reflected by this line.
        _chromeBar.StatusText = Me.Text

        TabMain.Appearance = TabAppearance.FlatButtons
        ' A 1-pixel item height with fixed sizing shrinks the tab headers to an invisible strip,
        ' so the three pages show without clickable tabs.
        TabMain.ItemSize = New Size(0, 1)
        TabMain.SizeMode = TabSizeMode.Fixed
        For Each tab As TabPage In {TabCw, TabVoice, TabSettings}
            tab.BackColor = ClassRemoteControlV2Theme.PanelBase
        Next

        ' Runs after the chrome bar is added, so the bar and its children are also visited.
        StyleControlsRecursive(Me)
    End Sub

    Private Sub StyleControlsRecursive(parent As Control)
        For Each ctrl As Control In parent.Controls
            ' Select Case True takes only the first matching case, so the order of the type tests
            ' decides how a control derived from several of these types is styled.
            Select Case True
                Case TypeOf ctrl Is Label
                    Dim lbl = DirectCast(ctrl, Label)
                    lbl.BackColor = Color.Transparent
                    ' Only labels still on a default text colour are recoloured; labels given an
                    ' explicit colour keep it.
                    If lbl.ForeColor = SystemColors.ControlText OrElse lbl.ForeColor = Control.DefaultForeColor Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    End If

                Case TypeOf ctrl Is CheckBox
                    ctrl.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    ctrl.BackColor = Color.Transparent

                Case TypeOf ctrl Is ComboBox
                    Dim cmb = DirectCast(ctrl, ComboBox)
                    cmb.FlatStyle = FlatStyle.Flat
                    cmb.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    cmb.ForeColor = ClassRemoteControlV2Theme.ButtonText

                Case TypeOf ctrl Is TextBox
                    Dim txt = DirectCast(ctrl, TextBox)
                    txt.BorderStyle = BorderStyle.FixedSingle
                    txt.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    txt.ForeColor = ClassRemoteControlV2Theme.DigitActive

                Case TypeOf ctrl Is NumericUpDown
                    ctrl.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    ctrl.ForeColor = ClassRemoteControlV2Theme.DigitActive

                ' A parent's own case runs before its children are visited, so the parent colour
                ' read here has already been themed.
                Case TypeOf ctrl Is TrackBar
                    ' Inherit the parent's background, else use the panel base
                    ctrl.BackColor = If(ctrl.Parent IsNot Nothing, ctrl.Parent.BackColor, ClassRemoteControlV2Theme.PanelBase)

                ' TabPage derives from Panel, so each tab page also matches this case and gets
                ' PanelBase again.
                Case TypeOf ctrl Is FlowLayoutPanel, TypeOf ctrl Is Panel, TypeOf ctrl Is TableLayoutPanel
                    ' Card panels keep their own background instead of the flat panel colour.
                    If Not TypeOf ctrl Is ClassRemoteControlV2CardPanel Then
                        ctrl.BackColor = ClassRemoteControlV2Theme.PanelBase
                    End If
            End Select
            ' Recursion follows the Select, so styling is depth-first with each parent finished
            ' before its children.
            If ctrl.HasChildren Then StyleControlsRecursive(ctrl)
        Next
    End Sub

#End Region

End Class

End Namespace
