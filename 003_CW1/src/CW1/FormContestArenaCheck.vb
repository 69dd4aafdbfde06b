Imports System.ComponentModel

Namespace CW1
''' <summary>
''' Partial-call checker window — shows similar-callsign matches for
''' what is currently in the arena's callsign box.
'''
'''  - borderless, sizable
'''  - non-activating (<see cref="ShowWithoutActivation"/> +
'''    WS_EX_NOACTIVATE), so showing it does not steal keyboard
'''    focus from the arena's call entry
'''  - in-window V2 chrome bar
'''  - hand-back timer that returns the keyboard to the arena
'''  - command keys forwarded to the arena
''' </summary>
Public Class FormContestArenaCheck

#Region "Window style — NEVER TAKES FOCUS"

    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    Private Const WS_EX_APPWINDOW As Integer = &H40000
    Private Const WM_ACTIVATE As Integer = 6
    Private Const WM_MOUSEACTIVATE As Integer = &H21
    Private Const MA_NOACTIVATE As Integer = 3

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' WS_EX_NOACTIVATE alone would drop the taskbar button. WS_EX_APPWINDOW keeps it,
            ' matching ShowInTaskbar.
            cp.ExStyle = cp.ExStyle Or WS_EX_NOACTIVATE Or WS_EX_APPWINDOW
            Return cp
        End Get
    End Property

#End Region

#Region "State / events"

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend Property ArenaWindow As FormContestArena

    ''' <summary>Raised when the operator clicks a call in a pane.</summary>
    Public Event CallPicked(ByVal callsign As String)

    ''' <summary>Raised when the operator closes the window; the window
    ''' is hidden instead of destroyed.</summary>
    Public Event ClosedByUser()

    ''' <summary>The arena window, or Nothing if it is unset or disposed.</summary>
    Private ReadOnly Property Arena As FormContestArena
        Get
            Dim a = Me.ArenaWindow
            If a Is Nothing OrElse a.IsDisposed Then Return Nothing
            Return a
        End Get
    End Property

#End Region

    Public Sub New()
        InitializeComponent()
        ' In the designer, shell setup and event wiring are skipped.
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Me.Sizable = True
        Me.Maximizable = False
        InitializeV2Shell()
        AddHandler CheckView.CallPicked, Sub(callsign As String) RaiseEvent CallPicked(callsign)
    End Sub

    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ''' <summary>In-window chrome bar across the top of the borderless
    ''' window.</summary>
    Private Sub InitializeV2Shell()
        ' The 40-pixel bar sits inside the 46-pixel top padding, so the docked CheckView starts
        ' below it.
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0),
            .Size = New Size(Me.ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "CHECK PARTIAL"
        }
        Me.Controls.Add(_chromeBar)
        ' Keeps the bar above the fill-docked CheckView.
        _chromeBar.BringToFront()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If ClassDesignerHelper.IsInDesignerHost() Then Return
    End Sub

    ''' <summary>Show the given panes for the current partial. The host
    ''' (arena window) computes the panes — this class renders.</summary>
    Public Sub ShowLists(ByVal panes As IReadOnlyList(Of ClassArenaCheckPartialView.Pane))
        CheckView.ShowPanes(panes)
    End Sub

#Region " WndProc — hand-back-of-focus timer "

    ''' <summary>On activation the arena is told this window was chosen
    ''' and the hand-back timer starts. A mouse activation is refused
    ''' while the arena holds the keyboard.</summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ' The low word of wParam is the activation state, and 0 means deactivation. The mask
            ' drops the high word, which carries the minimized flag.
            If m.Msg = WM_ACTIVATE AndAlso (m.WParam.ToInt64() And &HFFFFL) <> 0L Then
                Arena?.WindowChosen(Me)
                BeginHandBack()
            ElseIf m.Msg = WM_MOUSEACTIVATE Then
                Dim arenaForm = Me.Arena
                arenaForm?.WindowChosen(Me)
                ' The arena is told of the click even when activation is refused. Returning
                ' MA_NOACTIVATE skips base processing, so the click does not take focus.
                If arenaForm IsNot Nothing AndAlso arenaForm.HoldsKeyboard Then
                    m.Result = New IntPtr(MA_NOACTIVATE)
                    Return
                End If
            End If
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>Hand-back timer — once no mouse button is down, hand
    ''' the keyboard back to the arena if this window is still the
    ''' active one.</summary>
    Private _handBack As System.Windows.Forms.Timer

    Private Sub BeginHandBack()
        If _handBack Is Nothing Then
            ' Created once and reused for every activation. It is stopped and disposed in Dispose.
            _handBack = New System.Windows.Forms.Timer With {.Interval = 50}
            AddHandler _handBack.Tick, AddressOf HandBack_Tick
        End If
        _handBack.Start()
    End Sub

    Private Sub HandBack_Tick(sender As Object, e As EventArgs)
        ' A held button means a click or drag is still in progress, so the tick retries every 50
        ' ms until it is released.
        If Control.MouseButtons <> MouseButtons.None Then Return
        _handBack.Stop()
        Dim arenaForm = Me.Arena
        If arenaForm IsNot Nothing AndAlso arenaForm.Visible AndAlso
           Form.ActiveForm Is Me Then
            arenaForm.TakeKeyboardBack()
        End If
    End Sub

#End Region

#Region " Waterfall chords + ESC "

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Anything that lands here is forwarded to the arena first.
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Dim arenaForm = Me.Arena
            ' The arena gets first refusal on every command key, and only keys it declines reach
            ' the base handling.
            If arenaForm IsNot Nothing AndAlso arenaForm.HandleKeyFromWaterfall(keyData) Then
                Return True
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

#End Region

#Region "Close intercept"

    Private Sub FormContestArenaCheck_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a user close becomes a hide. Shutdown and owner closes still destroy the window.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
            RaiseEvent ClosedByUser()
        End If
    End Sub

#End Region

End Class
End Namespace
