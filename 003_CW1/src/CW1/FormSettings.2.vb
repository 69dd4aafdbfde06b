' Holds the settings dialog's save, cancel and auxiliary actions. OK and Apply both run
' SaveToSettings first and only then store the chat API fields, so a failed general save also
' leaves the chat values unsaved and keeps the dialog open. Cancel and FormClosing both restore
' the saved theme preview, and SaveToSettings refreshes that saved snapshot after a successful
' apply. Further handlers open the data folder, keep the custom-server toggle in line with whether
' its override file exists, activate or deactivate license codes one at a time, and refresh the
' callsign database in the background.
Imports System.Text
Imports System.Threading.Channels
Imports Concentus

Namespace CW1
Partial Public Class FormSettings
    Inherits ClassRemoteControlV2FormBase

    Private Sub SaveChatSettings()
        Try
            ClassGeneralSettingsStore.ChatApiUrl = TxtApiUrl.Text.Trim()
            ClassGeneralSettingsStore.ChatApiKey = TxtApiKey.Text.Trim()
            ClassGeneralSettingsStore.ChatModel = TxtApiModel.Text.Trim()
            ClassGeneralSettingsStore.ChatInitialPrompt = TxtApiPrompt.Text.Trim()
            ClassGeneralSettingsStore.Save()
        Catch
            ' Ignore failures to keep UI responsive.
        End Try
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        AcceptSettingsDialog()
    End Sub

    ''' <summary>
    ''' OK closes the dialog only if SaveToSettings returned True; on failure that function has
    ''' already shown the error, and the form stays open for correction.
    ''' </summary>
    Private Sub AcceptSettingsDialog()
        If Not SaveToSettings() Then
            Return
        End If

        SaveChatSettings()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub BtnApply_Click(sender As Object, e As EventArgs) Handles BtnApply.Click
        If SaveToSettings() Then
            SaveChatSettings()
        End If
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        CancelSettingsDialog()
    End Sub

    Private Sub CancelSettingsDialog()
        RestoreSavedThemePreview()
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>Returns the MSIX-redirected data directory, or the raw AppData path.</summary>
    Private Shared Function GetEffectiveDataDirectory() As String
        ' The AppData root is read before the Try so that it can be returned as the fallback
        ' whenever the packaged lookup fails or throws.
        Dim appDataRoot = ClassAppDataPaths.GetRoot()
        Try
            ' The buffer starts with room for 260 characters, and the Win32 call returns zero only
            ' when the process runs inside a package and the name fits in the buffer.
            Dim familyLength As UInteger = 260
            Dim familyBuilder = New System.Text.StringBuilder(260)
            If GetCurrentPackageFamilyName(familyLength, familyBuilder) = 0 Then
                Dim msixPath = System.IO.Path.Combine(
                    System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData),
                    "Packages",
                    familyBuilder.ToString(),
                    "LocalCache", "Local", "OpenShack")
                ' The packaged location is used only if it exists and already holds entries. An
                ' empty or missing redirect folder falls back to the plain AppData root.
                If System.IO.Directory.Exists(msixPath) AndAlso System.IO.Directory.GetFileSystemEntries(msixPath).Length > 0 Then
                    Return msixPath
                End If
            End If
        Catch
        End Try
        Return appDataRoot
    End Function

    Private Sub btnOpenDataPath_Click(sender As Object, e As EventArgs)
        Try
            Dim path = GetEffectiveDataDirectory()
            ' The folder is opened through the shell so that Explorer shows it. A missing folder
            ' gets a warning that includes the path rather than an exception.
            If System.IO.Directory.Exists(path) Then
                Process.Start(New System.Diagnostics.ProcessStartInfo() With {.FileName = path, .UseShellExecute = True})
            Else
                MessageBox.Show("The data directory does not exist yet." & Environment.NewLine & path, "Open Data Path", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            MessageBox.Show("Failed to open data path: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function SaveToSettings() As Boolean
        Try
            ' Save recording time only if it changed
            If _dtmRecordingTimeDraft <> _loadedDtmRecordingTime Then
                ClassGeneralSettingsStore.RecordingTimeSeconds = _dtmRecordingTimeDraft
                _loadedDtmRecordingTime = _dtmRecordingTimeDraft
            End If

            If radTxIaruHstRules.Checked <> _loadedTxIaruHstRules Then
                ClassGeneralSettingsStore.TxIaruHstRules = radTxIaruHstRules.Checked
                _loadedTxIaruHstRules = radTxIaruHstRules.Checked
            End If
            ' The custom-server flag is stored only while its toggle is visible, so a hidden
            ' toggle never overwrites the stored choice.
            If swUseCustomServers.Visible Then ClassGeneralSettingsStore.UseCustomServers = swUseCustomServers.Checked
            ' The backend profile cache is cleared after the custom-server flag may have changed,
            ' so the next profile lookup reads the current setting.
            ClassBackendProfileProvider.InvalidateCache()
            SavePCAudioOutput()
            ClassGeneralSettingsStore.CompetitionModeEnabled = swCompetitionMode.Checked
            ClassGeneralSettingsStore.CompEnableTx = chkCompTx.Checked
            ClassGeneralSettingsStore.CompEnableQualityRx = chkCompQualityRx.Checked
            ClassGeneralSettingsStore.CompEnableListening = chkCompListening.Checked
            ClassGeneralSettingsStore.CompEnableRufzXP = chkCompRufzXP.Checked
            ClassGeneralSettingsStore.CompEnablePileUp = chkCompPileUp.Checked
            ClassGeneralSettingsStore.CompEnableNewcomer = chkCompNewcomer.Checked
            ClassGeneralSettingsStore.CompMaxAttempts = Convert.ToInt32(nudCompMaxAttempts.Value)
            ClassGeneralSettingsStore.CompPileUpDurationMinutes = Convert.ToInt32(nudPileUpDuration.Value)
            ClassGeneralSettingsStore.CompPileUpSimultaneous = Convert.ToInt32(nudPileUpSimultaneous.Value)
            ClassGeneralSettingsStore.CompPileUpRepetitions = Convert.ToInt32(nudPileUpRepetitions.Value)
            ClassGeneralSettingsStore.CompPileUpBaseWpm = Convert.ToInt32(nudPileUpBaseWpm.Value)
            ClassGeneralSettingsStore.RemoteRelayRegion = GetSelectedRelayRegionCode()
            ClassGeneralSettingsStore.ScpAutoUpdate = chkScpAutoUpdate.Checked
            ' A theme that cannot be applied is turned into an IOException so that it goes through
            ' the same catch as other failures: an error box and a False result.
            If Not ClassRemoteControlV2Theme.ApplySettings(GetThemeSettingsFromControls(), True) Then
                Throw New IO.IOException("The theme profile could not be saved.")
            End If
            ' After a successful apply, the snapshot that RestoreSavedThemePreview falls back to
            ' is replaced with the current theme, so a later cancel or close does not undo this
            ' save.
            _savedThemeSettings = ClassRemoteControlV2Theme.GetSettingsSnapshot()
            ClassGeneralSettingsStore.Save()

            ' The open-form collection is copied with ToArray before the loop, so the iteration
            ' does not run over the live collection while each TX window reloads its rules.
            For Each openTxForm In Application.OpenForms.OfType(Of FormTX)().ToArray()
                openTxForm.RefreshTxRules()
            Next

            Return True
        Catch ex As Exception
            MessageBox.Show("Error saving settings: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Sub SelectRelayRegion(regionCode As String)
        ' Null is treated as empty, and the code is trimmed and upper-cased before lookup, so " eu
        ' " matches "EU". An unknown code selects the first entry, and the selection is set only
        ' if the combo actually has that many items.
        Dim normalizedCode = (If(regionCode, "")).Trim().ToUpperInvariant()
        Dim index = Array.IndexOf(_relayRegionCodes, normalizedCode)
        If index < 0 Then index = 0

        If index < cmbRelayRegion.Items.Count Then
            cmbRelayRegion.SelectedIndex = index
        End If
    End Sub

    Private Function GetSelectedRelayRegionCode() As String
        Dim index = cmbRelayRegion.SelectedIndex
        ' The combo index is mapped position by position onto _relayRegionCodes. With no
        ' selection, or an index beyond the array, the result is "EU".
        If index < 0 OrElse index >= _relayRegionCodes.Length Then
            Return "EU"
        End If

        Return _relayRegionCodes(index)
    End Function

    Private Sub BtnDefaultPrompt_Click(sender As Object, e As EventArgs) Handles BtnDefaultPrompt.Click
        TxtApiPrompt.Text = ClassAIChatService.DefaultSystemPrompt
    End Sub

    Private Sub swUseCustomServers_CheckedChanged(sender As Object, e As EventArgs)
        ' Both flags suppress this handler: one while settings are loaded into the controls, the
        ' other while the handler itself unticks the toggle below.
        If _isLoadingSettings OrElse _isUpdatingCustomServerToggle Then
            Return
        End If

        If swUseCustomServers.Checked Then
            Dim overridePath = ClassBackendProfileProvider.GetUserOverrideProfilePath()
            If Not IO.File.Exists(overridePath) Then
                lblCustomServersFileStatus.Text = $"File not found: {overridePath}"
                lblCustomServersFileStatus.Visible = True

                ' The flag is set before unticking, so the CheckedChanged event raised by that
                ' change returns at once. Finally clears the flag even if that assignment throws.
                _isUpdatingCustomServerToggle = True
                Try
                    swUseCustomServers.Checked = False
                Finally
                    _isUpdatingCustomServerToggle = False
                End Try
                Return
            End If
        End If

        UpdateCustomServersFileStatus()
    End Sub

    ''' <summary>
    ''' The status label is shown only when the toggle is visible, turned on and the override file
    ''' is missing. Every other state hides the label.
    ''' </summary>
    Private Sub UpdateCustomServersFileStatus()
        If Not swUseCustomServers.Visible Then
            lblCustomServersFileStatus.Visible = False
            Return
        End If

        If Not swUseCustomServers.Checked Then
            lblCustomServersFileStatus.Visible = False
            lblCustomServersFileStatus.Text = ""
            Return
        End If

        Dim overridePath = ClassBackendProfileProvider.GetUserOverrideProfilePath()

        If IO.File.Exists(overridePath) Then
            lblCustomServersFileStatus.Visible = False
            lblCustomServersFileStatus.Text = ""
            Return
        End If

        lblCustomServersFileStatus.Text = $"File not found: {overridePath}"
        lblCustomServersFileStatus.Visible = True
    End Sub

    ''' <summary>
    ''' Recording time counts as valid from 10 to 180 seconds inclusive, so 180 passes and 5 fails.
    ''' Any exception while reading the store also yields False.
    ''' </summary>
    Public Shared Function HasValidSettings() As Boolean
        Try
            Dim recordingTime = ClassGeneralSettingsStore.RecordingTimeSeconds
            Return recordingTime >= 10 AndAlso recordingTime <= 180
        Catch
            Return False
        End Try
    End Function

    Private Sub FormSettings_FormClosing(sender As Object, e As FormClosingEventArgs)
        RestoreSavedThemePreview()
        ' The handler is detached from the shared license service instance so that it no longer
        ' calls into this form after the form closes.
        RemoveHandler ClassLicenseService.Instance.LicenseStateChanged, AddressOf OnLicenseStateChanged
        ClassWindowStateManager.SaveWindowState(Me, Nothing)
    End Sub

    '     License codes / activate / deactivate
    ' Activate button activates the entered license codes on this machine. Deactivate
    ' releases every code entered here from this machine.
    '
    ' Successful codes are removed from the multiline field, and only failures remain there.
    Private Async Sub LicenseAction_Click(sender As Object, e As EventArgs) Handles BtnActivate.Click, BtnDeactivate.Click
        ' If no code parses out of the field, the expected format is shown and no request is sent.
        Dim licenseCodes = ParseLicenseCodes(TxtLicenseCode.Text)
        If licenseCodes.Count = 0 Then
            SetActivateStatus("Enter a license code in the format CW-XXXX-XXXX-XXXX.", Color.Firebrick)
            Return
        End If

        ' Both buttons share this handler, and a reference comparison with BtnActivate decides the
        ' mode. Only deactivation asks for confirmation.
        Dim doActivate = (CObj(sender) Is BtnActivate)
        If Not doActivate Then
            Dim licenseLabel = If(licenseCodes.Count = 1,
                $"license ""{licenseCodes(0)}""",
                $"these {licenseCodes.Count} licenses")
            If MessageBox.Show(Me, $"Deactivate {licenseLabel} on this machine?",
                "Deactivate Licenses", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return
            End If
        End If

        Dim stillActiveCodes As New List(Of String)
        Dim errorLines As New List(Of String)
        Dim actionName = If(doActivate, "Activating", "Deactivating")
        Dim successWord = If(doActivate, "Activated", "Deactivated")
        Dim firstActivatedCustomerName = ""

        SetActivateBusy(True)
        Try
            ' Codes are sent one after another, each awaited before the next, and the status line
            ' names the code in progress. Every failed code goes into stillActiveCodes along with
            ' an error line.
            For Each licenseCode In licenseCodes
                SetActivateStatus($"{actionName} {licenseCode}…", Color.Gray)

                Dim result As (Success As Boolean, Message As String, CustomerName As String)
                If doActivate Then
                    result = Await ClassLicenseService.Instance.ActivateAsync(licenseCode)
                Else
                    Dim deactivateResult = Await ClassLicenseService.Instance.DeactivateAsync(licenseCode)
                    result = (deactivateResult.Success, deactivateResult.Message, "")
                End If

                ' Each await lets the UI run, so the form may be closed or disposed in the
                ' meantime. In that case the loop stops without touching controls, and the Finally
                ' block checks IsDisposed before re-enabling.
                If IsDisposed OrElse Disposing OrElse DialogResult <> DialogResult.None Then Return

                If result.Success Then
                    If doActivate AndAlso String.IsNullOrWhiteSpace(firstActivatedCustomerName) Then
                        firstActivatedCustomerName = result.CustomerName
                    End If
                Else
                    stillActiveCodes.Add(licenseCode)
                    errorLines.Add($"{licenseCode}: {If(String.IsNullOrWhiteSpace(result.Message), "Request failed.", result.Message)}")
                End If
            Next

            ' Only the codes that failed are written back to the field. For example, with three
            ' codes of which one fails, the field keeps that one code and the status reads
            ' "Activated 2 of 3." followed by its error. The tooltip lists every error.
            TxtLicenseCode.Text = String.Join(Environment.NewLine, stillActiveCodes)

            Dim statusPrefix = $"{successWord} {licenseCodes.Count - stillActiveCodes.Count} of {licenseCodes.Count}."
            If stillActiveCodes.Count > 0 Then
                SetActivateStatus($"{statusPrefix} {errorLines(0)}", Color.Firebrick)
                ToolTipSettings.SetToolTip(LblActivateStatus, String.Join(Environment.NewLine, errorLines))
            Else
                Dim successMessage = statusPrefix
                ' A single successful activation shows the customer name returned by the service
                ' instead of the count.
                If doActivate AndAlso licenseCodes.Count = 1 Then
                    successMessage = $"Activated: {firstActivatedCustomerName}"
                End If
                SetActivateStatus(successMessage, Color.FromArgb(56, 142, 60))
            End If
        Finally
            If Not IsDisposed Then SetActivateBusy(False)
        End Try
    End Sub

    '     SCP update controls
    ' The card gives the user a way to refresh the master callsign database by
    ' downloading the current full database from supercheckpartial.com on demand.
    Private Async Sub ShowScpStatusAsync(Optional resultMessage As String = "", Optional failed As Boolean = False)
        Dim activeStatus As String
        Try
            ' DescribeActive runs on the thread pool so the UI stays responsive. The code after
            ' the await resumes on the UI thread, and any exception becomes the status text.
            activeStatus = Await Task.Run(Function() ClassMasterScpList.DescribeActive())
        Catch ex As Exception
            activeStatus = "Callsign list unavailable: " & ex.Message
        End Try
        If IsDisposed Then Return
        ' The optional result message from a download is shown on a second line below the
        ' description of the active list. A failure turns the text red.
        lblScpStatusHint.Text = If(String.IsNullOrEmpty(resultMessage), activeStatus,
            activeStatus & Environment.NewLine & resultMessage)
        lblScpStatusHint.ForeColor = If(failed,
            Color.Firebrick,
            ClassRemoteControlV2Theme.EngravedLight)
    End Sub

    Private Async Sub btnScpUpdate_Click(sender As Object, e As EventArgs)
        ' The button is disabled for the whole download, so a second click cannot start another
        ' one at the same time.
        btnScpUpdate.Enabled = False
        lblScpStatusHint.ForeColor = ClassRemoteControlV2Theme.EngravedLight
        lblScpStatusHint.Text = "Downloading the current full database from supercheckpartial.com..."

        Dim result = Await ClassMasterScpList.DownloadUpdateAsync(Nothing, Nothing)

        If Me.IsDisposed Then Return
        btnScpUpdate.Enabled = True
        ' The result is passed on for display. This Async Sub is not awaited, so the status text
        ' refreshes later, once the active-list description has been built.
        ShowScpStatusAsync(result.Message, Not result.Success)
    End Sub

End Class
End Namespace
