' Covers several jobs of the main form: starting the CW link window's auto-start, checking a
' notification server for app, firmware and news banners, the "find my box" button, and refreshing
' hardware, licence and feature state after the settings dialogs close. Each refresh path follows
' the same order. It checks hardware connectivity off the UI thread, then refreshes licences using
' the device MAC only when connected, then applies the feature state with that same connection
' result. Failures in auto-start and in the server check are swallowed, so neither can surface an
' error to the user.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq
Imports OpenShack.Resources
Imports SIPSorceryMedia.Abstractions
Imports System.Drawing.Text
Imports System.Net.Http
Imports System.Threading


Namespace CW1
Partial Public Class FormMain
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Closes the splash, opens the CW link form, and starts its auto-start once the form has had a
    ''' chance to settle; any exception is discarded.
    ''' </summary>
    Private Async Function StartCwLinkAutoStartAsync() As Task
        Try
            FormSplash.CloseSplash()
            OpenFormCwLink()
            ' Yields once so the auto-start call runs as a later continuation rather than inside
            ' the open call.
            Await Task.Yield()
            ' The form field may be empty or already closed by the time the continuation runs, so
            ' auto-start is skipped in those cases.
            If formCwLink IsNot Nothing AndAlso Not formCwLink.IsDisposed Then
                formCwLink.BeginAutoStart()
            End If
        Catch ex As Exception
        End Try
    End Function

