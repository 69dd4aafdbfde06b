Namespace CW1
''' <summary>
''' The host's own aux-device windows: their commands go straight to the station's aux-device
''' hub instead of over a remote session.
''' </summary>
Public Class ClassAuxDevHostCommandSink
    Implements IAuxDevCommandSink

    Private ReadOnly _send As Func(Of String, Task)

    ''' <param name="send">The hub's command entry (ClassRemoteAuxDeviceHub.SendCommandAsync).</param>
    Public Sub New(send As Func(Of String, Task))
        _send = send
    End Sub

    Public Function SendAuxDevAsync(payload As String) As Task Implements IAuxDevCommandSink.SendAuxDevAsync
        Return _send(payload)
    End Function
End Class
End Namespace
