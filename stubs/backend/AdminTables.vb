' Stand-in for the backend's database behind the Admin window's REST calls (/rest/v1/<table>):
' every table's rows kept in memory while the stand-in runs. The query's column=eq.value terms
' pick the rows (select, order and limit are not applied); GET lists them, POST inserts the body's
' row or rows (an id and created_at are given to a row that has none), PATCH merges the body's
' fields into the picked rows and DELETE removes them. Each answers with the rows it read or wrote.
Imports Newtonsoft.Json.Linq

Public Class AdminTables
    Private ReadOnly _sync As New Object
    Private ReadOnly _tables As New Dictionary(Of String, List(Of JObject))(StringComparer.Ordinal)
    Private _nextId As Long

    Public Function Handle(method As String, table As String, query As String, body As JToken) As JArray
        Dim terms = ParseFilters(query)
        SyncLock _sync
            Dim rows As List(Of JObject) = Nothing
            If Not _tables.TryGetValue(table, rows) Then
                rows = New List(Of JObject)
                _tables(table) = rows
            End If
            Dim picked = rows.Where(Function(r) terms.All(Function(f) CStr(r(f.Key)) = f.Value)).ToList()
            Select Case method
                Case "GET"
                Case "POST"
                    Dim incoming As IEnumerable(Of JObject) = If(TypeOf body Is JArray, CType(body, JArray).OfType(Of JObject)(), {TryCast(body, JObject)})
                    picked = incoming.Where(Function(r) r IsNot Nothing).Select(Function(r) CType(r.DeepClone(), JObject)).ToList()
                    For Each row In picked
                        If row("id") Is Nothing OrElse row("id").Type = JTokenType.Null Then
                            _nextId += 1
                            row("id") = _nextId
                        End If
                        If row("created_at") Is Nothing Then row("created_at") = DateTime.UtcNow.ToString("o")
                    Next
                    rows.AddRange(picked)
                Case "PATCH"
                    For Each row In picked
                        row.Merge(body, New JsonMergeSettings With {.MergeNullValueHandling = MergeNullValueHandling.Merge})
                    Next
                Case "DELETE"
                    rows.RemoveAll(Function(r) picked.Contains(r))
                Case Else
                    Throw New RoomDirectory.FunctionError(405, "method_not_allowed", "No such method: " & method)
            End Select
            Return New JArray(picked.Select(Function(r) r.DeepClone()))
        End SyncLock
    End Function

    Private Shared Function ParseFilters(query As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each term In If(query, "").Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim eq = term.IndexOf("="c)
            Dim name = Uri.UnescapeDataString(If(eq < 0, term, term.Substring(0, eq)))
            If {"select", "order", "limit"}.Contains(name) Then Continue For
            Dim value = If(eq < 0, "", Uri.UnescapeDataString(term.Substring(eq + 1)))
            If Not value.StartsWith("eq.", StringComparison.Ordinal) Then Throw New RoomDirectory.FunctionError(400, "unsupported_filter", "Only eq filters are kept: " & term)
            result(name) = value.Substring(3)
        Next
        Return result
    End Function

End Class
