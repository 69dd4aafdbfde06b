Namespace CW1
Partial Public Class FormRemoteConnect

    Private _simulator As ClassSimHostController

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
        cmbInstanceRole.SelectedItem = "Host"
        txtStationId.Text = profile.StationId
        txtSecret.Text = profile.Secret
        AppendLog("Host simulator attached: station " & profile.StationId & ".")
    End Sub

    Public Sub DetachHostSimulator()
        _simulator = Nothing
        _simulatorProfile = Nothing
        If OpenedForHostSimulator AndAlso Not IsDisposed Then
            OpenedForHostSimulator = False
            Hide()
        End If
    End Sub

    Public Function SimulatorConnectAsync() As Task
        Return If(_session Is Nothing, ConnectCoreAsync(), Task.CompletedTask)
    End Function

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

#End Region

End Class
End Namespace
