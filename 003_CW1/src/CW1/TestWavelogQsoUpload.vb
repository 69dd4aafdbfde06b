' Runs end-to-end checks of the logger upload chain, from a real UDP datagram to a loopback HTTP
' server standing in for Wavelog. Each check builds a fresh FakeWavelog and a fresh
' ClassWavelogQsoUdpListener, subscribes a ListenerProbe to its events, configures and starts the
' listener, and sends text over a socket. Because the listener works asynchronously, each check
' waits with Until for the expected event before asserting on the recorded results, status
' messages and POST bodies. RunAsync runs the checks one after another and turns each thrown
' exception into a FAIL line in the report.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json

Namespace CW1
''' <summary>
''' End-to-end self-test of the UDP logger upload: a real
''' ClassWavelogQsoUdpListener is fed a datagram over a genuine UDP socket,
''' parses it, converts it and uploads it to a fake Wavelog server that is
''' a real loopback HttpListener answering /index.php/api/qso. Nothing is
''' mocked between the datagram and the HTTP request - the exact bytes the
''' Wavelog server would see are checked field by field. Covers the ADIF
''' path, the N1MM+ XML path with the 10-Hz frequency, the ignored
''' keep-alives, a refusing or wrong server, an unconfigured listener, a
''' taken port with restart, and the station-profile lookup.
''' </summary>
Public Module TestWavelogQsoUpload

    ''' <summary>
    ''' One complete ADIF record in which each tag states the length of its value, for example
    ''' CALL:5 for the five characters of DL1XY. The 14.025 MHz frequency is what the checks expect
    ''' to come out as band 20m.
    ''' </summary>
    Private Const AdifQso As String =
        "<CALL:5>DL1XY <FREQ:6>14.025 <MODE:2>CW <QSO_DATE:8>20261029 <TIME_ON:6>180000 <RST_SENT:3>599 <RST_RCVD:3>599 <EOR>"

    Public Function RunTests() As String
        ' Blocks the caller until every check has finished, so callers get the finished report
        ' without awaiting anything.
        Return RunAsync().GetAwaiter().GetResult()
    End Function

    Private Sub Require(condition As Boolean, message As String)
        ' Any failed check surfaces as a thrown exception, and its message becomes the text after
        ' FAIL in the report.
        If Not condition Then Throw New Exception(message)
    End Sub

    Private Function FreeUdpPort() As Integer
        ' Binding to port 0 makes the operating system pick a free port; the socket is released
        ' when the Using block ends, so the listener can bind that port afterwards.
        Using probe As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return DirectCast(probe.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    Private Function FreeTcpPort() As Integer
        ' Uses the same port-0 trick as FreeUdpPort, but for TCP. The probe is stopped before
        ' returning so HttpListener can take the port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Records events as they arrive, so the checks can count and inspect them later from their own
    ''' thread. It must be created before Start so that no event is missed.
    ''' </summary>
    Private NotInheritable Class ListenerProbe
        Public ReadOnly Results As New ConcurrentQueue(Of WavelogQsoResult)
        Public ReadOnly Messages As New ConcurrentQueue(Of String)

        Public Sub New(listener As ClassWavelogQsoUdpListener)
            AddHandler listener.QsoProcessed, Sub(result) Results.Enqueue(result)
            AddHandler listener.StatusChanged, Sub(message) Messages.Enqueue(message)
        End Sub
    End Class

    ''' <summary>A loopback Wavelog server recording every POSTed body.</summary>
    Private NotInheritable Class FakeWavelog
        Implements IDisposable

        Private ReadOnly _listener As HttpListener
        Public ReadOnly BaseUrl As String
        ''' <summary>
        ''' Holds every body POSTed to the QSO endpoint in arrival order, which lets the checks
        ''' count uploads and parse the exact JSON that was sent.
        ''' </summary>
        Public ReadOnly Posts As New ConcurrentQueue(Of String)
        ''' <summary>
        ''' Both replies are public fields so a check can change what the server answers between two
        ''' datagrams; each request reads the current value.
        ''' </summary>
        Public QsoReply As String = "{""status"":""created""}"
        Public StationsReply As String = "[]"

        Public Sub New()
            Dim port As Integer = FreeTcpPort()
            _listener = New HttpListener()
            _listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            _listener.Start()
            BaseUrl = $"http://127.0.0.1:{port}"
            ' Not awaited on purpose: the request loop keeps running in the background for the
            ' lifetime of the object, and Dispose ends it.
            Serve()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the listener makes the pending GetContextAsync in Serve throw, which ends
            ' its loop. Errors during teardown are ignored so disposal cannot fail a check.
            Try
                _listener.Stop()
                _listener.Close()
            Catch
            End Try
        End Sub

        Private Async Function Serve() As Task
            ' Handles one request at a time. A check that waits for a reply gets it only after any
            ' earlier request has been answered.
            While _listener.IsListening
                Dim ctx As HttpListenerContext
                Try
                    ctx = Await _listener.GetContextAsync()
                Catch
                    Exit While
                End Try
                Dim path As String
                Try
                    path = ctx.Request.Url.AbsolutePath
                    Dim body As String = ""
                    If ctx.Request.HasEntityBody Then
                        Using reader As New System.IO.StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                            body = Await reader.ReadToEndAsync()
                        End Using
                    End If
                    ' Any path other than the two API routes gets an empty JSON object.
                    Dim reply As String = "{}"
                    ' The match is exact, so a base URL given with or without a trailing slash
                    ' must still lead to this path for the upload to be recorded.
                    If path = "/index.php/api/qso" Then
                        Posts.Enqueue(body)
                        reply = QsoReply
                    ElseIf path.StartsWith("/index.php/api/station_info/", StringComparison.Ordinal) Then
                        reply = StationsReply
                    End If
                    Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply)
                    ' Replies that begin with "<" are served as HTML, which imitates a login page
                    ' returned by a wrong URL; everything else is served as JSON.
                    ctx.Response.ContentType = If(reply.StartsWith("<", StringComparison.Ordinal), "text/html", "application/json")
                    ctx.Response.ContentLength64 = bytes.Length
                    Await ctx.Response.OutputStream.WriteAsync(bytes, 0, bytes.Length)
                Catch
                Finally
                    Try
                        ' The response is always closed, even after an error, so the client never
                        ' waits for a reply that will not come.
                        ctx.Response.Close()
                    Catch
                    End Try
                End Try
            End While
        End Function
    End Class

    ''' <summary>
    ''' Polls the condition every 25 ms. With 8000 ms it throws after about 8 seconds if the event
    ''' never arrives, and that exception fails the calling check.
    ''' </summary>
    Private Async Function Until(condition As Func(Of Boolean), timeoutMs As Integer) As Task
        Dim deadline As Date = Date.UtcNow.AddMilliseconds(timeoutMs)
        While Not condition()
            ' The condition is tested before the deadline, so a condition that is already true
            ' returns at once, even with a timeout of zero.
            If Date.UtcNow > deadline Then Throw New Exception($"condition not met within {timeoutMs} ms")
            Await Task.Delay(25)
        End While
    End Function

    Private Async Function SendDatagramAsync(port As Integer, text As String) As Task
        Using sender As New UdpClient()
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
            ' A fresh client is created for each datagram, so the listener sees a new sender port
            ' every time.
            Await sender.SendAsync(bytes, bytes.Length, "127.0.0.1", port)
        End Using
    End Function

    ''' <summary>
    ''' Runs all upload checks; returns a human-readable summary.
    ''' </summary>
    Private Async Function RunAsync() As Task(Of String)
        Dim report As New StringBuilder()
        ' Each case pairs the text shown in the report with the check to run.
        Dim cases As (String, Func(Of Task))() = {
            ("an ADIF datagram is uploaded with the configured key and station profile", New Func(Of Task)(AddressOf CheckAdifUpload)),
            ("an N1MM contactinfo datagram is converted (10 Hz units, SSB, no contest fields) and uploaded", New Func(Of Task)(AddressOf CheckN1mmXmlUpload)),
            ("keep-alive datagrams are ignored and the listener keeps working", New Func(Of Task)(AddressOf CheckKeepAliveIgnored)),
            ("a refusing or wrong Wavelog server is reported, not swallowed", New Func(Of Task)(AddressOf CheckServerRefusal)),
            ("an unconfigured listener uploads nothing", New Func(Of Task)(AddressOf CheckNotConfigured)),
            ("a taken port is reported and a restart moves the listener", New Func(Of Task)(AddressOf CheckPortConflictAndRestart)),
            ("the station profile list is read and a wrong URL is recognised", New Func(Of Task)(AddressOf CheckStationList))}

        Dim failed As Integer = 0
        Dim passed As Integer = 0
        For Each case_ In cases
            Try
                ' WaitAsync limits each check to 60 seconds. A check that hangs fails with a
                ' timeout exception instead of blocking the whole run, though its work may carry
                ' on in the background.
                Await case_.Item2().WaitAsync(TimeSpan.FromSeconds(60))
                passed += 1
                report.AppendLine("PASS: " & case_.Item1)
            Catch ex As Exception
                failed += 1
                ' GetBaseException unwraps wrapped exceptions so the report shows the innermost
                ' message, such as the text given to Require.
                report.AppendLine("FAIL: " & case_.Item1 & ": " & ex.GetBaseException().Message)
            End Try
        Next
        ' The summary line is inserted at the start after all cases have run, since the totals are
        ' only known then.
        report.Insert(0, $"WavelogQsoUpload tests: {passed} passed, {failed} failed.{vbCrLf}")
        Return report.ToString()
    End Function

    Private Async Function CheckAdifUpload() As Task
        Using wavelog As New FakeWavelog()
            Dim listener As New ClassWavelogQsoUdpListener()
            Dim probe As New ListenerProbe(listener)
            Dim port As Integer = FreeUdpPort()
            ' The base URL is given with a trailing slash here and without one in the other
            ' checks, so both forms are covered against the exact path in FakeWavelog.
            listener.UpdateConfig(wavelog.BaseUrl & "/", "KEY123", "7")
            listener.Start(IPAddress.Loopback, port)
            Try
                ' Start is expected to bind synchronously, so IsRunning and ListenPort can be
                ' checked straight away.
                Require(listener.IsRunning AndAlso listener.ListenPort = port, $"listener not running on {port}")

                Await SendDatagramAsync(port, AdifQso)
                Await Until(Function() probe.Results.Count = 1, 8000)
                Dim result As WavelogQsoResult = probe.Results.ToArray()(0)
                Require(result.Success, $"upload failed: {result.Reason}")
                ' 14.025 MHz lies in the 20 m band, so the listener must work out Band from FREQ;
                ' the datagram does not contain it.
                Require(result.Call = "DL1XY" AndAlso result.Band = "20m" AndAlso result.Mode = "CW", $"result {result.Call} {result.Band} {result.Mode}")

                Require(wavelog.Posts.Count = 1, $"posts: {wavelog.Posts.Count}")
                Using doc As JsonDocument = JsonDocument.Parse(wavelog.Posts.ToArray()(0))
                    Dim posted = doc.RootElement
                    Require(posted.GetProperty("key").GetString() = "KEY123", "key")
                    ' The profile id is checked as a JSON string, not a number, matching the "7"
                    ' passed to UpdateConfig.
                    Require(posted.GetProperty("station_profile_id").GetString() = "7", "station profile")
                    Require(posted.GetProperty("type").GetString() = "adif", "type")
                    Dim adif As String = posted.GetProperty("string").GetString()
                    ' BAND:3 with value 20m shows that the derived band was added to the ADIF
                    ' sent, with the correct length prefix.
                    Require(adif.Contains("<CALL:5>DL1XY") AndAlso adif.Contains("<BAND:3>20m") AndAlso adif.EndsWith("<EOR>"), $"adif: {adif}")
                End Using
            Finally
                listener.Dispose()
            End Try
        End Using
    End Function

    Private Async Function CheckN1mmXmlUpload() As Task
        Using wavelog As New FakeWavelog()
            Dim listener As New ClassWavelogQsoUdpListener()
            Dim probe As New ListenerProbe(listener)
            Dim port As Integer = FreeUdpPort()
            listener.UpdateConfig(wavelog.BaseUrl, "KEY123", "7")
            listener.Start(IPAddress.Loopback, port)
            Try
                ' N1MM gives frequencies in units of 10 Hz, so txfreq 1402500 means 14,025,000 Hz,
                ' that is 14.025 MHz. USB is expected to map to SSB, and an empty contest name to
                ' no contest fields.
                Dim xml As String =
                    "<?xml version=""1.0"" encoding=""utf-8""?><contactinfo><app>N1MM</app>" &
                    "<contestname>DX</contestname><timestamp>2026-10-29 18:00:00</timestamp>" &
                    "<mycall>DL1XY</mycall><call>OK1ABC</call><txfreq>1402500</txfreq>" &
                    "<rxfreq>1402500</rxfreq><mode>USB</mode><snt>59</snt><rcv>57</rcv></contactinfo>"
                Await SendDatagramAsync(port, xml)
                Await Until(Function() probe.Results.Count = 1, 8000)
                Dim result As WavelogQsoResult = probe.Results.ToArray()(0)
                Require(result.Success, $"upload failed: {result.Reason}")
                Require(result.Call = "OK1ABC" AndAlso result.Band = "20m" AndAlso result.Mode = "SSB", $"result {result.Call} {result.Band} {result.Mode}")

                Using doc As JsonDocument = JsonDocument.Parse(wavelog.Posts.ToArray()(0))
                    Dim adif As String = doc.RootElement.GetProperty("string").GetString()
                    ' 14.025000 has nine characters, so the tag must read FREQ:9. A value left in
                    ' 10 Hz units, or a wrong length, fails this check.
                    Require(adif.Contains("<FREQ:9>14.025000"), $"frequency: {adif}")
                    Require(Not adif.Contains("CONTEST_ID"), $"contest fields without a contest: {adif}")
                    ' STATION_CALLSIGN is expected to come from the mycall element of the XML.
                    Require(adif.Contains("<STATION_CALLSIGN:5>DL1XY"), $"station callsign: {adif}")
                End Using
            Finally
                listener.Dispose()
            End Try
        End Using
    End Function

    Private Async Function CheckKeepAliveIgnored() As Task
        Using wavelog As New FakeWavelog()
            Dim listener As New ClassWavelogQsoUdpListener()
            Dim probe As New ListenerProbe(listener)
            Dim port As Integer = FreeUdpPort()
            listener.UpdateConfig(wavelog.BaseUrl, "KEY123", "7")
            listener.Start(IPAddress.Loopback, port)
            Try
                ' MSHV-style status packets arrive every few seconds on the
                ' usual logger port; they must not be forwarded as QSOs.
                Await SendDatagramAsync(port, "<RadioInfo><app>MSHV</app></RadioInfo>")
                Await SendDatagramAsync(port, "<RadioInfo><app>MSHV</app></RadioInfo>")
                ' Waits for the status notice rather than for a fixed time, so the first packet
                ' has surely been seen before anything is asserted.
                Await Until(Function() probe.Messages.Any(Function(m) m.Contains("keep-alive")), 8000)
                ' Gives the second, identical packet time to be handled, so the following counts
                ' also cover it.
                Await Task.Delay(300)
                Require(wavelog.Posts.Count = 0 AndAlso probe.Results.Count = 0, "a status packet was uploaded")
                ' Exactly one notice for two packets: repeated keep-alives must not flood the
                ' status messages.
                Require(probe.Messages.Where(Function(m) m.Contains("keep-alive")).Count() = 1, "keep-alive notice repeated")

                ' A real contact after the keep-alives shows the listener was not stopped or stuck
                ' by them.
                Await SendDatagramAsync(port, AdifQso)
                Await Until(Function() probe.Results.Count = 1, 8000)
                Require(probe.Results.ToArray()(0).Success, "contact after keep-alive not uploaded")
            Finally
                listener.Dispose()
            End Try
        End Using
    End Function

    Private Async Function CheckServerRefusal() As Task
        Using wavelog As New FakeWavelog()
            Dim listener As New ClassWavelogQsoUdpListener()
            Dim probe As New ListenerProbe(listener)
            Dim port As Integer = FreeUdpPort()
            listener.UpdateConfig(wavelog.BaseUrl, "KEY123", "7")
            listener.Start(IPAddress.Loopback, port)
            Try
                ' A duplicate QSO is a clear statement by the server.
                wavelog.QsoReply = "{""status"":""abort"",""reason"":""duplicate QSO""}"
                Await SendDatagramAsync(port, AdifQso)
                Await Until(Function() probe.Results.Count = 1, 8000)
                Dim refused As WavelogQsoResult = probe.Results.ToArray()(0)
                ' The reason text from the server's JSON is expected to reach the result
                ' unchanged.
                Require(Not refused.Success AndAlso refused.Reason = "duplicate QSO", $"refusal: {refused.Success} '{refused.Reason}'")
                Require(refused.Call = "DL1XY", "refused result lost the callsign")

                ' HTTP 200 with an HTML login page (wrong endpoint URL) must
                ' not be counted as a success.
                wavelog.QsoReply = "<html><body>Login</body></html>"
                Await SendDatagramAsync(port, AdifQso)
                ' Results are queued in arrival order, so this second reply is at index 1 of the
                ' array.
                Await Until(Function() probe.Results.Count = 2, 8000)
                Dim html As WavelogQsoResult = probe.Results.ToArray()(1)
                ' The HTTP status is 200 here, so success must depend on the body being the
                ' expected JSON.
                Require(Not html.Success AndAlso html.Reason.Contains("wrong URL"), $"HTML reply: '{html.Reason}'")
            Finally
                listener.Dispose()
            End Try
        End Using
    End Function

    Private Async Function CheckNotConfigured() As Task
        Using wavelog As New FakeWavelog()
            Dim listener As New ClassWavelogQsoUdpListener()
            Dim probe As New ListenerProbe(listener)
            Dim port As Integer = FreeUdpPort()
            listener.Start(IPAddress.Loopback, port) ' no UpdateConfig
            Try
                Await SendDatagramAsync(port, AdifQso)
                ' Even without configuration a result event is expected, so a user sees why
                ' nothing was logged.
                Await Until(Function() probe.Results.Count = 1, 8000)
                Dim result As WavelogQsoResult = probe.Results.ToArray()(0)
                Require(Not result.Success AndAlso result.Reason.Contains("not configured"), $"unconfigured: '{result.Reason}'")
                ' No POST reached the fake server, so the listener checks its configuration before
                ' sending any request.
                Require(wavelog.Posts.Count = 0, "a request left the machine without a configuration")
            Finally
                listener.Dispose()
            End Try
        End Using
    End Function

    Private Async Function CheckPortConflictAndRestart() As Task
        Using wavelog As New FakeWavelog()
            Dim firstListener As New ClassWavelogQsoUdpListener()
            Dim secondListener As New ClassWavelogQsoUdpListener()
            Dim firstProbe As New ListenerProbe(firstListener)
            Dim secondProbe As New ListenerProbe(secondListener)
            Dim portA As Integer = FreeUdpPort()
            Dim portB As Integer = FreeUdpPort()
            ' A port from FreeUdpPort is released at once, so two calls can return the same
            ' number; the loop makes sure the two ports differ.
            While portB = portA
                portB = FreeUdpPort()
            End While
            firstListener.UpdateConfig(wavelog.BaseUrl, "KEY123", "7")
            firstListener.Start(IPAddress.Loopback, portA)
            Try
                ' Two instances on one port: the second must report it
                ' instead of silently stealing the datagrams.
                secondListener.Start(IPAddress.Loopback, portA)
                Require(Not secondListener.IsRunning, "a second listener bound a taken port")
                Require(secondProbe.Messages.Any(Function(m) m.Contains("cannot bind")), "no bind failure reported")
                Require(firstListener.IsRunning, "the first listener lost its port")

                ' Changing the logger port restarts the listener on the new port.
                firstListener.Start(IPAddress.Loopback, portB)
                Require(firstListener.IsRunning AndAlso firstListener.ListenPort = portB, "restart did not move the listener")

                Await SendDatagramAsync(portA, AdifQso)
                ' This is a negative check, so there is no event to wait for; 700 ms is simply how
                ' long the old port has to stay silent.
                Await Task.Delay(700)
                Require(firstProbe.Results.Count = 0, "the old port still uploads after a restart")

                Await SendDatagramAsync(portB, AdifQso)
                ' The same listener keeps uploading after the move, now on the new port.
                Await Until(Function() firstProbe.Results.Count = 1, 8000)
            Finally
                firstListener.Dispose()
                ' Disposing the second listener after it failed to start is expected to be
                ' harmless.
                secondListener.Dispose()
            End Try
        End Using
    End Function

    Private Async Function CheckStationList() As Task
        Using wavelog As New FakeWavelog()
            ' Two profiles, one active ("1") and one inactive ("0"), so the mapping of
            ' station_active to a Boolean is checked both ways.
            wavelog.StationsReply = "[" &
                "{""station_id"":""3"",""station_profile_name"":""Home"",""station_callsign"":""DL1XY""," &
                """station_gridsquare"":""JO30"",""station_active"":""1""}," &
                "{""station_id"":""4"",""station_profile_name"":""Portable"",""station_callsign"":""DL1XY/P""," &
                """station_gridsquare"":""JO31"",""station_active"":""0""}]"
            ' GetStationsAsync is called directly, without a listener, and returns an object with
            ' Error and Stations.
            Dim first = Await ClassWavelogQsoService.GetStationsAsync(wavelog.BaseUrl, "KEY123")
            ' An empty Error string is how success is reported.
            Require(first.Error = "", "station list error: " & first.Error)
            Require(first.Stations.Count = 2, $"stations: {first.Stations.Count}")
            Require(first.Stations(0).Id = "3" AndAlso first.Stations(0).Name = "Home" AndAlso first.Stations(0).Callsign = "DL1XY" AndAlso first.Stations(0).Active, "first station")
            Require(Not first.Stations(1).Active, "inactive station not marked inactive")

            Dim noUrl = Await ClassWavelogQsoService.GetStationsAsync("", "KEY123")
            ' An empty URL must be rejected with an error, not turned into a request to a relative
            ' path.
            Require(noUrl.Error.Contains("required"), "no URL not reported: " & noUrl.Error)

            ' An HTML reply means the Wavelog URL points at the wrong place.
            wavelog.StationsReply = "<!DOCTYPE html><html><body>Wavelog</body></html>"
            Dim wrongUrl = Await ClassWavelogQsoService.GetStationsAsync(wavelog.BaseUrl, "KEY123")
            ' Contains is case-sensitive, so this check expects "Wrong URL" with a capital W,
            ' while the QSO result checks for "wrong URL".
            Require(wrongUrl.Error.Contains("Wrong URL"), "wrong URL not recognised: " & wrongUrl.Error)
        End Using
    End Function

End Module
End Namespace
