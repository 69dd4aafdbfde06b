Imports System.IO
Imports System.Net.Http
Imports System.Text

Namespace CW1

Public Class ClassCwopsRosterService

    ''' <summary>A current CWops member, as loaded from the roster export.</summary>
    Public Class CwopsMember
        Public Property Callsign As String = ""
        Public Property Name As String = ""
        Public Property Number As Integer
    End Class

    Private Const RosterUrl As String =
        "https://callhistory.example/call_history/cwops_call_history.txt"
    Private Const FreshHours As Double = 24
    Private Const MinPlausibleMembers As Integer = 500

    ' Current members in file order, a shuffled rotation for the clicker, and a
    ' callsign index.
    Private Shared _members As List(Of CwopsMember)
    Private Shared _rotation As Queue(Of CwopsMember)
    Private Shared _byCall As Dictionary(Of String, CwopsMember)
    Private Shared ReadOnly _lock As New Object()

    Private Shared ReadOnly Property CachePath As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                "RENREDEX-STUDIO", "cwops-roster.txt")
        End Get
    End Property

    ''' <summary>How many members are loaded.</summary>
    Public Shared ReadOnly Property Count As Integer
        Get
            SyncLock _lock
                Return If(_members Is Nothing, 0, _members.Count)
            End SyncLock
        End Get
    End Property

    ''' <summary>Clicker hot button: one member per press, in random order, cycling
    ''' the whole roster before reshuffling. Nothing if not loaded.</summary>
    Public Shared Function NextMember() As CwopsMember
        SyncLock _lock
            If _members Is Nothing OrElse _members.Count = 0 Then Return Nothing
            If _rotation Is Nothing OrElse _rotation.Count = 0 Then
                ' Sorting on a random key gives each member one slot per cycle, so no one repeats
                ' until the whole roster has been handed out.
                _rotation = New Queue(Of CwopsMember)(_members.OrderBy(Function(m) SharedRandom.Next()).ToList())
            End If
            Return _rotation.Dequeue()
        End SyncLock
    End Function

    ' Parse the "call_history" export: one comma-separated line per callsign.
    ' Entries whose third field is CLUB are supporting clubs, not people, so they
    ' never make the roster.
    Private Shared Function Parse(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Dim list As New List(Of CwopsMember)
        For Each raw In text.Split(ChrW(10))
            Dim line = raw.TrimEnd(ChrW(13)).Trim()
            If line.Length = 0 OrElse line.StartsWith("#") OrElse line.StartsWith("!!") Then Continue For
            Dim f = line.Split(","c)
            If f.Length < 3 Then Continue For
            Dim call1 = f(0).Trim().ToUpperInvariant()
            Dim idOrType = f(2).Trim().ToUpperInvariant()
            Dim num As Integer
            ' A line is kept only if the callsign has at least 3 characters, the third field is
            ' non-empty and not CLUB, and the second field parses as an integer below 20000. That
            ' third field becomes Name.
            If call1.Length < 3 OrElse idOrType.Length = 0 OrElse idOrType = "CLUB" _
               OrElse Not Integer.TryParse(f(1).Trim(), num) OrElse num >= 20000 Then Continue For
            list.Add(New CwopsMember With {.Callsign = call1, .Name = idOrType, .Number = num})
        Next
        ' If the parse is rejected, the roster already loaded stays in place and the caller does
        ' not write the cache.
        If list.Count < MinPlausibleMembers Then Return False   ' too small = a bad fetch
        Dim byCall As New Dictionary(Of String, CwopsMember)(StringComparer.OrdinalIgnoreCase)
        For Each m In list
            ' The first line for a callsign wins the lookup. The list keeps duplicates, so they
            ' still count and still rotate.
            If Not byCall.ContainsKey(m.Callsign) Then byCall(m.Callsign) = m
        Next
        ' The references are swapped rather than mutated in place, so readers holding an older
        ' dictionary stay consistent. Clearing the rotation makes the next press reshuffle the new
        ' roster.
        SyncLock _lock
            _members = list
            _byCall = byCall
            _rotation = Nothing
        End SyncLock
        Return True
    End Function

    ''' <summary>Callsign lookup against the loaded roster (no network on this path).
    ''' Returns name/number when the callsign is a current member.</summary>
    Public Shared Function TryGet(callsign As String, ByRef name As String, ByRef number As Integer) As Boolean
        name = "" : number = 0
        If String.IsNullOrWhiteSpace(callsign) Then Return False
        Dim by As Dictionary(Of String, CwopsMember)
        SyncLock _lock
            ' The reference is copied under the lock and the lookup runs outside it. This relies
            ' on Parse never changing a dictionary after publishing it.
            by = _byCall
        End SyncLock
        Dim m As CwopsMember = Nothing
        If by Is Nothing OrElse Not by.TryGetValue(callsign.Trim().ToUpperInvariant(), m) Then Return False
        name = m.Name : number = m.Number
        Return True
    End Function

    ''' <summary>Make sure the roster is loaded. Uses the disk cache when it is recent
    ''' (≤24h) or the server is unreachable; otherwise downloads the fresh export and
    ''' replaces the cache. Returns True when loaded.</summary>
    Public Shared Async Function EnsureFreshAsync() As Task(Of Boolean)
        Dim cacheOk As Boolean = False
        Try
            ' Any file error counts as a stale cache.
            cacheOk = File.Exists(CachePath) AndAlso
                      (DateTime.UtcNow - File.GetLastWriteTimeUtc(CachePath)).TotalHours < FreshHours
        Catch
        End Try
        ' A fresh cache with nothing loaded skips the download and is parsed below.
        If cacheOk AndAlso Count > 0 Then Return True

        If Not cacheOk Then
            Try
                Using client As New HttpClient()
                    client.Timeout = TimeSpan.FromSeconds(15)
                    client.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0")
                    client.DefaultRequestHeaders.UserAgent.ParseAdd("(Windows NT 10.0; Win64; x64)")
                    client.DefaultRequestHeaders.UserAgent.ParseAdd("OpenShack/1.0")
                    Dim text = Await client.GetStringAsync(RosterUrl).ConfigureAwait(False)
                    If Parse(text) Then
                        Try
                            Directory.CreateDirectory(Path.GetDirectoryName(CachePath))
                            ' This point is reached only after Parse accepted the text, so a bad
                            ' fetch never overwrites a good cache. A failed write is ignored
                            ' because the roster is already loaded.
                            File.WriteAllText(CachePath, text, Encoding.UTF8)
                        Catch ex As Exception
                        End Try
                        Return True
                    End If
                End Using
            Catch ex As Exception
            End Try
        End If

        ' Network failed or the text looked wrong — fall back to whatever is cached.
        Try
            If File.Exists(CachePath) AndAlso Parse(File.ReadAllText(CachePath, Encoding.UTF8)) Then Return True
        Catch ex As Exception
        End Try
        ' A roster loaded by an earlier call still counts as success.
        Return Count > 0
    End Function

End Class

End Namespace