#Region "Updates"

    ''' <summary>
    ''' Asynchronously checks three independent server-provided channels:
    ''' 1. Software updates — compares app_version against installed version.
    ''' 2. Firmware — compares the device firmware build date against firmware_min_date.
    ''' 3. Notifications — displays active no-expiry and unexpired news events
    '''    as banners; dismissed IDs are respected.
    ''' Errors are silently ignored.
    ''' </summary>
    Private Async Sub CheckForUpdatesAsync()
        ' One GET with a 10-second timeout; a non-success status returns before parsing, so none
        ' of the three channels produce a banner.
        Try
            Dim json As String
            Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)}
                client.DefaultRequestHeaders.Add("apikey", NotifyAnonKey)
                Using response As HttpResponseMessage = Await client.GetAsync(String.Format("{0}/functions/v1/check-version", NotifyServerUrl))
                    If Not response.IsSuccessStatusCode Then
                        Return
                    End If
                    json = Await response.Content.ReadAsStringAsync()
                End Using
            End Using
            Dim data As JObject = JObject.Parse(json)
            ' Missing keys become empty strings, and each check below treats empty as "skip this
            ' channel".
            Dim latestVersion As String = If(data("app_version") IsNot Nothing, CStr(data("app_version")), "")
            Dim downloadUrl As String = If(data("download_url") IsNot Nothing, CStr(data("download_url")), "")
            Dim releaseNotes As String = If(data("release_notes") IsNot Nothing, CStr(data("release_notes")), "")
            If Not String.IsNullOrWhiteSpace(latestVersion) Then
                Dim latest As Version = Nothing
                Dim installed As Version = Nothing
                If Not Version.TryParse(ClassAppVersion.GetInstalledVersion(), installed) Then
                    installed = New Version(1, 0, 0, 0)
                End If
                If Version.TryParse(latestVersion, latest) AndAlso latest > installed Then
                    ' The button label is left empty when no download URL is given.
                    ShowNotification(String.Format("New version {0} available  (you have {1})", latestVersion, installed.ToString(3)), Color.FromArgb(21, 101, 192), Color.FromArgb(227, 242, 253), If(Not String.IsNullOrWhiteSpace(downloadUrl), "Download", ""), downloadUrl, releaseNotes, "", False, "", Nothing)
                End If
            End If

            Dim firmwareMinDate As String = If(data("firmware_min_date") IsNot Nothing, CStr(data("firmware_min_date")), "")
            Dim firmwareUpdateUrl As String = If(data("firmware_update_url") IsNot Nothing, CStr(data("firmware_update_url")), "")
            Dim firmwareDate As DateTime? = ClassHardware.Instance.FirmwareBuildDate
            Dim minimumFirmwareDate As DateTime
            ' All four conditions must hold: an unknown device build date or an unparseable
            ' minimum date suppresses the banner, as does a build date on or after the minimum.
            If Not String.IsNullOrWhiteSpace(firmwareMinDate) AndAlso firmwareDate.HasValue AndAlso ClassFirmwareDateParser.TryParseMinimumFirmwareBuildDate(firmwareMinDate, minimumFirmwareDate) AndAlso firmwareDate.Value < minimumFirmwareDate Then
                ShowNotification("Device firmware update available.", Color.FromArgb(230, 81, 0), Color.FromArgb(255, 243, 224), If(Not String.IsNullOrWhiteSpace(firmwareUpdateUrl), "Update firmware", ""), firmwareUpdateUrl, "", "", True, "", Nothing)
            End If

            ' The full list is stored before any filtering, so _allNewsItems still holds dismissed
            ' and expired items.
            Dim newsItems As List(Of JObject) = If(data("news") IsNot Nothing, data("news").ToObject(Of List(Of JObject))(), Nothing)
            If newsItems IsNot Nothing AndAlso newsItems.Count > 0 Then
                _allNewsItems = newsItems
                EnsureWhatsNewButton()
                For Each item As JObject In newsItems
                    Dim newsId As String = If(item("id") IsNot Nothing, CStr(item("id")), "")
                    ' Items without an id cannot match a dismissed id, so they are shown whenever
                    ' they are unexpired.
                    If String.IsNullOrWhiteSpace(newsId) OrElse Not _dismissedNewsIds.Contains(newsId) Then
                        Dim expiresAt As DateTime
                        ' A missing or unparseable expires_at counts as no expiry; the comparison
                        ' is in UTC and uses >=, so an item expiring at this exact moment still
                        ' shows.
                        If item("expires_at") Is Nothing OrElse Not DateTime.TryParse(CStr(item("expires_at")), expiresAt) OrElse expiresAt.ToUniversalTime() >= DateTime.UtcNow Then
                            Dim title As String = If(item("title") IsNot Nothing, CStr(item("title")), "")
                            Dim body As String = If(item("body") IsNot Nothing, CStr(item("body")), "")
                            ' Formats the banner as "title — body" when there is a body, otherwise
                            ' just the title; the body is also passed separately as detail text.
                            Dim message As String = If(Not String.IsNullOrWhiteSpace(body), String.Format("{0}  —  {1}", title, body), title)
                            ShowNotification(message, Color.FromArgb(0, 105, 92), Color.FromArgb(224, 247, 250), "", "", If(Not String.IsNullOrWhiteSpace(body), body, ""), newsId, False, "", Nothing)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Debug / Lab access"

    ''' <summary>
    ''' Disabling the button while the search runs blocks repeat clicks, and the guard above ignores
    ''' clicks on an already disabled button. Any exception from the search is reported as NotFound.
    ''' </summary>
    Private Async Sub HardwareStripFind_Click(sender As Object, e As EventArgs)
        Dim findButton As Button = TryCast(sender, Button)
        If findButton Is Nothing OrElse Not findButton.Enabled Then
            Return
        End If
        findButton.Enabled = False
        findButton.Text = "LOOKING…"
        Dim outcome As FormWelcome.BoxFindOutcome
        Try
            outcome = Await FindBoxOnRequestAsync()
        Catch ex As Exception
            outcome = FormWelcome.BoxFindOutcome.NotFound
        End Try
        ' The form may have been closed during the await, so no UI is touched in that case.
        If Not IsDisposed Then
            If Not findButton.IsDisposed Then
                findButton.Text = "FIND MY BOX"
                findButton.Enabled = True
            End If
            Select Case outcome
                Case FormWelcome.BoxFindOutcome.NotFound
                    ClassThemedMessageBox.Show(Me, FormWelcome.OutcomeText(outcome), "OpenShack Box", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Both "found but not matching settings" outcomes offer to open the settings
                ' dialog; any other outcome shows no message.
                Case FormWelcome.BoxFindOutcome.FoundOnDifferentPort, FormWelcome.BoxFindOutcome.FoundNotConfigured
                    If ClassThemedMessageBox.Show(Me, FormWelcome.OutcomeText(outcome) & vbCrLf & vbCrLf & "Open OpenShack Box Settings now?", "OpenShack Box", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        OpenFormHardwareSettings()
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs after the hardware settings form closes. Connectivity is re-queried because the
    ''' settings may have changed the port, and the licence refresh uses the MAC only when a device
    ''' is connected.
    ''' </summary>
    Private Async Sub HardwareSettingsForm_Closed(sender As Object, e As FormClosedEventArgs)
        Dim connected As Boolean = Await Task.Run(Of Boolean)(AddressOf QueryHardwareConnected)
        Dim deviceMac As String = If(connected, ClassHardware.Instance.ConnectedDeviceMAC, Nothing)
        Await ClassLicenseService.Instance.RefreshLicensesAsync(deviceMac)
        ApplyFeatureState(connected)
        ' The flag is cleared before showing the card, so a deferred welcome card is shown at most
        ' once per deferral.
        If _welcomeCardDeferredForBoxPort Then
            _welcomeCardDeferredForBoxPort = False
            If Not IsDisposed Then
                ShowFreeWelcomeCardIfDue()
            End If
        End If
    End Sub

#End Region

#Region "Toolstrip Menu Goes Here"

    Private Async Sub SettingsToolStripMenuItem1_Click(sender As Object, e As EventArgs)
        ' Snapshot taken before the dialog opens, so home tiles are rebuilt only when the
        ' competition mode setting actually flipped.
        Dim wasCompetitionModeEnabled As Boolean = IsCompetitionModeEnabled()
        Using settingsForm As New FormSettings()
            ' Cancelling the dialog skips the hardware, licence and feature refresh entirely.
            If settingsForm.ShowDialog(Me) = DialogResult.OK Then
                Dim connected As Boolean = Await Task.Run(Of Boolean)(AddressOf QueryHardwareConnectedAfterSettings)
                Dim deviceMac As String = If(connected, ClassHardware.Instance.ConnectedDeviceMAC, Nothing)
                Await ClassLicenseService.Instance.RefreshLicensesAsync(deviceMac)
                If IsCompetitionModeEnabled() <> wasCompetitionModeEnabled Then
                    BuildHomeTiles()
                End If
                ApplyFeatureState(connected)
            End If
        End Using
    End Sub

#End Region

End Class
End Namespace
