Namespace CW1
''' <summary>
''' Private QSO rooms: a fresh, unguessable room name with the PQ- prefix, which the lobby
''' directory and the presence roster keep hidden.
''' </summary>
Public Module ClassPrivateRoomHelper
    Public Function CreatePrivateRoomName() As String
        Return "PQ-" & Guid.NewGuid().ToString("N").Substring(0, 16).ToUpperInvariant()
    End Function
End Module
End Namespace
