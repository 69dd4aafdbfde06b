' Describes one audio endpoint by id, name and data direction, and builds offline placeholders
' whose display text marks them as not connected; ToString returns that display text.
Imports NAudio.CoreAudioApi

Namespace CW1
Public Class ClassRemoteAudioDevice
    Public ReadOnly Property Id As String
    Public ReadOnly Property Name As String
    Public ReadOnly Property DisplayName As String
    Public ReadOnly Property Flow As DataFlow
    Public ReadOnly Property IsOffline As Boolean

    Public Sub New(id As String, displayName As String, flow As DataFlow)
        _Id = If(id, "")
        _Name = If(displayName, "")
        ' Reads the Name just set, so the display text equals the name, and is empty when
        ' displayName was Nothing.
        _DisplayName = Me.Name
        _Flow = flow
        _IsOffline = False
    End Sub

    Private Sub New(id As String, name As String, displayName As String, flow As DataFlow, isOffline As Boolean)
        _Id = If(id, "")
        _Name = If(name, "")
        _DisplayName = If(displayName, "")
        _Flow = flow
        _IsOffline = isOffline
    End Sub

    Public Shared Function CreatePlaceholder(id As String, name As String, flow As DataFlow) As ClassRemoteAudioDevice
        Dim cleanName As String = If(name, "").Trim()
        ' A blank or whitespace-only name falls back to generic text; for example " Mic " becomes
        ' "Mic (not connected)".
        Dim display As String = If(cleanName.Length > 0,
            $"{cleanName} (not connected)",
            "Configured device (not connected)")
        Return New ClassRemoteAudioDevice(id, cleanName, display, flow, isOffline:=True)
    End Function

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class
End Namespace
