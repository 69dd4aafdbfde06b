' Holds the link-scenario enum and the picker's scenario record, plus small helper classes that
' each carry a payload and an Owner back-reference and push that payload into the form's controls
' with one method. Callers fill the public fields, Owner above all, before calling that method,
' because each method dereferences Owner with no null check. The helpers share form state such as
' _suppressEvents, _running, the _b2b* status fields and the log and status text boxes. They write
' WinForms controls directly, so they must run on the form's UI thread.
Namespace CW1
Partial Public Class FormCwLink
    Inherits ClassRemoteControlV2FormBase

#Region ">Enums & state"

    ''' <summary>Which CW keystream source this instance is using.</summary>
    Private Enum LinkEngine
        None
        ' --- Host scenarios (this K4 seen by a remote client) ---
        HostFlex        ' local FlexClient app ↔ K4
        HostBox         ' Winkey USB ↔ K4
        ' --- Client scenarios (use a remote K4) ---
        ClientBox       ' Winkey USB ↔ remote K4
        ClientEmulator  ' K1EL emulator EXE ↔ remote K4
        ' --- Local scenarios (loopback on the laptop's own ports) ---
        LocalFlex       ' local FlexClient ↔ ourselves
        ' --- K4-as-host scenarios (local K4 served on the LAN) ---
        HostK4          ' K4 ↔ remote FlexClient
        LocalK4         ' K4 ↔ remote FlexClient, loops back onto this PC
        ' --- WinKeyer Box wireless module (OpenShackBox B2B over WiFi) ---
        BoxConfig       ' no CW keying: just push a network config to a WinKeyer Box
    End Enum

    ''' <summary>One choice in the scenario picker (a tree leaf).</summary>
    Private Structure ScenarioInfo
        Public Name As String       ' tree node label
        Public DisplayName As String ' title shown in Current Link Status (blank = use Name)
        Public Location As String  ' group header shown above the title in status (blank = none)
        Public Engine As LinkEngine
        Public Mode As CwLinkMode
        Public Description As String
        Public Availability As String
        Public BoxRole As Integer   ' B2B role this scenario drives on the WinKeyer Box (>=0)
    End Structure

