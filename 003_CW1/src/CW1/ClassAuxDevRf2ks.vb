Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' RF-KIT RF2K-S amplifier with its built-in tuner, reached through its HTTP interface: GET
''' /power (forward, reflected, SWR, temperature, voltage, current), GET /data (band, frequency),
''' GET and PUT /operate-mode, PUT /antennas/active, POST /error/reset. A poll that gets no answer
''' at all marks the amplifier AMP_n and the tuner TUNER_n unreachable; the next answer clears it.
''' </summary>
Public Class ClassAuxDevRf2ks
    Inherits ClassAuxAmpTunerAdapterBase

    Private Const PollMs As Integer = 1000

    Private ReadOnly _baseUrl As String
    Private ReadOnly _endpoint As String
    Private ReadOnly _http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(2)}
    Private _answeredThisPoll As Boolean
    Private _unreachableThisPoll As Boolean

    Public Sub New(config As Rf2ksConfig)
        MyBase.New("", 0,
                   New AuxAmpModel() With {
                       .DeviceName = "RF2K S",
                       .RatedPower = 1500,
                       .Standby = True,
                       .AntCount = 3,
                       .SupportedBands = "160;80;60;40;30;20;17;15;12;10;6"
                   },
                   New AuxTunerModel() With {.DeviceName = "RF2K S", .AntCount = 3})
        Dim host As String = If(config?.IpAddress, "").Trim()
        Dim tcpPort As Integer = If(config Is Nothing, 8080, config.Port)
        _endpoint = If(host.Length = 0, "", $"{host}:{tcpPort}")
        _baseUrl = $"http://{_endpoint}"
    End Sub

    Public Overrides Function StartAsync() As Task
        If IsRunning Then Return Task.CompletedTask
        If _endpoint.Length = 0 Then
            OnPortUnavailable("No IP address set in the aux device settings")
            Return Task.CompletedTask
        End If
        StartOwnLoop(AddressOf RunAsync)
        Return Task.CompletedTask
    End Function

    Private Async Function RunAsync(ct As CancellationToken) As Task
        While Not ct.IsCancellationRequested
            Await PollDeviceAsync(ct).ConfigureAwait(False)
            Try
                Await Task.Delay(PollMs, ct).ConfigureAwait(False)
            Catch
                Exit While
            End Try
        End While
    End Function

    Protected Overrides Async Function PollDeviceAsync(ct As CancellationToken) As Task
        _answeredThisPoll = False
        _unreachableThisPoll = False
        Dim power As String = Await GetAsync("/power", ct).ConfigureAwait(False)
        If power IsNot Nothing Then ApplyPowerJson(power)
        Dim data As String = Await GetAsync("/data", ct).ConfigureAwait(False)
        If data IsNot Nothing Then ApplyDataJson(data)
        Dim mode As String = Await GetAsync("/operate-mode", ct).ConfigureAwait(False)
        If mode IsNot Nothing Then
            SyncLock _stateLock
                _ampModel.Standby = Not String.Equals(CStr(JObject.Parse(mode)("operate_mode")), "OPERATE", StringComparison.OrdinalIgnoreCase)
            End SyncLock
        End If
        If ct.IsCancellationRequested Then Return
        ApplyReachability()
    End Function

    Private Async Function GetAsync(path As String, ct As CancellationToken) As Task(Of String)
        Try
            Dim text As String = Await (Await _http.GetAsync(_baseUrl & path, ct).ConfigureAwait(False)).
                EnsureSuccessStatusCode().Content.ReadAsStringAsync().ConfigureAwait(False)
            _answeredThisPoll = True
            Return text
        Catch ex As Exception
            _unreachableThisPoll = True
            Return Nothing
        End Try
    End Function

    ''' <summary>An answer in this poll clears the reason; a poll without any marks both slots
    ''' unreachable.</summary>
    Private Sub ApplyReachability()
        SyncLock _stateLock
            If _answeredThisPoll Then
                _ampModel.LinkFault = ""
                _tunerModel.LinkFault = ""
                If _ampModel.Fault = "OFF" Then _ampModel.Fault = "OK"
            ElseIf _unreachableThisPoll Then
                Dim reason As String = $"No answer from {_endpoint} - amplifier off, or wrong IP address"
                _ampModel.MarkUnreachable(reason)
                _tunerModel.MarkUnreachable(reason)
            End If
        End SyncLock
        Publish(False)
    End Sub

    ''' <summary>Reads the answer of GET /power into the model.</summary>
    Public Sub ApplyPowerJson(json As String)
        Dim o As JObject = JObject.Parse(json)
        SyncLock _stateLock
            _ampModel.OutputPower = CInt(Value(o, "forward"))
            _ampModel.IsTransmitting = _ampModel.OutputPower > 0
            _ampModel.StandingWaveRatio = CSng(Value(o, "swr"))
            If o("temperature") IsNot Nothing Then _ampModel.Temp = CInt(Value(o, "temperature"))
            If o("voltage") IsNot Nothing Then _ampModel.PaVoltage = CSng(Value(o, "voltage"))
            If o("current") IsNot Nothing Then _ampModel.PaCurrent = CSng(Value(o, "current"))
            _tunerModel.ForwardPower = _ampModel.OutputPower
            _tunerModel.ReflectedPower = CSng(Value(o, "reflected"))
            _tunerModel.StandingWaveRatio = _ampModel.StandingWaveRatio
        End SyncLock
        Publish(False)
    End Sub

    Private Sub ApplyDataJson(json As String)
        Dim o As JObject = JObject.Parse(json)
        SyncLock _stateLock
            If o("band") IsNot Nothing Then _ampModel.Band = CStr(Value(o, "band")).ToUpperInvariant()
            If o("frequency") IsNot Nothing Then
                _ampModel.FrequencyKhz = CInt(Value(o, "frequency"))
                _tunerModel.FrequencyKhz = _ampModel.FrequencyKhz
            End If
        End SyncLock
    End Sub

    ''' <summary>A field is either a plain value or an object with "value".</summary>
    Private Shared Function Value(o As JObject, name As String) As Object
        Dim t As JToken = o(name)
        If t Is Nothing Then Return 0
        If t.Type = JTokenType.Object Then t = t("value")
        Return If(t Is Nothing, 0, CType(t, JValue).Value)
    End Function

    Public Overrides Async Function SendCommandAsync(command As String) As Task
        Dim c As String = If(command, "").Trim().ToUpperInvariant()
        RaiseDebugMessage($"RF2K-S: command '{c}'.")
        Try
            Select Case c
                Case "OPERATE", "STANDBY"
                    Await SendAsync(HttpMethod.Put, "/operate-mode", $"{{""operate_mode"":""{c}""}}").ConfigureAwait(False)
                Case "ANT_1", "ANT_2", "ANT_3"
                    Await SendAsync(HttpMethod.Put, "/antennas/active", $"{{""type"":""INTERNAL"",""number"":{c.Substring(4)}}}").ConfigureAwait(False)
                Case "RESET"
                    Await SendAsync(HttpMethod.Post, "/error/reset", "").ConfigureAwait(False)
                Case Else
                    RaiseDebugMessage($"RF2K-S: command '{c}' not supported.")
            End Select
        Catch ex As Exception
            RaiseDeviceError($"Command {c} failed: {ex.Message}")
        End Try
    End Function

    Private Async Function SendAsync(method As HttpMethod, path As String, body As String) As Task
        Using request As New HttpRequestMessage(method, _baseUrl & path) With {
            .Content = New StringContent(body, Text.Encoding.UTF8, "application/json")}
            Using response = Await _http.SendAsync(request).ConfigureAwait(False)
                response.EnsureSuccessStatusCode()
            End Using
        End Using
    End Function

End Class
End Namespace
