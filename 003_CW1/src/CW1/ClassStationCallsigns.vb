Imports System.IO
Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' Single source of truth for the operator ("own") callsigns the app uses to recognise
''' traffic it should answer, filter, or watch for. The operator's station identity comes
''' from the Remote Station settings. Centralising it here keeps every call site reading
''' the same identity instead of re-parsing the settings at each point of use.
''' </summary>
Public NotInheritable Class ClassStationCallsigns
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The set of own BASE callsigns, taken from the Remote Station operator identity.
    ''' </summary>
    Public Shared Function LoadOwnBaseCalls() As HashSet(Of String)
        ' Ordinal comparison is case-sensitive. Values added here are extracted from upper-cased
        ' text, so lookups should be upper-case too.
        Dim result As New HashSet(Of String)(StringComparer.Ordinal)
        AddCall(result, "Remote Station operator", AddressOf ReadRemoteOperatorCallsign)
        Return result
    End Function

    Private Shared Sub AddCall(ByVal target As HashSet(Of String), ByVal source As String, ByVal read As Func(Of String))
        ' Any failure, such as malformed JSON or an unreadable file, is swallowed. The set is then
        ' left empty rather than an exception reaching the caller.
        Try
            Dim base = CallsignFromStationId(read.Invoke())
            If base IsNot Nothing Then target.Add(base)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Reduces one station-identity setting (e.g. "Call1 - " followed by a callsign)
    ''' to its bare callsign body; returns Nothing if it isn't a valid station id.</summary>
    Friend Shared Function CallsignFromStationId(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        Dim text = value.Trim().ToUpperInvariant()
        ' The whole string is tried first, then each piece split on - _ . or space. The first
        ' piece that yields a body wins.
        Dim whole = ClassCwMorseCode.ExtractCallsignBody(text)
        If whole IsNot Nothing Then Return whole
        For Each part In text.Split(New Char() {"-"c, "_"c, "."c, " "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim body = ClassCwMorseCode.ExtractCallsignBody(part)
            If body IsNot Nothing Then Return body
        Next
        Return Nothing
    End Function

    ''' <summary>OperatorCallsign from the Remote Station settings JSON ("" if absent).</summary>
    Private Shared Function ReadRemoteOperatorCallsign() As String
        Dim path = ClassRemoteConnectSettingsStore.FilePath
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return ""
        ' The key match ignores case. A missing key gives "" and so no callsign.
        Dim token = JObject.Parse(File.ReadAllText(path)).GetValue("OperatorCallsign", StringComparison.OrdinalIgnoreCase)
        Return If(token Is Nothing, "", token.ToString())
    End Function

End Class
End Namespace
