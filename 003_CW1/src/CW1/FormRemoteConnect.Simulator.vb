Imports System.Text

Namespace CW1
Partial Public Class FormRemoteConnect

    Private _simulator As ClassSimHostController
    Private _simulatorRigctld As Process
    ''' <summary>The role, station ID and secret the window held before the simulator took it over.</summary>
    Private _beforeSimulator As (Role As Object, StationId As String, Secret As String)
    ''' <summary>The session whose demo contest menu was offered.</summary>
    Private _demoMenuSession As ClassRemoteWebRtcSession

#Region "Host simulator"

    ''' <summary>The simulator can take the host role only while no session runs.</summary>
    Public Function CanAttachHostSimulator(ByRef blocker As String) As Boolean
        If _session IsNot Nothing Then
            blocker = "Remote Station is connected — disconnect it first."
            Return False
        End If
        If _simulator IsNot Nothing Then
            blocker = "A host simulator is already attached."
            Return False
        End If
        blocker = ""
        Return True
    End Function

    Public Sub AttachHostSimulator(simulator As ClassSimHostController, profile As SimulatorHostProfile)
        _simulator = simulator
        _simulatorProfile = profile
        _beforeSimulator = (cmbInstanceRole.SelectedItem, txtStationId.Text, txtSecret.Text)
        cmbInstanceRole.SelectedItem = "Host"
        txtStationId.Text = profile.StationId
        txtSecret.Text = profile.Secret
        AddHandler simulator.VirtualBox.DataReceived, AddressOf SimulatorBox_DataReceived
        AppendLog("Host simulator attached: station " & profile.StationId & ".")
    End Sub

    Public Sub DetachHostSimulator()
        If _simulator?.VirtualBox IsNot Nothing Then RemoveHandler _simulator.VirtualBox.DataReceived, AddressOf SimulatorBox_DataReceived
        StopSimulatorRigctld()
        _simulator = Nothing
        _simulatorProfile = Nothing
        If Not IsDisposed Then
            cmbInstanceRole.SelectedItem = _beforeSimulator.Role
            txtStationId.Text = _beforeSimulator.StationId
            txtSecret.Text = _beforeSimulator.Secret
        End If
        If OpenedForHostSimulator AndAlso Not IsDisposed Then
            OpenedForHostSimulator = False
            Hide()
        End If
    End Sub

    Public Function SimulatorConnectAsync() As Task
        If _session IsNot Nothing Then Return Task.CompletedTask
        StartSimulatorRigctld()
        Return ConnectCoreAsync()
    End Function

    ''' <summary>Hamlib's rigctld on the simulated rig, as the profile's command line gives it: the host's rig link reaches the rig through it.</summary>
    Private Sub StartSimulatorRigctld()
        If _simulatorProfile Is Nothing OrElse _simulatorRigctld IsNot Nothing Then Return
        Try
            _simulatorRigctld = ClassRigctldProcessManager.StartRigctld(_simulatorProfile.RigctldCommandLine)
            AppendLog("rigctld " & _simulatorProfile.RigctldCommandLine)
        Catch ex As Exception
            AppendLog("rigctld did not start: " & ex.Message)
        End Try
    End Sub

    Private Sub StopSimulatorRigctld()
        Dim rigctld = _simulatorRigctld
        _simulatorRigctld = Nothing
        If rigctld Is Nothing Then Return
        Try
            If Not rigctld.HasExited Then rigctld.Kill()
        Catch ex As Exception
        End Try
        rigctld.Dispose()
    End Sub

    ''' <summary>
    ''' Host with the simulator: the operator's arrival, identity and departure start and end the
    ''' simulated band and its audio; his Box lines, PTT and transmit audio go to the simulator.
    ''' </summary>
    Private Sub HookSimulatorSession(session As ClassRemoteWebRtcSession)
        AddHandler session.PeerConnectionStatusChanged,
            Sub(state)
                If state = "connected" Then
                    BeginInvokeSafe(Sub()
                                        _simulator?.OnPeerConnected()
                                        _simulator?.StartAudioPump()
                                    End Sub)
                ElseIf state = "disconnected" OrElse state = "failed" Then
                    BeginInvokeSafe(Sub() SimulatorPeerGone("connection " & state))
                End If
            End Sub
        AddHandler session.PeerIdentityReceived, Sub(callsign, note) BeginInvokeSafe(Sub() _simulator?.OnPeerIdentity(callsign))
        AddHandler session.PeerLeft, Sub(peer) BeginInvokeSafe(Sub() SimulatorPeerGone("peer left"))
        AddHandler session.ScopeSweepChannelOpened, Sub() _simulator?.OnScopeChannelOpen()
        AddHandler session.DL2CCDataReceived, Sub(data) _simulator?.VirtualBox?.Write(data)
        AddHandler session.InboundAudioReceived, Sub(pcm, count, rate, channels) _simulator?.PushOperatorTxAudio(pcm, count, rate, channels)
        AddHandler session.RigProxyDataReceived,
            Sub(data)
                For Each line In Encoding.ASCII.GetString(data).Split({ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
                    Dim pttOn As Boolean
                    If ClassRigctldCommandHub.TryParsePttSetState(line, pttOn) Then _simulator?.OnOperatorPtt(pttOn)
                Next
            End Sub
    End Sub

    Private Sub SimulatorPeerGone(reason As String)
        _simulator?.StopAudioPump()
        _simulator?.OnPeerGone(reason)
    End Sub

    ''' <summary>The virtual Box's answers go to the operator's Box link.</summary>
    Private Sub SimulatorBox_DataReceived(data As Byte())
        _session?.SendDl2ccData(data)
    End Sub

    Public Sub SimulatorDisconnect()
        BeginInvokeSafe(AddressOf DisconnectCore)
    End Sub

    Public Sub SimulatorLog(text As String)
        AppendLog("[sim] " & text)
    End Sub

    ''' <summary>A 20 ms frame of 48 kHz PCM from the simulated band, for the operator.</summary>
    Public Sub SimulatorSendAudioFrame(pcm As Byte(), rtpUnits As UInteger)
        _session?.SendAudioFrame(pcm, 48000, SimulatorAudioChannels())
    End Sub

    Public Function SimulatorAudioChannels() As Integer
        Return 1
    End Function

    Public Sub SimulatorSendScopeSweepData(data As Byte())
        _session?.SendScopeSweepData(data)
    End Sub

    ''' <summary>
    ''' Operator at a demo station: the station's contest menu, once a session, lets him pick the
    ''' contest it hosts; a pick goes to the station's Box as its contest command.
    ''' </summary>
    Private Sub OfferDemoContest(data As Byte())
        Dim menu = ClassScopeSweepFrame.UnpackDemoMenu(data)
        Dim session = _session
        If Not menu.HasValue OrElse session Is Nothing OrElse _demoMenuSession Is session Then Return
        _demoMenuSession = session
        Dim picker As New FormRemoteDemoContest(txtStationId.Text, menu.Value.contestId,
            menu.Value.contests.Select(Function(c) (c.Id, c.Name, c.Hint)).ToList())
        AddHandler picker.FormClosed,
            Sub()
                If picker.DialogResult = DialogResult.OK AndAlso picker.SelectedContestId <> menu.Value.contestId Then
                    session.SendDl2ccData(Encoding.ASCII.GetBytes("SIM:CONTEST:" & picker.SelectedContestId & vbLf))
                End If
            End Sub
        picker.Show(Me)
    End Sub

#End Region

End Class
End Namespace
