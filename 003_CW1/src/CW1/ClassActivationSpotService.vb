Imports System.Globalization
Imports System.Net.Http
Imports Newtonsoft.Json.Linq

Namespace CW1

''' <summary>
''' Live SOTA and POTA activator spots, which give the SOTA-style arena its callers' identities:
''' fetched in the background, CW spots on HF only, handed out one at a time in rotation.
''' Nothing is handed out while no spots were fetched.
''' </summary>
Public Class ClassActivationSpotService

    Public Class ActivationSpot
        Public Property Callsign As String = ""
        Public Property FrequencyHz As Long
        Public Property IsSota As Boolean
        Public Property OpName As String = ""
        ''' <summary>The summit or park reference, e.g. DM/BW-001 or DE-0123.</summary>
        Public Property Reference As String = ""
        Public Property SiteName As String = ""
    End Class

    Private Const SotaUrl As String = "https://api2.sota.org.uk/api/spots/50/all"
    Private Const PotaUrl As String = "https://api.pota.app/spot/activator"
    Private Shared ReadOnly RefreshInterval As TimeSpan = TimeSpan.FromMinutes(5)

    Private Shared ReadOnly _lock As New Object()
    Private Shared _rotation As New Queue(Of ActivationSpot)()
    Private Shared _lastFetchUtc As Date = Date.MinValue
    Private Shared _fetchRunning As Boolean

    Private Sub New()
    End Sub

    ''' <summary>The next spot in rotation; Nothing while none are loaded.</summary>
    Public Shared Function NextSpot() As ActivationSpot
        SyncLock _lock
            If _rotation.Count = 0 Then Return Nothing
            Dim spot = _rotation.Dequeue()
            _rotation.Enqueue(spot)
            Return spot
        End SyncLock
    End Function

    ''' <summary>Fetches the spots in the background when the last fetch is older than five minutes; one fetch at a time.</summary>
    Public Shared Sub StartBackgroundRefresh()
        SyncLock _lock
            If _fetchRunning OrElse Date.UtcNow - _lastFetchUtc < RefreshInterval Then Return
            _fetchRunning = True
        End SyncLock
        Task.Run(Async Function()
                     Try
                         Dim spots As New List(Of ActivationSpot)()
                         Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(15)}
                             spots.AddRange(Await FetchAsync(client, SotaUrl, True).ConfigureAwait(False))
                             spots.AddRange(Await FetchAsync(client, PotaUrl, False).ConfigureAwait(False))
                         End Using
                         SyncLock _lock
                             _lastFetchUtc = Date.UtcNow
                             ' A failed fetch keeps the spots already held.
                             If spots.Count > 0 Then _rotation = New Queue(Of ActivationSpot)(spots)
                         End SyncLock
                     Finally
                         SyncLock _lock
                             _fetchRunning = False
                         End SyncLock
                     End Try
                 End Function)
    End Sub

    Private Shared Async Function FetchAsync(client As HttpClient, url As String, sota As Boolean) As Task(Of List(Of ActivationSpot))
        Dim result As New List(Of ActivationSpot)()
        Try
            Dim rows = JArray.Parse(Await client.GetStringAsync(url).ConfigureAwait(False))
            For Each row As JToken In rows
                If Not String.Equals(CStr(row("mode")), "CW", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim hz = ParseSpotFrequencyHz(row("frequency"))
                If hz = 0 Then Continue For
                Dim spot As New ActivationSpot With {.FrequencyHz = hz, .IsSota = sota}
                If sota Then
                    spot.Callsign = CStr(If(row("activatorCallsign"), "")).Trim().ToUpperInvariant()
                    spot.OpName = CStr(If(row("activatorName"), "")).Trim()
                    spot.Reference = $"{row("associationCode")}/{row("summitCode")}"
                    spot.SiteName = CStr(If(row("summitDetails"), "")).Trim()
                Else
                    spot.Callsign = CStr(If(row("activator"), "")).Trim().ToUpperInvariant()
                    spot.Reference = CStr(If(row("reference"), "")).Trim()
                    spot.SiteName = CStr(If(row("name"), "")).Trim()
                End If
                If spot.Callsign.Length > 0 Then result.Add(spot)
            Next
        Catch ex As Exception
            ' Unreachable or garbled: no spots from this source.
        End Try
        Return result
    End Function

    ''' <summary>A spot's frequency in Hz: SOTAwatch gives MHz, POTA kHz (values of 1000 and
    ''' more); 0 for anything that does not read as a number or lies outside HF (1.8 to 30 MHz).</summary>
    Public Shared Function ParseSpotFrequencyHz(value As JToken) As Long
        If value Is Nothing Then Return 0
        Dim number As Double
        If Not Double.TryParse(value.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, number) OrElse number <= 0 Then Return 0
        Dim hz = CLng(Math.Round(If(number < 1000, number * 1000000.0, number * 1000.0)))
        Return If(hz >= 1800000 AndAlso hz <= 30000000, hz, 0)
    End Function

End Class

End Namespace
