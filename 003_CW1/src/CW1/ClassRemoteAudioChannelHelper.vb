Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' Station ids, secrets and the realtime channel names of a Remote Station. A channel name
''' carries the station id and a hash of the station's secret, so only those who know the secret
''' find the channel; logs keep the station id and lose the hash.
''' </summary>
Public Class ClassRemoteAudioChannelHelper
    Private Const SecretAlphabet As String = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz23456789"
    Private Shared ReadOnly ChannelHash As New Regex("(presence:[^:\s]+:)[0-9a-f]{16}", RegexOptions.Compiled)

    ''' <summary>Callsign characters: letters, digits, "/" and "-".</summary>
    Public Shared Function IsValidStationIdChar(c As Char) As Boolean
        Return (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse Char.IsDigit(c) OrElse c = "/"c OrElse c = "-"c
    End Function

    ''' <summary>The station id in capitals, without the characters a station id cannot hold.</summary>
    Public Shared Function SanitizeStationId(text As String) As String
        Return New String(If(text, "").Trim().ToUpperInvariant().Where(AddressOf IsValidStationIdChar).ToArray())
    End Function

    ''' <summary>A random secret of length letters and digits (no look-alikes such as O and 0).</summary>
    Public Function GenerateSecret(length As Integer) As String
        Return New String(RandomBytes(length).Select(Function(b) SecretAlphabet(b Mod SecretAlphabet.Length)).ToArray())
    End Function

    ''' <summary>The presence channel of a station: presence:STATIONID:first 16 hex digits of SHA-256(STATIONID:secret).</summary>
    Public Function BuildPresenceChannelName(stationId As String, secret As String) As String
        Dim id = SanitizeStationId(stationId)
        Using sha As SHA256 = SHA256.Create()
            Dim hash = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(id & ":" & If(secret, "").Trim()))
            Return "presence:" & id & ":" & BitConverter.ToString(hash, 0, 8).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>The line with the secret hash of every channel name replaced; the same string when there is none.</summary>
    Public Shared Function RedactChannelNames(line As String) As String
        If String.IsNullOrEmpty(line) OrElse Not ChannelHash.IsMatch(line) Then Return line
        Return ChannelHash.Replace(line, "$1<redacted>")
    End Function
End Class
End Namespace
