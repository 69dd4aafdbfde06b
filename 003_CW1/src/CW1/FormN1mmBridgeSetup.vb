' Lets the user pick an N1MM+ user folder and then run two independent steps: installing the
' bridge and switching on Contact Broadcast. Load, re-activation and every edit of the folder text
' call RefreshStatus. RefreshStatus asks ClassN1mmBridgeInstaller and ClassN1mmContactListener for
' the current state and sets both status labels and both buttons from the answers. Each step's
' button reports any error in red, or else refreshes and closes the form with OK once both steps
' check out as done.
Imports System.Drawing
Imports System.Windows.Forms

Namespace CW1
''' <summary>
''' Setup of the optional N1MM+ link: installs DX Arena as Morse Runner in the
''' chosen N1MM+ user folder and switches on N1MM+'s Contact Broadcast, so every
''' QSO logged in N1MM+ reaches DX Arena.
''' </summary>
Partial Class FormN1mmBridgeSetup

    ''' <summary>
    ''' Created only outside the designer host, so it stays Nothing while the form is being
    ''' designed.
    ''' </summary>
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ''' <summary>
    ''' Copied into the text box in Load, not in the constructor, so the status checks run against
    ''' the fully built form.
    ''' </summary>
    Private ReadOnly _initialUserDir As String

    ''' <summary>
    ''' Trimmed so that stray spaces from typing or pasting do not fail the folder checks; every
    ''' check and action reads the folder through this property.
    ''' </summary>
    Public ReadOnly Property CurrentUserDir As String
        Get
            Return TxtUserDir.Text.Trim()
        End Get
    End Property

    ''' <summary>
    ''' Tone of a status line: Bad and Good pick the theme's red and green text,
    ''' Neutral the strong text colour.
    ''' </summary>
    Private Enum StatusTone
        Neutral
        Good
        Bad
    End Enum

    Public Sub New()
        ' An empty folder selects the "not found for this Windows user" wording if GetState
        ' reports UserDirNotFound.
        Me.New("")
    End Sub

    Public Sub New(initialUserDir As String)
        InitializeComponent()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ' Turns Nothing into an empty string, so Load never assigns Nothing to the text box.
            _initialUserDir = If(initialUserDir, "")
            InitializeV2Shell()
        End If
    End Sub

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar()
        _chromeBar.Location = New Point(0, 0)
        ' The bar is 40 pixels high and spans the full client width; the left and right anchors
        ' keep it spanning the width if the client area resizes.
        _chromeBar.Size = New Size(Me.ClientSize.Width, 40)
        _chromeBar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        _chromeBar.BrandText = "N1MM+  LINK"
        _chromeBar.StatusText = Me.Text
        Me.Controls.Add(_chromeBar)
        ' Keeps the bar drawn above any other control that shares the top 40 pixels.
        _chromeBar.BringToFront()
        Me.Sizable = False
        Me.Maximizable = False
        StyleControlsRecursive(Me)
    End Sub

    Private Sub StyleControlsRecursive(parent As Control)
        For Each ctrl As Control In parent.Controls
            ' Select Case True runs only the first matching type branch, so each control gets one
            ' style, and the recursion below still runs for panels so their children are styled
            ' too.
            Select Case True
                Case TypeOf ctrl Is Panel
                    ctrl.BackColor = ClassRemoteControlV2Theme.CardFace
                Case TypeOf ctrl Is Label
                    Dim lbl = CType(ctrl, Label)
                    lbl.BackColor = Color.Transparent
                    ' LblStatus and LblBroadcastStatus are left alone because SetStatus owns their
                    ' colour by tone.
                    If lbl Is LblKicker OrElse lbl Is LblFolder OrElse lbl Is LblStepBridge OrElse lbl Is LblStepBroadcast OrElse lbl Is LblStepMorseRunner Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.StatusGreenText
                    ElseIf lbl Is LblHeadline OrElse lbl Is LblMorseRunnerHelp Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.TextStrong
                    ElseIf Not (lbl Is LblStatus OrElse lbl Is LblBroadcastStatus) Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.EngravedDim
                    End If
                Case TypeOf ctrl Is TextBox
                    Dim txt = CType(ctrl, TextBox)
                    txt.BorderStyle = BorderStyle.FixedSingle
                    txt.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    txt.ForeColor = ClassRemoteControlV2Theme.ButtonText
            End Select
            If ctrl.HasChildren Then
                StyleControlsRecursive(ctrl)
            End If
        Next
    End Sub

    Private Sub FormN1mmBridgeSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If
        ' This can raise TextChanged and refresh once; the explicit call below still covers an
        ' empty folder, where the text does not change and no event fires.
        TxtUserDir.Text = _initialUserDir
        RefreshStatus()
    End Sub

    Private Sub FormN1mmBridgeSetup_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Re-check the process list (is N1MM+ running?) each time the form is
        ' re-focused, so the broadcast switch disables/enables on its own.
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If
        RefreshStatus()
    End Sub


    Private Sub TxtUserDir_TextChanged(sender As Object, e As EventArgs) Handles TxtUserDir.TextChanged
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If
        RefreshStatus()
    End Sub

    ''' <summary>
    ''' Drives both status labels and the Install and Broadcast buttons from the
    ''' current state of the chosen folder.
    ''' </summary>
    Private Sub RefreshStatus()
        Dim dir = CurrentUserDir
        ' The install state only chooses the wording and colour of LblStatus; the broadcast label
        ' is worked out separately below.
        Dim state = ClassN1mmBridgeInstaller.GetState(dir)

        Select Case state
            Case N1mmBridgeInstallState.BundleMissing
                SetStatus(LblStatus, "This OpenShack build does not include the N1MM+ bridge.", StatusTone.Bad)
            Case N1mmBridgeInstallState.UserDirNotFound
                SetStatus(LblStatus, If(dir.Length = 0,
                                        "N1MM+ was not found for this Windows user. Choose the N1MM+ user folder (the one with N1MM Logger.ini).",
                                        "This is not an N1MM+ user folder. Choose the folder with N1MM Logger.ini."), StatusTone.Bad)
            Case N1mmBridgeInstallState.NotInstalled
                SetStatus(LblStatus, "N1MM+ found. DX Arena is not installed as its Morse Runner yet.", StatusTone.Neutral)
            Case N1mmBridgeInstallState.Outdated
                SetStatus(LblStatus, "An older DX Arena bridge is installed. Install updates it.", StatusTone.Neutral)
            Case N1mmBridgeInstallState.Installed
                SetStatus(LblStatus, "DX Arena is already installed as Morse Runner in this N1MM+ folder.", StatusTone.Good)
        End Select

        ' Installing is refused while N1MM+ has Morse Runner running.
        Dim enabled = state <> N1mmBridgeInstallState.BundleMissing AndAlso
                      state <> N1mmBridgeInstallState.UserDirNotFound
        ' NotInstalled, Outdated and Installed all leave Install enabled, so an installed bridge
        ' can be installed again.
        BtnInstall.Enabled = enabled
        ' This warning replaces the folder message written above but leaves the button state as it
        ' is.
        If enabled AndAlso ClassN1mmBridgeInstaller.IsMorseRunnerRunning() Then
            SetStatus(LblStatus,
                      "N1MM+ has Morse Runner running. Turn off MorseRunner Mode in N1MM+ (Configurer > Other) or close N1MM+ before installing.",
                      StatusTone.Bad)
        End If

        ' Step 2: N1MM+ Contact Broadcast to DX Arena's port. N1MM+ saves its
        ' settings when it closes, so it must not be running while this is switched on.
        If Not ClassN1mmBridgeInstaller.IsN1mmUserDir(dir) Then
            ' Branches are tried in order: a valid folder, then broadcast already on, then N1MM+
            ' running. Only the final branch enables the button. For example, with a valid folder,
            ' broadcast off and N1MM+ open, the label is red and the button disabled; after N1MM+
            ' is closed, refocusing the form fires Activated and enables the button.
            SetStatus(LblBroadcastStatus, "Choose the N1MM+ user folder first.", StatusTone.Neutral)
            BtnBroadcast.Enabled = False
        ElseIf ClassN1mmContactListener.IsBroadcastSetUp(dir, ClassN1mmContactListener.DefaultPort) Then
            SetStatus(LblBroadcastStatus, $"On. N1MM+ sends every QSO you log to DX Arena (127.0.0.1:{ClassN1mmContactListener.DefaultPort}).", StatusTone.Good)
            ' Already on, so there is nothing left for the button to do.
            BtnBroadcast.Enabled = False
        ElseIf ClassN1mmContactListener.IsN1mmRunning() Then
            SetStatus(LblBroadcastStatus,
                      "Off, so DX Arena cannot see the QSOs you log in N1MM+. Close N1MM+ first, then switch it on here: N1MM+ saves its settings when it closes and would undo the change.",
                      StatusTone.Bad)
            BtnBroadcast.Enabled = False
        Else
            SetStatus(LblBroadcastStatus,
                      "Off, so DX Arena cannot see the QSOs you log in N1MM+. Switch it on here; your other broadcast settings stay as they are.",
                      StatusTone.Neutral)
            BtnBroadcast.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Writes a status line and picks its colour from the theme by tone.
    ''' </summary>
    Private Sub SetStatus(target As Label, text As String, tone As StatusTone)
        target.Text = text
        ' Neutral falls through both tests to TextStrong.
        target.ForeColor = If(tone = StatusTone.Bad, ClassRemoteControlV2Theme.StatusRedText,
                            If(tone = StatusTone.Good, ClassRemoteControlV2Theme.StatusGreenText,
                               ClassRemoteControlV2Theme.TextStrong))
    End Sub

    Private Sub BtnBrowse_Click(sender As Object, e As EventArgs) Handles BtnBrowse.Click
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "Choose the N1MM+ user folder (it holds N1MM Logger.ini)"
            ' Only an existing folder is preselected; otherwise the dialog opens at its own
            ' default.
            If IO.Directory.Exists(CurrentUserDir) Then
                dlg.SelectedPath = CurrentUserDir
            End If
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' Setting the text raises TextChanged, which refreshes the status for the new
                ' folder.
                TxtUserDir.Text = dlg.SelectedPath
            End If
        End Using
    End Sub

    Private Sub BtnInstall_Click(sender As Object, e As EventArgs) Handles BtnInstall.Click
        Dim err = ClassN1mmBridgeInstaller.Install(CurrentUserDir)
        ' A non-empty return is treated as the failure message.
        If err.Length > 0 Then
            SetStatus(LblStatus, err, StatusTone.Bad)
            ' Returning before RefreshStatus keeps the error visible, because a refresh would
            ' overwrite LblStatus.
            Return
        End If
        RefreshStatus()
        ' Closes only if the broadcast is also on; otherwise the form stays open for the other
        ' step.
        CloseWhenComplete()
    End Sub

    Private Sub BtnBroadcast_Click(sender As Object, e As EventArgs) Handles BtnBroadcast.Click
        ' Uses the same DefaultPort that IsBroadcastSetUp checks, so the follow-up check matches
        ' what was written.
        Dim err = ClassN1mmContactListener.EnableContactBroadcast(CurrentUserDir, ClassN1mmContactListener.DefaultPort)
        If err.Length > 0 Then
            ' The error stays on the broadcast label, and the form stays open.
            SetStatus(LblBroadcastStatus, err, StatusTone.Bad)
            Return
        End If
        RefreshStatus()
        CloseWhenComplete()
    End Sub

    ''' <summary>
    ''' Closes the form with OK once both steps are done: DX Arena is installed
    ''' as Morse Runner and the Contact Broadcast is on.
    ''' </summary>
    Private Sub CloseWhenComplete()
        Dim dir = CurrentUserDir
        ' Both conditions are re-read from disk instead of trusting the click that called this, so
        ' the steps can run in either order. Installing first leaves the form open while the
        ' broadcast is off, and switching the broadcast on afterwards then closes it with OK.
        If ClassN1mmBridgeInstaller.GetState(dir) = N1mmBridgeInstallState.Installed AndAlso
           ClassN1mmContactListener.IsBroadcastSetUp(dir, ClassN1mmContactListener.DefaultPort) Then
            ' The caller of ShowDialog reads OK as "both steps done".
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' Cancel tells the caller that setup was left unfinished, even if one step already
        ' succeeded.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
End Namespace
