' Turns the sun slider into a solar flux and Kp pair for the simulated day. Fixed settings return
' constants. LIVE runs through a shared in-memory snapshot guarded by one lock: it is seeded once
' from a JSON file on disk, renewed by a background task that downloads and parses two feeds, and
' saved back to disk after each successful fetch. Callers only read the snapshot and never wait on
' the network, so the first LIVE call on a cold start can return the MID fallback while the fetch
' is still running.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports Newtonsoft.Json.Linq

Namespace CW1

    ''' <summary>
    ''' The sun for the simulated day. The slider reads MIN / MID / MAX or
    ''' LIVE; LIVE takes real solar flux (SFI) and geomagnetic Kp from the
    ''' NOAA SWPC feeds, cached on disk.
    ''' </summary>
    Public NotInheritable Class ClassArenaSolarService

        ''' <summary>The slider's settings: LIVE, or the fixed points MIN, MID, MAX.</summary>
        Public Enum SunSetting
            Live
            Min
            Mid
            Max
        End Enum

        ''' <summary>
        ''' Fixed flux values for the MIN, MID and MAX settings. MID also serves as the fallback
        ''' when LIVE has no usable data.
        ''' </summary>
        Public Const SfiMin As Double = 70.0
        Public Const SfiMid As Double = 120.0
        Public Const SfiMax As Double = 180.0
        ''' <summary>
        ''' Every fixed setting uses this Kp. So does a live fetch whose Kp feed gave nothing
        ''' usable.
        ''' </summary>
        Public Const KpQuiet As Double = 2.0

        ''' <summary>A resolved snapshot of the sky: the two knobs plus where they came from.</summary>
        Public NotInheritable Class SunState
            Public ReadOnly Property Sfi As Double
            Public ReadOnly Property Kp As Double
            Public ReadOnly Property Source As String
            Public Sub New(sfi As Double, kp As Double, source As String)
                Me.Sfi = sfi : Me.Kp = kp : Me.Source = source
            End Sub
        End Class

        Public Shared Function SettingText(setting As SunSetting) As String
            ' Gives the upper-case enum name, for example Mid becomes "MID", which ParseSetting
            ' reads back because it ignores case.
            Return setting.ToString.ToUpperInvariant
        End Function

        Public Shared Function ParseSetting(text As String) As SunSetting
            Dim setting As SunSetting
            ' Nothing and unrecognised text fall back to Live. Enum.TryParse also accepts numeric
            ' text. An undefined number ends up in the Case Else branch of Current and behaves
            ' like Live.
            If [Enum].TryParse(If(text, ""), True, setting) Then Return setting
            Return SunSetting.Live
        End Function

        ''' <summary>The sky right now. MIN/MID/MAX are fixed points; LIVE reads
        ''' the cached SWPC values, kicking off a background refresh when they
        ''' are over the three-hour line. No network on the calling thread.</summary>
        Public Shared Function Current(setting As SunSetting) As SunState
            Select Case setting
                Case SunSetting.Min : Return New SunState(SfiMin, KpQuiet, "MIN")
                Case SunSetting.Max : Return New SunState(SfiMax, KpQuiet, "MAX")
                Case SunSetting.Mid : Return New SunState(SfiMid, KpQuiet, "MID")
                Case Else
                    ' The disk cache must be loaded before the freshness check, or a cold start
                    ' would always report no live data even when a recent cache file exists.
                    EnsureCacheLoaded()
                    StartBackgroundRefresh()
                    SyncLock _lock
                        ' Freshness is judged by FetchedUtc, not by the time of the report. For
                        ' example, data fetched 5 hours ago is still returned while the refresh
                        ' above runs. Data fetched 26 hours ago falls through to the MID fallback.
                        If _live IsNot Nothing AndAlso
                           (Date.UtcNow - _live.Value.FetchedUtc).TotalHours <= StaleHours Then
                            Return New SunState(_live.Value.Sfi, _live.Value.Kp,
                                                $"SWPC {_live.Value.AtUtc:yyyy-MM-dd HH}Z")
                        End If
                    End SyncLock
                    Return New SunState(SfiMid, KpQuiet, "MID (NO LIVE DATA)")
            End Select
        End Function

        '-- pure parsers -----------------------------------------------------

        ''' <summary>The latest Noon flux row with a flux between 50 and 400;
        ''' Nothing when the JSON carries no usable one.</summary>
        Friend Shared Function ParseFlux(json As String) As (Sfi As Double, AtUtc As Date)?
            Try
                Dim best As (Sfi As Double, AtUtc As Date)? = Nothing
                ' Any row whose flux or time fails conversion throws. The catch below then
                ' discards the whole document, not just that row.
                For Each row In JArray.Parse(json)
                    If row.Type <> JTokenType.Object Then Continue For
                    If Not String.Equals(CStr(row("reporting_schedule")), "Noon",
                                         StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim fluxToken = row("flux")
                    If fluxToken Is Nothing OrElse fluxToken.Type = JTokenType.Null Then Continue For
                    Dim at = ParseTime(CStr(row("time_tag")))
                    Dim sfi As Double = CDbl(fluxToken)
                    ' Flux readings outside 50 to 400 are skipped as implausible, so they can
                    ' never become the result.
                    If sfi < 50 OrElse sfi > 400 Then Continue For
                    ' The newest time_tag wins. A row with an unreadable time counts as
                    ' Date.MinValue, so it is kept only until any dated row appears.
                    If best Is Nothing OrElse at > best.Value.AtUtc Then best = (sfi, at)
                Next
                Return best
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>The latest planetary Kp. Handles both the keyed-object
        ''' rows and the array-of-rows shape with the header row first.</summary>
        Friend Shared Function ParseKp(json As String) As Double?
            Try
                Dim best As (Kp As Double, AtUtc As Date)? = Nothing
                For Each row In JArray.Parse(json)
                    Dim kpText As String = Nothing
                    Dim timeText As String = Nothing
                    If row.Type = JTokenType.Object Then
                        kpText = CStr(row("Kp"))
                        timeText = CStr(row("time_tag"))
                    ElseIf row.Type = JTokenType.Array AndAlso Enumerable.Count(row) >= 2 Then
                        timeText = CStr(row(0))
                        kpText = CStr(row(1))
                    End If
                    Dim kpValue As Double
                    If kpText IsNot Nothing AndAlso
                       Double.TryParse(kpText, NumberStyles.Float, CultureInfo.InvariantCulture, kpValue) Then
                        Dim at = ParseTime(timeText)
                        If best Is Nothing OrElse at > best.Value.AtUtc Then best = (kpValue, at)
                    End If
                Next
                ' Gives Nothing when no row held a parseable Kp. The fetch then substitutes
                ' KpQuiet.
                Return If(best Is Nothing, CType(Nothing, Double?), best.Value.Kp)
            Catch
                Return Nothing
            End Try
        End Function

        Private Shared Function ParseTime(text As String) As Date
            Dim value As Date
            If Date.TryParse(If(text, ""), CultureInfo.InvariantCulture,
                             DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, value) Then
                Return value
            End If
            Return Date.MinValue
        End Function

        '-- cache + background refresh ---------------------------------------

        Private Const RefreshHours As Double = 3.0
        Private Const StaleHours As Double = 24.0
        Private Shared ReadOnly _lock As New Object
        Private Shared _live As (Sfi As Double, Kp As Double, AtUtc As Date, FetchedUtc As Date)?
        Private Shared _fetchRunning As Boolean
        Private Shared _cacheLoaded As Boolean

        Private Shared ReadOnly Property CachePath As String
            Get
                Return Path.Combine(ClassAppDataPaths.GetRoot(), "arena_solar.json")
            End Get
        End Property

        Private Shared Sub EnsureCacheLoaded()
            SyncLock _lock
                ' The flag is set before the file is read. The disk load is attempted at most once
                ' per process, even if it fails.
                If _cacheLoaded Then Return
                _cacheLoaded = True
            End SyncLock
            Try
                If Not File.Exists(CachePath) Then Return
                Dim root = JObject.Parse(File.ReadAllText(CachePath))
                Dim entry = (Sfi:=CDbl(root("sfi")), Kp:=CDbl(root("kp")),
                             AtUtc:=CDate(root("atUtc")).ToUniversalTime,
                             FetchedUtc:=CDate(root("fetchedUtc")).ToUniversalTime)
                SyncLock _lock
                    ' The disk entry is used only if no fetch has filled _live yet, so older
                    ' cached data never replaces a newer download.
                    If _live Is Nothing Then _live = entry
                End SyncLock
            Catch
                Return
            End Try
        End Sub

        Private Shared Sub SaveCache()
            Try
                Dim entry As (Sfi As Double, Kp As Double, AtUtc As Date, FetchedUtc As Date)
                ' Copies the snapshot under the lock, then writes the file outside it, so disk I/O
                ' never blocks readers. Write errors are ignored.
                SyncLock _lock
                    If _live Is Nothing Then Return
                    entry = _live.Value
                End SyncLock
                Directory.CreateDirectory(ClassAppDataPaths.GetRoot())
                Dim root As New JObject From {
                    {"sfi", entry.Sfi}, {"kp", entry.Kp},
                    {"atUtc", entry.AtUtc}, {"fetchedUtc", entry.FetchedUtc}}
                File.WriteAllText(CachePath, root.ToString)
            Catch
            End Try
        End Sub

        Public Const FluxUrl As String =
            "https://services.swpc.noaa.gov/json/f107_cm_flux.json"
        Public Const KpUrl As String =
            "https://services.swpc.noaa.gov/products/noaa-planetary-k-index.json"

        ''' <summary>Fetch both feeds off the calling thread; already pending or
        ''' already fresh just returns.</summary>
        Public Shared Sub StartBackgroundRefresh()
            SyncLock _lock
                If _fetchRunning Then Return
                ' This 3-hour threshold is stricter than the 24-hour staleness limit in Current.
                ' That way a refresh starts well before cached data stops being served.
                If _live IsNot Nothing AndAlso
                   (Date.UtcNow - _live.Value.FetchedUtc).TotalHours < RefreshHours Then Return
                ' Set inside the lock, so concurrent callers start at most one fetch.
                _fetchRunning = True
            End SyncLock
            Task.Run(Async Function()
                         Try
                             Using client As New HttpClient()
                                 client.Timeout = TimeSpan.FromSeconds(15)
                                 client.DefaultRequestHeaders.UserAgent.ParseAdd("OpenShack/1.0")
                                 ' Flux is required. A missing flux leaves the previous snapshot
                                 ' untouched, even if Kp arrived.
                                 Dim flux = ParseFlux(Await client.GetStringAsync(FluxUrl).ConfigureAwait(False))
                                 Dim kp = ParseKp(Await client.GetStringAsync(KpUrl).ConfigureAwait(False))
                                 If flux IsNot Nothing Then
                                     SyncLock _lock
                                         _live = (flux.Value.Sfi, If(kp, KpQuiet), flux.Value.AtUtc, Date.UtcNow)
                                     End SyncLock
                                     SaveCache()
                                 End If
                             End Using
                         Catch
                             Return
                         Finally
                             ' Clearing the flag in Finally, after a failure or timeout too, lets
                             ' the next LIVE call try again.
                             SyncLock _lock : _fetchRunning = False : End SyncLock
                         End Try
                     End Function)
        End Sub
    End Class
End Namespace
