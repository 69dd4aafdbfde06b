Imports CW1
Namespace CW1
''' <summary>Hosts a roster of remote stations and the extra station currently operating.</summary>
Public Class ClassRemoteStationRoster
    ''' <summary>Host peer id, if known.</summary>
    Public Property HostId As String = ""
    ''' <summary>Current host station status.</summary>
    Public Property Status As RemoteStationStatus = RemoteStationStatus.Offline
    ''' <summary>Current host station call sign.</summary>
    Public Property StationId As String
    ''' <summary>Host-owned station note shared over the data channel.</summary>
    Public Property HostNote As String
    ''' <summary>Host-owned listening URL currently monitored by the station.</summary>
    Public Property ListenUrl As String
    ''' <summary>Optional remote station currently operating through the host station.</summary>
    Public Property Operating As ClassRemoteStationPresence
    ''' <summary>True when the host station is configured as receive-only.</summary>
    Public Property OperatorRxOnly As Boolean = False
    ''' <summary>Remote station presences currently connected to this host.</summary>
    Public Property Online As New List(Of ClassRemoteStationPresence)()
End Class
''' <summary>Creates stateless TURN REST credentials without sharing the TURN secret with remotes.</summary>
Public Class ClassRemoteTurnCredentialFactory
    ''' <summary>Creates a TURN username that binds the requesting peer id to an expiry timestamp.</summary>
    Public Function CreateTurnUsername(peerId As String, validForSeconds As Integer) As String
        Dim p As String = (If(peerId, "")).Trim()
        ' A blank peer id becomes a random 32-character hex GUID, so the username never ends in a
        ' bare colon.
        If String.IsNullOrWhiteSpace(p) Then p = Guid.NewGuid().ToString("N")
        ' Any value below 60, including zero or negative, becomes 3600 rather than 60, so a
        ' too-short request gets a full hour.
        If validForSeconds < 60 Then validForSeconds = 3600
        Dim expiry As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds() + validForSeconds
        ' The expiry must come before the colon for the TURN server to check it. For example, now
        ' 1000 and 3600 seconds with peer "abc" gives "4600:abc".
        Return expiry.ToString() & ":" & p
    End Function

    ''' <summary>Creates the coturn-compatible credential by applying HMAC-SHA1 to the TURN username.</summary>
    Public Function CreateTurnCredential(turnUsername As String, staticAuthSecret As String) As String
        ' Empty input yields an empty credential rather than an exception.
        If String.IsNullOrWhiteSpace(turnUsername) Then Return ""
        If String.IsNullOrWhiteSpace(staticAuthSecret) Then Return ""
        Dim keybytes() As Byte = System.Text.Encoding.UTF8.GetBytes(staticAuthSecret)
        Dim unamebytes() As Byte = System.Text.Encoding.UTF8.GetBytes(turnUsername)
        Using hmac As New System.Security.Cryptography.HMACSHA1(keybytes)
            ' The 20-byte SHA-1 digest encodes to 28 Base64 characters. The server recomputes it
            ' from the username and the same secret.
            Return Convert.ToBase64String(hmac.ComputeHash(unamebytes))
        End Using
    End Function
End Class
End Namespace
