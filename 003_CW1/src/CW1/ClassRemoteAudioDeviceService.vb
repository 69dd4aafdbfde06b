Imports NAudio.CoreAudioApi

Namespace CW1
''' <summary>
''' Finds the Windows audio endpoints that the settings name by id and name. Where the endpoints
''' cannot be read (no Core Audio), no device is found.
''' </summary>
Public Class ClassRemoteAudioDeviceService

    ''' <summary>The device with this id, else the one with this name; Nothing when neither is given or found.</summary>
    Public Shared Function FindDevice(devices As IEnumerable(Of ClassRemoteAudioDevice), id As String, name As String) As ClassRemoteAudioDevice
        Dim list = devices.ToList()
        If Not String.IsNullOrEmpty(id) Then
            Dim byId = list.FirstOrDefault(Function(d) String.Equals(d.Id, id, StringComparison.OrdinalIgnoreCase))
            If byId IsNot Nothing Then Return byId
        End If
        If String.IsNullOrWhiteSpace(name) Then Return Nothing
        Return list.FirstOrDefault(Function(d) String.Equals(d.Name, name.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The active endpoint of this direction with this id, or Nothing.</summary>
    Public Function GetDevice(flow As DataFlow, id As String) As MMDevice
        Return ResolveDevice(flow, id, Nothing)
    End Function

    ''' <summary>The active endpoint of this direction with this id, else with this name, or Nothing.</summary>
    Public Function ResolveDevice(flow As DataFlow, id As String, name As String) As MMDevice
        Try
            Using devices As New MMDeviceEnumerator()
                Dim active = devices.EnumerateAudioEndPoints(flow, DeviceState.Active).ToList()
                Dim found = FindDevice(active.Select(Function(d) New ClassRemoteAudioDevice(d.ID, d.FriendlyName, flow)), id, name)
                Return If(found Is Nothing, Nothing, active.First(Function(d) d.ID = found.Id))
            End Using
        Catch
            Return Nothing
        End Try
    End Function
End Class
End Namespace
