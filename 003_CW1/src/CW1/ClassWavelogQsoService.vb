Imports System.Globalization
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' Wavelog's QSO API: a logger's contact (an ADIF record or an N1MM+ contactinfo datagram) is
''' turned into one ADIF record and posted to /index.php/api/qso with the API key and the station
''' profile; the station profiles are read from /index.php/api/station_info/{key}.
''' </summary>
Public Module ClassWavelogQsoService

    Private ReadOnly Http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)}
    Private ReadOnly AdifField As New Regex("<([A-Za-z0-9_]+):(\d+)(?::[A-Za-z])?>", RegexOptions.Compiled)

    ''' <summary>The band of a frequency in MHz ("20m"), empty outside the amateur bands.</summary>
    Public Function BandForMHz(mhz As Double) As String
        Dim bands = {(1.8, 2.0, "160m"), (3.5, 4.0, "80m"), (5.3, 5.5, "60m"), (7.0, 7.3, "40m"), (10.1, 10.15, "30m"),
                     (14.0, 14.35, "20m"), (18.068, 18.168, "17m"), (21.0, 21.45, "15m"), (24.89, 24.99, "12m"),
                     (28.0, 29.7, "10m"), (50.0, 54.0, "6m"), (144.0, 148.0, "2m"), (430.0, 440.0, "70cm")}
        For Each b In bands
            If mhz >= b.Item1 AndAlso mhz <= b.Item2 Then Return b.Item3
        Next
        Return ""
    End Function

    ''' <summary>The fields of the first ADIF record in the text, names upper-cased.</summary>
    Public Function ParseAdif(text As String) As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim t = If(text, "")
        Dim m = AdifField.Match(t)
        While m.Success
            Dim length = Integer.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture)
            Dim start = m.Index + m.Length
            If start + length > t.Length Then Exit While
            fields(m.Groups(1).Value.ToUpperInvariant()) = t.Substring(start, length)
            m = AdifField.Match(t, start + length)
        End While
        Return fields
    End Function

    ''' <summary>One ADIF record of the fields, in the given order, ended by &lt;EOR&gt;.</summary>
    Public Function BuildAdif(fields As IEnumerable(Of KeyValuePair(Of String, String))) As String
        Dim sb As New StringBuilder()
        For Each f In fields
            If String.IsNullOrEmpty(f.Value) Then Continue For
            sb.Append($"<{f.Key.ToUpperInvariant()}:{f.Value.Length}>{f.Value} ")
        Next
        Return sb.Append("<EOR>").ToString()
    End Function

    ''' <summary>A contact from a logger datagram as ADIF fields: an ADIF record as it is, with the
    ''' band from the frequency where it has none; an N1MM+ contactinfo with its frequency in 10 Hz
    ''' units, SSB for USB/LSB, and the contest only when one is named. Nothing for anything else
    ''' (status and keep-alive packets).</summary>
    Public Function ContactFields(datagram As String) As List(Of KeyValuePair(Of String, String))
        Dim text = If(datagram, "").Trim()
        If text.StartsWith("<", StringComparison.Ordinal) AndAlso text.Contains("<contactinfo") Then Return N1mmFields(text)
        If text.IndexOf("<EOR>", StringComparison.OrdinalIgnoreCase) < 0 Then Return Nothing
        Dim parsed = ParseAdif(text)
        If Not parsed.ContainsKey("CALL") Then Return Nothing
        Dim list = parsed.ToList()
        Dim mhz As Double
        If Not parsed.ContainsKey("BAND") AndAlso parsed.ContainsKey("FREQ") AndAlso
           Double.TryParse(parsed("FREQ"), NumberStyles.Float, CultureInfo.InvariantCulture, mhz) Then
            list.Add(New KeyValuePair(Of String, String)("BAND", BandForMHz(mhz)))
        End If
        Return list
    End Function

    Private Function N1mmFields(xml As String) As List(Of KeyValuePair(Of String, String))
        Dim doc = XDocument.Parse(xml)
        Dim v = Function(name As String) If(doc.Root.Element(name)?.Value, "").Trim()
        Dim list As New List(Of KeyValuePair(Of String, String))
        Dim add = Sub(key As String, value As String) list.Add(New KeyValuePair(Of String, String)(key, value))
        add("CALL", v("call").ToUpperInvariant())
        Dim tenHz As Long
        If Long.TryParse(v("txfreq"), NumberStyles.Integer, CultureInfo.InvariantCulture, tenHz) AndAlso tenHz > 0 Then
            Dim mhz = tenHz / 100000.0
            add("FREQ", mhz.ToString("0.000000", CultureInfo.InvariantCulture))
            add("BAND", BandForMHz(mhz))
        End If
        Dim mode = v("mode").ToUpperInvariant()
        add("MODE", If(mode = "USB" OrElse mode = "LSB", "SSB", mode))
        Dim stamp As DateTime
        If DateTime.TryParse(v("timestamp"), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, stamp) Then
            add("QSO_DATE", stamp.ToString("yyyyMMdd", CultureInfo.InvariantCulture))
            add("TIME_ON", stamp.ToString("HHmmss", CultureInfo.InvariantCulture))
        End If
        add("RST_SENT", v("snt"))
        add("RST_RCVD", v("rcv"))
        add("STATION_CALLSIGN", v("mycall").ToUpperInvariant())
        Dim contest = v("contestname")
        If contest.Length > 0 AndAlso Not contest.Equals("DX", StringComparison.OrdinalIgnoreCase) Then
            add("CONTEST_ID", contest)
            add("SRX_STRING", v("exchange1"))
        End If
        Return list
    End Function

    Private Function ApiUrl(baseUrl As String, path As String) As String
        Return If(baseUrl, "").Trim().TrimEnd("/"c) & path
    End Function

    Private Function IsHtml(body As String) As Boolean
        Dim t = If(body, "").TrimStart()
        Return t.StartsWith("<", StringComparison.Ordinal)
    End Function

    ''' <summary>Posts one ADIF record; Success with the server's "created", else its reason.</summary>
    Public Async Function UploadAdifAsync(baseUrl As String, apiKey As String, stationProfileId As String,
                                          adif As String) As Task(Of (Success As Boolean, Reason As String))
        Dim payload = JsonSerializer.Serialize(New Dictionary(Of String, String) From {
            {"key", apiKey}, {"station_profile_id", stationProfileId}, {"type", "adif"}, {"string", adif}})
        Try
            Using content As New StringContent(payload, Encoding.UTF8, "application/json")
                Using response = Await Http.PostAsync(ApiUrl(baseUrl, "/index.php/api/qso"), content)
                    Dim body = Await response.Content.ReadAsStringAsync()
                    If IsHtml(body) Then Return (False, "wrong URL: Wavelog answered with a web page")
                    Using doc = JsonDocument.Parse(body)
                        Dim root = doc.RootElement
                        Dim statusElement As JsonElement
                        Dim status = If(root.TryGetProperty("status", statusElement), statusElement.GetString(), "")
                        If response.IsSuccessStatusCode AndAlso status = "created" Then Return (True, "")
                        Dim reason As JsonElement
                        If root.TryGetProperty("reason", reason) Then Return (False, reason.GetString())
                        Return (False, $"HTTP {CInt(response.StatusCode)} {status}".Trim())
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return (False, ex.GetBaseException().Message)
        End Try
    End Function

    ''' <summary>The station profiles of the account; Error is empty on success.</summary>
    Public Async Function GetStationsAsync(baseUrl As String, apiKey As String) As Task(Of (Stations As List(Of WavelogStation), [Error] As String))
        Dim stations As New List(Of WavelogStation)
        If String.IsNullOrWhiteSpace(baseUrl) OrElse String.IsNullOrWhiteSpace(apiKey) Then
            Return (stations, "Wavelog URL and API key are required")
        End If
        Try
            Dim body = Await Http.GetStringAsync(ApiUrl(baseUrl, "/index.php/api/station_info/" & Uri.EscapeDataString(apiKey.Trim())))
            If IsHtml(body) Then Return (stations, "Wrong URL: Wavelog answered with a web page")
            Using doc = JsonDocument.Parse(body)
                For Each s In doc.RootElement.EnumerateArray()
                    Dim text = Function(name As String)
                                   Dim e As JsonElement
                                   If Not s.TryGetProperty(name, e) Then Return ""
                                   Return If(e.ValueKind = JsonValueKind.String, e.GetString(), e.ToString())
                               End Function
                    stations.Add(New WavelogStation With {.Id = text("station_id"), .Name = text("station_profile_name"),
                        .Callsign = text("station_callsign"), .GridSquare = text("station_gridsquare"),
                        .Active = text("station_active") = "1" OrElse text("station_active").ToLowerInvariant() = "true"})
                Next
            End Using
            Return (stations, "")
        Catch ex As Exception
            Return (stations, ex.GetBaseException().Message)
        End Try
    End Function

End Module
End Namespace