#End Region

    Partial Friend NotInheritable Class K4StateUpdater
        Public IsConnected As Boolean
        Public Detail As String
        Public Owner As FormCwLink

        ''' <summary>
        ''' Only a disconnected state can add a log line, so an already-connected refresh just
        ''' recolours the label.
        ''' </summary>
        Friend Sub RefreshK4State()
            If IsConnected Then
                Owner.LblK4State.Text = String.Format("Connected to the K4 ({0}).", Detail)
                Owner.LblK4State.ForeColor = ClassRemoteControlV2Theme.LedGreenOn
                Return
            End If
            Owner.LblK4State.Text = "Not connected to the K4."
            Owner.LblK4State.ForeColor = ClassRemoteControlV2Theme.EngravedDim
            ' A lost link is logged only while the link is running and _hostRadioRecovery is
            ' Nothing; a non-null recovery object suppresses the message.
            If Owner._running AndAlso Owner._hostRadioRecovery Is Nothing Then
                Owner.AppendLog("Radio link lost — stop the CW Link, fix the K4 connection, then start again.")
            End If
        End Sub
    End Class

    Friend NotInheritable Class StationListUpdater
        Public Stations As List(Of String)
        Public Owner As FormCwLink

        ''' <summary>
        ''' Only the Stations reference is copied, so both updaters share one list, and Owner stays
        ''' Nothing until the caller sets it.
        ''' </summary>
        Public Sub New(other As StationListUpdater)
            If other IsNot Nothing Then
                Stations = other.Stations
            End If
        End Sub

        Friend Sub RefreshStations()
            ' The previous flag is saved and restored rather than reset to False, so a caller that
            ' had already suppressed events keeps that state.
            Dim wasSuppressed As Boolean = Owner._suppressEvents
            Owner._suppressEvents = True
            Owner.CmbStation.Items.Clear()
            Owner.CmbStation.Items.Add("(Auto)")
            Dim savedStation As String
            ' Stations must be non-null here; an empty list still leaves the "(Auto)" entry.
            For Each station As String In Stations
                Owner.CmbStation.Items.Add(station)
            Next
            savedStation = Owner._settings.ClientLink.RemoteStation
            ' A blank saved station, or one missing from the new list, falls back to index 0,
            ' which is "(Auto)".
            If savedStation <> "" AndAlso Owner.CmbStation.Items.Contains(savedStation) Then
                Owner.CmbStation.SelectedItem = savedStation
            Else
                Owner.CmbStation.SelectedIndex = 0
            End If
            Owner._suppressEvents = wasSuppressed
            Owner.AppendLog(String.Format("Remote station list received ({0} station(s)).", Stations.Count))
        End Sub
    End Class

    Friend NotInheritable Class BoxLineRouter
        Public Line As String
        Public Owner As FormCwLink

        Public Sub New()
        End Sub

        Friend Sub RouteLine()
            ' In the config-only scenario every box line is shown in the B2B pane, tagged Remote
            ' when it contains a peer tag.
            If Owner.CurrentScenario().Engine = LinkEngine.BoxConfig Then
                ' Once the pane passes 8000 characters it is emptied completely before the next
                ' line is added.
                If Owner.TxtB2bStatus.TextLength > 8000 Then
                    Owner.TxtB2bStatus.Clear()
                End If
                Dim isPeer As Boolean = Line.IndexOf("<B2B:PEER", StringComparison.OrdinalIgnoreCase) >= 0
                Owner.TxtB2bStatus.AppendText(If(isPeer, "Remote: ", "Local:  ") & Line.Trim() & Environment.NewLine)
                ' Only local lines that carry state= are parsed; a parsed line returns here,
                ' although no later step would run anyway.
                If Line.Contains("state=") AndAlso Line.IndexOf("<B2B:PEER", StringComparison.OrdinalIgnoreCase) < 0 Then
                    Owner.ParseB2bShow(Line)
                    Return
                End If
            ElseIf Owner._running AndAlso ModeUsesLocalBox(Owner._activeScenario.Engine) Then
                Dim trimmed As String = Line.Trim()
                If trimmed.IndexOf("state=", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso trimmed.IndexOf("<B2B:PEER", StringComparison.OrdinalIgnoreCase) < 0 AndAlso TickCount64 < Owner._peerShowUntilTick Then
                    Dim peerLine As String = RetagBoxLineAsPeer(trimmed)
                    If Owner._b2b IsNot Nothing Then
                        Owner._b2b.SendControlLineAsync(peerLine)
                        Return
                    End If
                    If Owner._client IsNot Nothing Then
                        Owner._client.SendControlLineAsync(peerLine)
                        Return
                    End If
                Else
                    ' Lines that are not relayed, including expired or peer-tagged state lines, go
                    ' to the log instead.
                    Owner.AppendLog("Local box: " & trimmed)
                End If
            End If
        End Sub
    End Class

    Friend NotInheritable Class B2bStatusAppender
        Public Text As String
        Public Owner As FormCwLink

        Public Sub New()
        End Sub

        Friend Sub AppendLine()
            Owner.TxtB2bStatus.AppendText(Text & Environment.NewLine)
        End Sub
    End Class

    Friend NotInheritable Class BoxStateUpdater
        Public IsBoxConnected As Boolean
        Public DisconnectedText As String
        Public Owner As FormCwLink

        Public Sub New()
        End Sub

        Friend Sub RefreshBoxState()
            Dim proxyState As String = Owner._winkeyProxyStateText
            ' Example: disconnected, DisconnectedText "not found", proxy text "listening" gives
            ' "OpenShack Box: not found   ·   Winkey: listening"; an empty proxy text drops the
            ' Winkey suffix.
            Owner.LblBoxState.Text = String.Format("OpenShack Box: {0}", If(IsBoxConnected, "connected", DisconnectedText)) & If(proxyState <> "", String.Format("   ·   Winkey: {0}", proxyState), "")
            Owner.LblBoxState.ForeColor = If(IsBoxConnected, ClassRemoteControlV2Theme.LedGreenOn, ClassRemoteControlV2Theme.EngravedDim)
            ' On disconnect the cached Wi-Fi, network and IP values are cleared before the hint is
            ' redrawn, so no stale address is shown.
            If Not IsBoxConnected Then
                Owner._b2bWifiState = ""
                Owner._b2bNetState = ""
                Owner._b2bBoxIp = ""
                Owner.UpdateB2bWifiHint()
            End If
        End Sub
    End Class

    Friend NotInheritable Class LogAppender
        Public Message As String
        Public Owner As FormCwLink

        Public Sub New()
        End Sub

        Friend Sub AppendToLog()
            ' Past 12000 characters only the last 8000 are kept; for example, 12500 characters
            ' become Substring(4500), leaving 8000, and then the timestamped line is added.
            If Owner.TxtLog.TextLength > 12000 Then
                Owner.TxtLog.Text = Owner.TxtLog.Text.Substring(Owner.TxtLog.TextLength - 8000)
            End If
            Owner.TxtLog.AppendText(String.Format("{0:HH:mm:ss}  {1}{2}", DateTime.Now, Message, Environment.NewLine))
        End Sub
    End Class

End Class

End Namespace
