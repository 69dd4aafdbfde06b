Namespace CW1

''' <summary>
''' Operator names by callsign, for the decoder's call info and the arena's name presets: the
''' N1MM name call-history table (bundled, refreshed in the background like the other call
''' histories), then the CWops roster.
''' </summary>
Public Module ClassCallsignNameService

    Private Const MinimumRows As Integer = 100

    Private ReadOnly _file As New ClassN1mmCallHistoryFile(
        "Names", "callhistory", "callhistory",
        IO.Path.Combine("CallHistory", "callhistory.txt"), "callhistory.txt",
        Function(text) Parse(text).Count >= MinimumRows,
        7)

    Private ReadOnly _lock As New Object()
    Private _byCall As Dictionary(Of String, (Name As String, Extra As String))

    ''' <summary>Loads the table if needed and refreshes the download and the CWops roster in the background.</summary>
    Public Sub StartBackgroundRefresh()
        EnsureLoaded()
        _file.StartBackgroundRefresh(AddressOf Reload)
        Task.Run(Function() ClassCwopsRosterService.EnsureFreshAsync())
    End Sub

    ''' <summary>The operator's name and, where the table has one, the state or location; False when the call is unknown.</summary>
    Public Function TryGet(callsign As String, ByRef name As String, ByRef extra As String) As Boolean
        name = "" : extra = ""
        If String.IsNullOrWhiteSpace(callsign) Then Return False
        EnsureLoaded()
        Dim lookup As Dictionary(Of String, (Name As String, Extra As String))
        SyncLock _lock
            lookup = _byCall
        End SyncLock
        Dim row As (Name As String, Extra As String)
        If lookup IsNot Nothing AndAlso lookup.TryGetValue(callsign.Trim().ToUpperInvariant(), row) Then
            name = row.Name
            extra = row.Extra
            Return True
        End If
        Dim number As Integer
        Return ClassCwopsRosterService.TryGet(callsign, name, number)
    End Function

    Private Sub EnsureLoaded()
        SyncLock _lock
            If _byCall IsNot Nothing Then Return
        End SyncLock
        Reload()
    End Sub

    Private Sub Reload()
        Dim lookup = Parse(_file.LoadBest().Item1)
        SyncLock _lock
            _byCall = lookup
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads an N1MM call-history table: a "!!Order!!,Call,Name,..." line names the columns of
    ''' the rows after it; the extra field is the State column, else Loc1 or QTH.
    ''' </summary>
    Private Function Parse(text As String) As Dictionary(Of String, (Name As String, Extra As String))
        Dim result As New Dictionary(Of String, (Name As String, Extra As String))(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrEmpty(text) Then Return result
        Dim callCol = -1, nameCol = -1, extraCol = -1
        For Each raw In text.Split(ChrW(10))
            Dim line = raw.TrimEnd(ChrW(13)).Trim()
            If line.Length = 0 OrElse line.StartsWith("#") Then Continue For
            Dim f = line.Split(","c)
            If line.StartsWith("!!Order!!", StringComparison.OrdinalIgnoreCase) Then
                Dim cols = f.Select(Function(c) c.Trim().ToUpperInvariant()).ToList()
                callCol = cols.IndexOf("CALL") - 1
                nameCol = cols.IndexOf("NAME") - 1
                extraCol = {"STATE", "LOC1", "QTH"}.Select(Function(c) cols.IndexOf(c)).Where(Function(i) i > 0).DefaultIfEmpty(0).First() - 1
                Continue For
            End If
            If line.StartsWith("!!") OrElse callCol < 0 OrElse nameCol < 0 OrElse f.Length <= Math.Max(callCol, nameCol) Then Continue For
            Dim callsign = f(callCol).Trim().ToUpperInvariant()
            Dim name = f(nameCol).Trim()
            If callsign.Length < 3 OrElse name.Length = 0 OrElse result.ContainsKey(callsign) Then Continue For
            Dim extra = If(extraCol >= 0 AndAlso extraCol < f.Length, f(extraCol).Trim(), "")
            result(callsign) = (name, extra)
        Next
        Return result
    End Function

End Module

End Namespace
