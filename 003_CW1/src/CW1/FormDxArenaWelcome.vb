Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' First screen of CW DX Arena. The station comes first: callsign (name
''' optional) and its CQ/ITU zones, then the choice of the training mode,
''' then F1 starts the run.
''' </summary>
Partial Public Class FormDxArenaWelcome
    Inherits ClassRemoteControlV2FormBase

    Private _chromeBar As ClassRemoteControlV2ChromeBar

    Private _Callsign As String = ""
    Private _OpName As String = ""
    Private _Choice As DxArenaWelcomeChoice = DxArenaWelcomeChoice.None
    Private _StartRun As Boolean

    ''' <summary>Our callsign, normalized. Only meaningful after a run was started.</summary>
    Public ReadOnly Property Callsign As String
        Get
            Return _Callsign
        End Get
    End Property

    ''' <summary>Optional station operator name in caps. Empty if not entered.</summary>
    Public ReadOnly Property OpName As String
        Get
            Return _OpName
        End Get
    End Property

    ''' <summary>Which training mode the player picked. None on cancel.</summary>
    Public ReadOnly Property Choice As DxArenaWelcomeChoice
        Get
            Return _Choice
        End Get
    End Property

    ''' <summary>True only when the player started the run (F1 / CALL CQ),
    ''' never on cancel.</summary>
    Public ReadOnly Property StartRun As Boolean
        Get
            Return _StartRun
        End Get
    End Property

    Public Sub New()
        Me.New("", "")
    End Sub

    ''' <param name="prefillCall">Pre-fill the callsign.</param>
    ''' <param name="prefillName">Pre-fill the name.</param>
    Public Sub New(prefillCall As String, prefillName As String)
        InitializeComponent()

        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If

        InitializeV2Shell()

        ' Setting the text raises TextChanged and so updates the zones.
        TxtCall.Text = If(prefillCall, "").Trim().ToUpperInvariant()
        TxtName.Text = If(prefillName, "").Trim().ToUpperInvariant()

        ShowPage(PnlIdentity)
        ' An empty prefill leaves the text unchanged and raises no TextChanged, so the zone line
        ' and hint are refreshed explicitly.
        UpdateZones()
    End Sub

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right,
            .BrandText = "CW DX ARENA",
            .StatusText = Me.Text
        }
        Controls.Add(_chromeBar)
        ' This keeps the bar above PnlCard. The form's top padding and the card's offset leave
        ' room for its 40-pixel height.
        _chromeBar.BringToFront()

        Me.Sizable = False
        Me.Maximizable = False

        ' The chrome bar is already added at this point, so this walk visits it and its children
        ' too.
        StyleControlsRecursive(Me)
    End Sub

    ''' <summary>The designer layout carries no theme colors - re-theme the
    ''' finished controls here, reading the V2 theme instead of hard-coding
    ''' the colors a second time.</summary>
    Private Sub StyleControlsRecursive(parent As Control)
        For Each ctrl As Control In parent.Controls
            ' The first matching case wins. Children are still reached by the recursion below,
            ' whatever case matched.
            Select Case True
                Case TypeOf ctrl Is Panel
                    ctrl.BackColor = ClassRemoteControlV2Theme.CardFace
                Case TypeOf ctrl Is Label
                    Dim lbl = CType(ctrl, Label)
                    lbl.BackColor = Color.Transparent
                    If lbl Is LblPressF1 OrElse lbl Is LblZones Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.DigitActive
                    ElseIf lbl Is LblIntro OrElse lbl Is LblQso OrElse lbl Is LblPileUp OrElse
                           lbl Is LblContest OrElse lbl Is LblSetup OrElse lbl Is LblF1Note OrElse
                           lbl Is LblHint Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.EngravedDim
                    Else
                        lbl.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    End If
                Case TypeOf ctrl Is TextBox
                    Dim tb = CType(ctrl, TextBox)
                    tb.BorderStyle = BorderStyle.FixedSingle
                    tb.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    tb.ForeColor = ClassRemoteControlV2Theme.ButtonText
            End Select
            If ctrl.HasChildren Then StyleControlsRecursive(ctrl)
        Next
    End Sub

    Private Sub FormDxArenaWelcome_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If

        TxtCall.Focus()
        ' The prefilled callsign is selected so that typing replaces it.
        TxtCall.SelectAll()
    End Sub

    Private Sub TxtCall_TextChanged(sender As Object, e As EventArgs) Handles TxtCall.TextChanged
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If

        UpdateZones()
    End Sub

    ''' <summary>The CQ/ITU zone line from the callsign via cty.dat - a dash if the prefix is unknown or the call invalid.</summary>
    Private Sub UpdateZones()
        Dim line = ZoneLine(TxtCall.Text)
        LblZones.Text = If(line.Length > 0, line, "—")

        ' Each edit clears an earlier error hint, so it disappears as soon as the user types.
        SetHint("")
    End Sub

    ''' <summary>The CQ/ITU zone line for a callsign, e.g.
    ''' "CQ ZONE 14   ·   ITU ZONE 28   ·   GERMANY". Empty if the prefix or
    ''' the call is unusable.</summary>
    Friend Shared Function ZoneLine(callsign As String) As String
        Dim call_ = NormalizeCall(callsign)

        ' the longest part of the call must carry a complete prefix
        Dim firstPfx = call_.Split("/"c).OrderByDescending(Function(x) x.Length).FirstOrDefault()
        If Not FormContestArena.HasCompletePrefix(firstPfx) Then
            Return ""
        End If

        ' Any failure in the cty.dat lookup is treated like an unknown prefix. This call runs on
        ' every keystroke, so it must not throw.
        Try
            Dim m = ClassCtyDat.Instance.Resolve(call_)
            ' Zones of zero or less count as unresolved, just like a failed match.
            If Not m.Resolved OrElse m.CqZone <= 0 OrElse m.ItuZone <= 0 Then
                Return ""
            End If
            Return $"CQ ZONE {m.CqZone}   ·   ITU ZONE {m.ItuZone}   ·   {If(m.DxccName, "").ToUpperInvariant()}"
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>True if normalized callsign likely is usable for the arena user experience.</summary>
    Friend Shared Function IsUsableCall(callsign As String) As Boolean
        Dim call_ = NormalizeCall(callsign)
        ' The 16-character ceiling matches TxtCall.MaxLength. Because ZoneLine must also be
        ' non-empty, an accepted call always has a zone line on page 1.
        Return Regex.IsMatch(call_, "^[A-Z0-9/]{3,16}$") AndAlso
                call_.Any(AddressOf Char.IsLetter) AndAlso
                call_.Any(AddressOf Char.IsDigit) AndAlso
               ZoneLine(call_).Length > 0
    End Function

    Private Shared Function NormalizeCall(callsign As String) As String
        Return If(callsign, "").Trim().ToUpperInvariant()
    End Function

    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles BtnNext.Click
        GoToChoice()
    End Sub

    ''' <summary>Validates the callsign and shows the training choice.</summary>
    Private Sub GoToChoice()
        If Not IsUsableCall(TxtCall.Text) Then
            SetHint("Enter your callsign, for example N0CALL.", True)
            TxtCall.Focus()
            TxtCall.SelectAll()
            Return
        End If

        ' Callsign and OpName are stored only here, after validation. Editing the text box
        ' afterwards changes nothing until Next is pressed again.
        _Callsign = NormalizeCall(TxtCall.Text)
        _OpName = TxtName.Text.Trim().ToUpperInvariant()

        ShowPage(PnlChoice)
        BtnQso.Focus()
    End Sub

    ''' <summary>Sets the hint text of page 1; isError colors it with the error hue.</summary>
    Private Sub SetHint(text As String, Optional isError As Boolean = False)
        LblHint.Text = text
        LblHint.ForeColor = If(isError, ClassTrainerConsoleTheme.ErrorText, ClassRemoteControlV2Theme.EngravedDim)
    End Sub

    Private Sub BtnQso_Click(sender As Object, e As EventArgs) Handles BtnQso.Click
        Choose(DxArenaWelcomeChoice.QsoTrainer)
    End Sub

    Private Sub BtnPileUp_Click(sender As Object, e As EventArgs) Handles BtnPileUp.Click
        Choose(DxArenaWelcomeChoice.PileUp)
    End Sub

    Private Sub BtnContest_Click(sender As Object, e As EventArgs) Handles BtnContest.Click
        Choose(DxArenaWelcomeChoice.Contest)
    End Sub

    ''' <summary>Chooses the training and shows the setup summary.</summary>
    Private Sub Choose(choice As DxArenaWelcomeChoice)
        _Choice = choice

        ' For example, "FIRST QSO (RST ONLY)   ·   RUN   —   N0CALL JOE". With no name there is no
        ' trailing space.
        LblSetup.Text = $"{SetupText(choice)}   —   {_Callsign}{If(_OpName.Length > 0, " " & _OpName, "")}"
        ShowPage(PnlReady)
        BtnCallCq.Focus()
    End Sub

    ''' <summary>Setup summary of the page-3 readout for the picked training mode.</summary>
    Friend Shared Function SetupText(choice As DxArenaWelcomeChoice) As String
        Select Case choice
            Case DxArenaWelcomeChoice.QsoTrainer
                Return "FIRST QSO (RST ONLY)   ·   RUN"
            Case DxArenaWelcomeChoice.PileUp
                Return "PILE-UP 5NN   ·   TRAINING   ·   FEEL REAL"
            Case DxArenaWelcomeChoice.Contest
                Return "CQ WW   ·   TRAINING   ·   FEEL REAL"
            Case Else
                Return ""
        End Select
    End Function

    Private Sub BtnBackChoice_Click(sender As Object, e As EventArgs) Handles BtnBackChoice.Click
        ShowPage(PnlIdentity)
        TxtCall.Focus()
    End Sub

    Private Sub BtnBackReady_Click(sender As Object, e As EventArgs) Handles BtnBackReady.Click
        ' The mode is reset so that a later cancel reports None rather than the mode that was just
        ' abandoned.
        _Choice = DxArenaWelcomeChoice.None
        ShowPage(PnlChoice)
        BtnQso.Focus()
    End Sub

    Private Sub BtnCallCq_Click(sender As Object, e As EventArgs) Handles BtnCallCq.Click
        Finish()
    End Sub

    ''' <summary>F1 called CQ - the run starts and the form closes.</summary>
    Private Sub Finish()
        ' Nothing happens unless a mode was picked and a callsign was accepted, so StartRun and
        ' DialogResult.OK are never set for an incomplete setup. Both hold once page 3 is reached
        ' through Choose.
        If _Choice = DxArenaWelcomeChoice.None OrElse _Callsign.Length = 0 Then
            Return
        End If

        _StartRun = True
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>F1 calls CQ on page 3, Enter steps forward on page 1. Enter
    ''' on page 2 arrives as BtnQso.Click because fresh focus sits on the first
    ''' button - that handler already steps forward.</summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ' F1 is handled only on page 3. On the other pages it falls through to the base
            ' processing.
            If keyData = Keys.F1 AndAlso PnlReady.Visible Then
                Finish()
                Return True
            End If

            ' Enter is taken here before the focused control sees it, so Enter in the name box
            ' also advances the wizard.
            If keyData = Keys.Enter AndAlso PnlIdentity.Visible Then
                GoToChoice()
                Return True
            End If
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>Shows exactly one of the three wizard pages.</summary>
    Private Sub ShowPage(page As Panel)
        ' This relies on the three pages being docked on top of each other inside PnlCard.
        For Each p In {PnlIdentity, PnlChoice, PnlReady}
            p.Visible = (p Is page)
        Next
    End Sub

End Class
End Namespace
