Namespace CW1
''' <summary>
''' One STUN or TURN server of a remote session, as the backend profile names it
''' ("stun:host:port", "turn:user:secret@host:port?transport=udp").
''' </summary>
Public Class ClassRemoteIceServer
    Public Property Url As String = ""
    Public Property Username As String = ""
    Public Property Credential As String = ""

    ''' <summary>Reads one profile entry; user and secret may stand before an '@'.</summary>
    Public Shared Function Parse(entry As String) As ClassRemoteIceServer
        Dim text = If(entry, "").Trim()
        Dim colon = text.IndexOf(":"c)
        Dim at = text.LastIndexOf("@"c)
        If colon < 0 OrElse at < colon Then Return New ClassRemoteIceServer With {.Url = text}
        Dim creds = text.Substring(colon + 1, at - colon - 1)
        Dim sep = creds.IndexOf(":"c)
        Return New ClassRemoteIceServer With {
            .Url = text.Substring(0, colon + 1) & text.Substring(at + 1),
            .Username = If(sep < 0, creds, creds.Substring(0, sep)),
            .Credential = If(sep < 0, "", creds.Substring(sep + 1))}
    End Function
End Class
End Namespace
