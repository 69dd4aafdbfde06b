Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>The Settings window's set-up: loading the stored values, the licence tab and the PC audio output.</summary>
Partial Public Class FormSettings

    Private Shared ReadOnly RelayRegions() As (Code As String, Name As String) = {
        ("EU", "Europe"), ("NA", "North America"), ("AS", "Asia"), ("OC", "Oceania")}

    Public Sub New()
        InitializeComponent()
        _relayRegionCodes = RelayRegions.Select(Function(r) r.Code).ToArray()
        cmbRelayRegion.Items.AddRange(RelayRegions.Select(Function(r) CObj(r.Name)).ToArray())
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "OPENSHACK", .StatusText = Text}
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
        ClassBranding.ApplyApplicationIcon(Me)
        AddHandler Load, AddressOf FormSettings_Load
        AddHandler FormClosing, AddressOf FormSettings_FormClosing
        AddHandler btnOpenDataPathAdvanced.Click, AddressOf btnOpenDataPath_Click
        AddHandler swUseCustomServers.CheckedChanged, AddressOf swUseCustomServers_CheckedChanged
        AddHandler btnScpUpdate.Click, AddressOf btnScpUpdate_Click
        AddHandler cmbPCAudioOutput.SelectionChangeCommitted, Sub() _pcOutputPicked = True
        AddHandler ClassLicenseService.Instance.LicenseStateChanged, AddressOf OnLicenseStateChanged
    End Sub

    Private Sub FormSettings_Load(sender As Object, e As EventArgs)
        _isLoadingSettings = True
        Try
            _dtmRecordingTimeDraft = Math.Max(CInt(nudRecordingTime.Minimum), Math.Min(CInt(nudRecordingTime.Maximum), ClassGeneralSettingsStore.RecordingTimeSeconds))
            _loadedDtmRecordingTime = _dtmRecordingTimeDraft
            nudRecordingTime.Value = _dtmRecordingTimeDraft
            _loadedTxIaruHstRules = ClassGeneralSettingsStore.TxIaruHstRules
            radTxIaruHstRules.Checked = _loadedTxIaruHstRules
            radTxGermanDtmRules.Checked = Not _loadedTxIaruHstRules

            ' The custom-servers switch shows once a profile file exists (or for admins).
            swUseCustomServers.Visible = ClassLicenseService.Instance.IsAdmin OrElse IO.File.Exists(ClassBackendProfileProvider.GetUserOverrideProfilePath())
            swUseCustomServers.Checked = ClassGeneralSettingsStore.UseCustomServers
            UpdateCustomServersFileStatus()

            swCompetitionMode.Checked = ClassGeneralSettingsStore.CompetitionModeEnabled
            chkCompTx.Checked = ClassGeneralSettingsStore.CompEnableTx
            chkCompQualityRx.Checked = ClassGeneralSettingsStore.CompEnableQualityRx
            chkCompListening.Checked = ClassGeneralSettingsStore.CompEnableListening
            chkCompRufzXP.Checked = ClassGeneralSettingsStore.CompEnableRufzXP
            chkCompPileUp.Checked = ClassGeneralSettingsStore.CompEnablePileUp
            chkCompNewcomer.Checked = ClassGeneralSettingsStore.CompEnableNewcomer
            SetClamped(nudCompMaxAttempts, ClassGeneralSettingsStore.CompMaxAttempts)
            SetClamped(nudPileUpDuration, ClassGeneralSettingsStore.CompPileUpDurationMinutes)
            SetClamped(nudPileUpSimultaneous, ClassGeneralSettingsStore.CompPileUpSimultaneous)
            SetClamped(nudPileUpRepetitions, ClassGeneralSettingsStore.CompPileUpRepetitions)
            SetClamped(nudPileUpBaseWpm, ClassGeneralSettingsStore.CompPileUpBaseWpm)
            SelectRelayRegion(ClassGeneralSettingsStore.RemoteRelayRegion)
            chkScpAutoUpdate.Checked = ClassGeneralSettingsStore.ScpAutoUpdate

            TxtApiUrl.Text = ClassGeneralSettingsStore.ChatApiUrl
            TxtApiKey.Text = ClassGeneralSettingsStore.ChatApiKey
            TxtApiModel.Text = ClassGeneralSettingsStore.ChatModel
            TxtApiPrompt.Text = ClassGeneralSettingsStore.ChatInitialPrompt

            Dim selected As Integer
            cmbPCAudioOutput.Items.Clear()
            cmbPCAudioOutput.Items.AddRange(ClassPCAudioOutput.GetOutputChoices(selected).Cast(Of Object)().ToArray())
            cmbPCAudioOutput.SelectedIndex = selected

            LblVersion.Text = "OpenShack " & ClassAppVersion.GetInstalledVersion()
            TxtMachineId.Text = ClassLicenseService.Instance.MachineId
            ShowActiveLicenses()
            ShowScpStatusAsync()
            _savedThemeSettings = ClassRemoteControlV2Theme.GetSettingsSnapshot()
            ShowThemeSettings(_savedThemeSettings)
            ClassWindowStateManager.RestoreWindowState(Me, Nothing, False)
        Finally
            _isLoadingSettings = False
        End Try
    End Sub

    Private Shared Sub SetClamped(box As NumericUpDown, value As Integer)
        box.Value = Math.Max(box.Minimum, Math.Min(box.Maximum, value))
    End Sub

    Private Sub nudRecordingTime_ValueChanged(sender As Object, e As EventArgs) Handles nudRecordingTime.ValueChanged
        _dtmRecordingTimeDraft = CInt(nudRecordingTime.Value)
    End Sub

    ''' <summary>A picked output is stored; "Default (Windows)" picked on purpose is remembered as such.</summary>
    Private Sub SavePCAudioOutput()
        If Not _pcOutputPicked Then Return
        Dim choice = TryCast(cmbPCAudioOutput.SelectedItem, ClassPCAudioOutput.PCAudioOutputChoice)
        If choice Is Nothing Then Return
        ClassPCAudioOutput.SaveChoice(choice, True)
        ClassGeneralSettingsStore.PCAudioExplicitDefault = choice.DeviceId = ""
        _pcOutputPicked = False
    End Sub

#Region "Licences"

    ''' <summary>The codes in the field, one a line or separated by spaces, commas or semicolons, e.g. CW-ABCD-EFGH-IJKL.</summary>
    Private Shared Function ParseLicenseCodes(text As String) As List(Of String)
        Return Regex.Split(If(text, ""), "[\s,;]+").
            Select(Function(c) c.Trim().ToUpperInvariant()).
            Where(Function(c) Regex.IsMatch(c, "^[A-Z0-9]+(-[A-Z0-9]+)+$")).
            Distinct().ToList()
    End Function

    Private Sub SetActivateStatus(message As String, color As Color)
        LblActivateStatus.Text = message
        LblActivateStatus.ForeColor = color
        ToolTipSettings.SetToolTip(LblActivateStatus, "")
    End Sub

    Private Sub SetActivateBusy(busy As Boolean)
        BtnActivate.Enabled = Not busy
        BtnDeactivate.Enabled = Not busy
        TxtLicenseCode.ReadOnly = busy
        UseWaitCursor = busy
    End Sub

    Private Sub OnLicenseStateChanged()
        If IsDisposed OrElse Not IsHandleCreated Then Return
        BeginInvoke(Sub()
                        If Not IsDisposed Then ShowActiveLicenses()
                    End Sub)
    End Sub

    ''' <summary>One line per licence the server confirmed; without one, why there is none.</summary>
    Private Sub ShowActiveLicenses()
        FlpActiveLicenses.Controls.Clear()
        Dim ls = ClassLicenseService.Instance
        Dim lines = ls.Licenses.Select(Function(l) l.LicenseType & "   " & l.Code &
                                           If(l.ExpiresUtc.HasValue, "   until " & l.ExpiresUtc.Value.ToLocalTime().ToString("yyyy-MM-dd"), "")).ToList()
        If lines.Count = 0 Then
            lines.Add(If(ls.LastRefreshReachedServer, "No active licence on this machine.",
                         "No active licence known: the licence server is unreachable."))
        End If
        For Each line In lines
            FlpActiveLicenses.Controls.Add(New Label With {.Text = line, .AutoSize = True, .Margin = New Padding(4)})
            FlpActiveLicenses.SetFlowBreak(FlpActiveLicenses.Controls(FlpActiveLicenses.Controls.Count - 1), True)
        Next
    End Sub

#End Region

End Class
End Namespace
