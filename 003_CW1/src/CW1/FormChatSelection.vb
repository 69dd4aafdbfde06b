' Drives the chat lobby window: the operator enters a callsign and frequency, and the window shows
' participants, lobby messages, rooms and private QSO offers. It follows the shared chat-safety
' block list. The form subscribes to ClassChatSafety.Current.BlocksChanged only once its window
' handle exists, and unsubscribes when the handle is destroyed. Each block change prunes lobby
' rows, pending requests and private QSO state, then redraws the participant grid. The participant
' context menu reports or blocks whichever user and row are stored in the safety-menu fields at
' click time.
Imports System.ComponentModel

Namespace CW1
Partial Public Class FormChatSelection
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents LabelCallsign As Label
    Friend WithEvents TextBoxCallsign As TextBox
    Friend WithEvents LabelFrequency As Label
    Friend WithEvents ComboBoxFrequency As ComboBox
    Friend WithEvents ButtonJoin As ClassRemoteControlV2RigButton
    Friend WithEvents BtnLogin As ClassRemoteControlV2RigButton
    Friend WithEvents BtnDisconnect As ClassRemoteControlV2RigButton
    Friend WithEvents BtnShare As ClassRemoteControlV2RigButton
    Friend WithEvents PnlPrivateQsoBanner As Panel
    Friend WithEvents LblPrivateQsoBannerText As Label
    Friend WithEvents BtnPrivateQsoAccept As ClassRemoteControlV2RigButton
    Friend WithEvents BtnPrivateQsoDecline As ClassRemoteControlV2RigButton
    Friend WithEvents BtnRequestPrivateQso As ClassRemoteControlV2RigButton
    Friend WithEvents QrvLabel As Label
    Friend WithEvents DataGridViewParticipants As DataGridView
    Friend WithEvents ColumnParticipantCallsign As DataGridViewTextBoxColumn
    Friend WithEvents ColumnParticipantStatus As DataGridViewTextBoxColumn
    Friend WithEvents ParticipantContextMenu As ContextMenuStrip
    Friend WithEvents MenuItemSafety As ToolStripMenuItem
    Friend WithEvents MenuItemReport As ToolStripMenuItem
    Friend WithEvents MenuItemBlock As ToolStripMenuItem
    Friend WithEvents MenuItemPrivateQso As ToolStripMenuItem
    Friend WithEvents MenuItemJoinChannel As ToolStripMenuItem
    Friend WithEvents DataGridViewLobbyChat As DataGridView
    Friend WithEvents ColumnUtc As DataGridViewTextBoxColumn
    Friend WithEvents ColumnCallsign As DataGridViewTextBoxColumn
    Friend WithEvents ColumnText As DataGridViewTextBoxColumn
    Friend WithEvents TBSend As TextBox
    Friend WithEvents BtnSend As ClassRemoteControlV2RigButton
    Friend WithEvents MaterialLabel1 As Label
    Friend WithEvents TBNewChannelName As TextBox
    Friend WithEvents LabelCreate As Label
    Friend WithEvents BtnCreateAndJoin As ClassRemoteControlV2RigButton

    Friend WithEvents OperatorCard As ClassRemoteControlV2CardPanel
    Friend WithEvents RoomsCard As ClassRemoteControlV2CardPanel
    Friend WithEvents LobbyCard As ClassRemoteControlV2CardPanel
    Friend WithEvents PeopleCard As ClassRemoteControlV2CardPanel

    ''' <summary>
    ''' The Report and Block handlers act on this user and row, so they must be filled in before the
    ''' context menu item is clicked.
    ''' </summary>
    Private _safetyMenuUser As String = ""
    Private _safetyMenuRow As DataGridViewRow

    Private _participantMenuRoom As String = ""

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ' Subscribing is skipped at design time so the designer host never touches the shared
            ' safety instance.
            AddHandler ClassChatSafety.Current.BlocksChanged, AddressOf SafetyBlocksChanged
        End If
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        ' This must pair with the AddHandler above. Otherwise the long-lived shared safety object
        ' would keep a reference to this form and keep calling it after its handle is gone.
        RemoveHandler ClassChatSafety.Current.BlocksChanged, AddressOf SafetyBlocksChanged
        MyBase.OnHandleDestroyed(e)
    End Sub

    Private Sub SafetyBlocksChanged()
        ' BeginInvoke needs a live handle, so events that arrive after disposal or before the
        ' handle exists are dropped.
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            ' The event may be raised on another thread, so the handler re-posts itself to the UI
            ' thread before touching any grid or field.
            BeginInvoke(New Action(Sub() SafetyBlocksChanged()))
            Return
        End If

        Dim safety = ClassChatSafety.Current
        ClassChatSafetyUi.RemoveBlockedRows(DataGridViewLobbyChat, 1)
        ' ToList takes a snapshot of the matching keys first, because removing entries while
        ' enumerating Keys directly would throw.
        For Each blockedUser In _pendingPrivateQsoRequests.Keys.Where(Function(user) safety.IsBlocked(user)).ToList()
            _pendingPrivateQsoRequests.Remove(blockedUser)
        Next
        If safety.IsBlocked(_incomingPrivateQsoFrom) Then
            HidePrivateQsoBanner()
        End If
        If safety.IsBlocked(_outgoingPrivateQsoTarget) Then
            ClearOutgoingPrivateQso()
        End If
        ' The participant grid is only redrawn once a chat service exists.
        If _chatService IsNot Nothing Then
            RenderParticipantGrid()
        End If
    End Sub

    Private Sub OpenSafety(sender As Object, e As EventArgs) Handles MenuItemSafety.Click
        ClassChatSafetyUi.ShowRules(Me, TextBoxCallsign.Text, False)
    End Sub

    Private Sub ReportParticipant(sender As Object, e As EventArgs) Handles MenuItemReport.Click
        ClassChatSafetyUi.Report(Me, _safetyMenuUser, TextBoxCallsign.Text, "Lobby", _safetyMenuRow)
    End Sub

    Private Sub BlockParticipant(sender As Object, e As EventArgs) Handles MenuItemBlock.Click
        ClassChatSafetyUi.ToggleBlock(Me, _safetyMenuUser, TextBoxCallsign.Text)
    End Sub

    ''' <summary>
    ''' The V2 shell setup runs only outside the designer host, so the form can still be opened in
    ''' the designer.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            InitializeV2Shell()
        End If

    End Sub

    ''' <summary>
    ''' Hidden stops the designer from writing these values into the generated initialization code.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> ' geht nicht in designer
    Public Property SelectedFrequency As String = ""

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> ' geht nicht in designer
    Public Property SelectedCallsign As String = ""

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> ' geht nicht in designer
    Public Property SelectedDescription As String = ""

    Private _chatService As ChatService
    Private _isLoggedIn As Boolean = False
    Private _suppressCallsignTextChange As Boolean = False
    ''' <summary>
    ''' Callsign keys use ordinal comparison, so a difference in letter case makes a separate entry.
    ''' </summary>
    Private ReadOnly _participantStatuses As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private ReadOnly _pendingPrivateQsoRequests As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Room collections use the room-name comparer, so room names match by its rules rather than by
    ''' exact string.
    ''' </summary>
    Private ReadOnly _dynamicChannels As New HashSet(Of String)(ClassChatRoomNames.Comparer)
    Private ReadOnly _dynamicChannelAdmins As New Dictionary(Of String, String)(ClassChatRoomNames.Comparer)
    Private ReadOnly _occupiedRooms As New HashSet(Of String)(ClassChatRoomNames.Comparer)
    Private ReadOnly _createdChannels As New HashSet(Of String)(ClassChatRoomNames.Comparer)
    Private ReadOnly _frequencyOptions As IReadOnlyList(Of ClassChatRoomNames.RoomOption) = ClassChatRoomNames.Samples
    ''' <summary>
    ''' These hold the peer and room of the current outgoing and incoming private QSO offers.
    ''' SafetyBlocksChanged checks each peer against the block list.
    ''' </summary>
    Private _outgoingPrivateQsoTarget As String = ""
    Private _outgoingPrivateQsoRoom As String = ""
    Private _incomingPrivateQsoFrom As String = ""
    Private _incomingPrivateQsoRoom As String = ""

End Class
End Namespace
