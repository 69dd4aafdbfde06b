Imports NAudio.CoreAudioApi

Namespace CW1
''' <summary>
''' The PC audio output that the players use: the device chosen in Settings → Advanced, else the
''' Windows default. Where the Windows audio endpoints cannot be read (no Core Audio), there is no
''' render device and the players fall back to the WinMM wave-out.
''' </summary>
Public NotInheritable Class ClassPCAudioOutput

    ''' <summary>One entry of an output picker; DeviceId "" is the Windows default.</summary>
    Public NotInheritable Class PCAudioOutputChoice
        Public ReadOnly Property DeviceId As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property IsOffline As Boolean

        Public Sub New(deviceId As String, name As String, isOffline As Boolean)
            Me.DeviceId = deviceId
            Me.Name = name
            Me.IsOffline = isOffline
        End Sub

        Public Overrides Function ToString() As String
            Return If(IsOffline, Name & " (not connected)", Name)
        End Function
    End Class

    Private Sub New()
    End Sub

    ''' <summary>The chosen render device, the default one when the choice is absent, or Nothing.</summary>
    Public Shared Function GetRenderDevice() As MMDevice
        Try
            Using devices As New MMDeviceEnumerator()
                Dim id = ClassGeneralSettingsStore.PCAudioOutputDeviceId
                If Not String.IsNullOrEmpty(id) Then
                    Dim chosen = devices.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).
                        FirstOrDefault(Function(d) String.Equals(d.ID, id, StringComparison.OrdinalIgnoreCase))
                    If chosen IsNot Nothing Then Return chosen
                End If
                Return devices.GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>The Windows default, the active outputs, and the stored one if it is not connected;
    ''' selected is the index of the stored choice.</summary>
    Public Shared Function GetOutputChoices(ByRef selected As Integer) As List(Of PCAudioOutputChoice)
        Dim choices As New List(Of PCAudioOutputChoice) From {New PCAudioOutputChoice("", "Default (Windows)", False)}
        Try
            Using devices As New MMDeviceEnumerator()
                For Each device In devices.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
                    choices.Add(New PCAudioOutputChoice(device.ID, device.FriendlyName, False))
                Next
            End Using
        Catch
        End Try
        Dim storedId = If(ClassGeneralSettingsStore.PCAudioOutputDeviceId, "")
        selected = choices.FindIndex(Function(c) String.Equals(c.DeviceId, storedId, StringComparison.OrdinalIgnoreCase))
        If selected < 0 Then
            Dim storedName = ClassGeneralSettingsStore.PCAudioOutputDeviceName
            choices.Add(New PCAudioOutputChoice(storedId, If(String.IsNullOrEmpty(storedName), storedId, storedName), True))
            selected = choices.Count - 1
        End If
        Return choices
    End Function

    ''' <summary>Stores a picked output; the entry of a device that is not connected is stored only when saveOffline is set.</summary>
    Public Shared Sub SaveChoice(choice As PCAudioOutputChoice, saveOffline As Boolean)
        If choice Is Nothing OrElse (choice.IsOffline AndAlso Not saveOffline) Then Return
        ClassGeneralSettingsStore.PCAudioOutputDeviceId = choice.DeviceId
        ClassGeneralSettingsStore.PCAudioOutputDeviceName = If(choice.DeviceId = "", "", choice.Name)
    End Sub
End Class
End Namespace
