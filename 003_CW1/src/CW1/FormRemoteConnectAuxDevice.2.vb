Namespace CW1
Partial Public Class FormRemoteConnectAuxDevice
    Inherits ClassRemoteControlV2FormBase

#Region "Scope: Private -----------------------------------------------------------------"

#Region "Enums"

    ''' <summary>Which kind of BAND device is displayed in the Band panel.</summary>
    Private Enum BandDeviceType
        None
        Ultrabeam
        Juma
        Elecraft
        ElecraftTuner
        Spe
    End Enum

    ''' <summary>Who drives the Band panel frequency link.</summary>
    Private Enum BandTrackMode
        Device
        Remote
    End Enum

#End Region

#Region "Amp & Tuner Command Senders"

    ''' <summary>
    ''' Send a command to the remote amplifier (if any).
    ''' </summary>
    Private Async Sub SendAmpCommand(cmd As String)
        ' Without a session the command is dropped, not queued.
        If _session Is Nothing Then Exit Sub
        ' Async Sub gives callers nothing to await, so an exception escaping here would surface on
        ' the UI synchronization context; send failures are swallowed instead.
        Try
            ' With _slotNr 2 and cmd "ON" this sends "AMP_2:CMD:ON"; tuner and antenna use TUNER_
            ' and ANT_ prefixes.
            Await _session.SendAuxDevAsync($"AMP_{_slotNr}:CMD:{cmd}")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Send a command to the remote tuner (if any).
    ''' </summary>
    Private Async Sub SendTunerCommand(cmd As String)
        If _session Is Nothing Then Exit Sub
        Try
            Await _session.SendAuxDevAsync($"TUNER_{_slotNr}:CMD:{cmd}")
        Catch
        End Try
    End Sub


#End Region

#Region "SendAntennaCommand"

    ''' <summary>
    ''' Send a command to the remote Antenna.
    ''' </summary>
    Private Async Sub SendAntennaCommand(cmd As String)
        If _session Is Nothing Then Exit Sub
        Try
            Await _session.SendAuxDevAsync($"ANT_{_slotNr}:CMD:{cmd}")
        Catch
        End Try
    End Sub

#End Region

#End Region

End Class
End Namespace
