Imports System.Net.WebSockets
Imports System.Text.Json
Imports System.Threading
Imports System.Media
Imports System.Runtime.InteropServices

Namespace CW1
Partial Public Class FormDecoding
    Inherits ClassRemoteControlV2FormBase

    ' ===== NEW: WINKEY PROXY METHODS =====

    ''' <summary>
    ''' Launches the Winkey proxy for the lifetime of the connection, provided
    ''' the proxy is allowed (Winkey radio, not passive mode), the "Connect
    ''' Winkey" general setting is enabled, and BrateNia Box is connected.
    ''' </summary>
    Public Async Function StartWinkeyProxyIfEnabledAsync() As Task
        Try
            If Not WinkeyProxyAllowed OrElse PassiveMode Then Exit Function
            If Not ClassGeneralSettingsStore.CwWinkeyProxyEnabled Then Exit Function
            If Not IsHardwareConnected Then Exit Function
            Dim port As String = If(ClassGeneralSettingsStore.CwWinkeyProxyComPort, "").Trim()
            ' "(none)" is the placeholder for no port, matched without regard to case.
            If port.Length = 0 OrElse String.Equals(port, "(none)", StringComparison.OrdinalIgnoreCase) Then Exit Function

            If _winkeyProxy IsNot Nothing AndAlso _winkeyProxy.IsRunning Then Exit Function

            ' Handlers are attached only when the service is created; a reused instance keeps its
            ' existing subscriptions.
            If _winkeyProxy Is Nothing Then
                _winkeyProxy = New ClassWinkeyProxyService()
                _winkeyProxy.SetSendCommandDelegate(AddressOf SendCommandAsync)
                AddHandler _winkeyProxy.ProxyStateChanged, AddressOf WinkeyProxy_StateChanged
                AddHandler _winkeyProxy.StatusChanged, AddressOf WinkeyProxy_StatusChanged
            End If

            Await _winkeyProxy.StartAsync(port).ConfigureAwait(False)
        Catch ex As Exception
            ' Failures are only logged; the caller sees no error.
            Debug.WriteLine($"[Winkey Proxy] Failed to start: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Opens the box's Winkey for a Remote Logger CW send. Subscribes to the
    ''' logger bytes and opens <paramref name="port"/>. Returns an empty
    ''' string on success or a human-readable error. If the proxy is already running,
    ''' an error is returned.
    ''' </summary>
    Public Async Function StartLoggerWinkeyProxyAsync(port As String) As Task(Of String)
        If Not IsHardwareConnected Then Return "The BrateNia Box is not connected."
        If _winkeyProxy IsNot Nothing AndAlso _winkeyProxy.IsRunning Then
            Return "The Box's Winkey proxy is already in use."
        End If
        If _winkeyProxy Is Nothing Then
            _winkeyProxy = New ClassWinkeyProxyService()
            _winkeyProxy.SetSendCommandDelegate(AddressOf SendCommandAsync)
            AddHandler _winkeyProxy.ProxyStateChanged, AddressOf WinkeyProxy_StateChanged
            AddHandler _winkeyProxy.StatusChanged, AddressOf WinkeyProxy_StatusChanged
        End If
        ' Removing before adding keeps exactly one subscription, so repeated logger sends never
        ' deliver each byte twice.
        RemoveHandler _winkeyProxy.LoggerBytesReceived, AddressOf WinkeyProxy_LoggerBytes
        AddHandler _winkeyProxy.LoggerBytesReceived, AddressOf WinkeyProxy_LoggerBytes

        ' ok stays False when StartAsync throws, so an exception is reported as the same "could
        ' not be opened" message.
        Dim ok As Boolean
        Try
            ok = Await _winkeyProxy.StartAsync(port).ConfigureAwait(False)
        Catch ex As Exception
        End Try
        Return If(ok, "", $"{port} could not be opened — close Remote Connect's Winkey (or the program holding it) first.")
    End Function

    ''' <summary>
    ''' Releases the box's Winkey after a Remote Logger send.
    ''' </summary>
    Public Async Function StopLoggerWinkeyProxyAsync() As Task
        Dim proxy = _winkeyProxy
        If proxy IsNot Nothing Then
            ' The logger handler is detached before the port is released, so no logger bytes
            ' arrive after the send ends.
            RemoveHandler proxy.LoggerBytesReceived, AddressOf WinkeyProxy_LoggerBytes
            Await StopWinkeyProxyAsync().ConfigureAwait(False)
        End If
    End Function

    ''' <summary>
    ''' Stops the proxy and releases its claim so a desktop client can open the COM port.
    ''' </summary>
    Public Async Function StopWinkeyProxyAsync() As Task
        Dim proxy = _winkeyProxy
        If proxy IsNot Nothing Then
            Try
                Await proxy.StopAsync().ConfigureAwait(False)
            Catch ex As Exception
                Debug.WriteLine($"[Winkey Proxy] Stop error: {ex.Message}")
            End Try
        End If
    End Function

    ''' <summary>
    ''' Applies COM-port settings live, from Settings → General. Saves the
    ''' settings and stops the proxy, then starts it again if the toggle is on;
    ''' otherwise shows the stopped state.
    ''' </summary>
    Public Async Function ApplyWinkeyProxySettingsAsync(enabled As Boolean, comPort As String) As Task
        ' The settings are saved first because StartWinkeyProxyIfEnabledAsync reads the port and
        ' toggle back from the store, not from these arguments.
        ClassGeneralSettingsStore.CwWinkeyProxyEnabled = enabled
        ClassGeneralSettingsStore.CwWinkeyProxyComPort = If(comPort, "").Trim()
        ClassGeneralSettingsStore.Save()

        ' Stopping always comes first, so a changed COM port takes effect on the restart instead
        ' of being skipped as "already running".
        Await StopWinkeyProxyAsync().ConfigureAwait(False)
        If enabled Then
            Await StartWinkeyProxyIfEnabledAsync().ConfigureAwait(False)
        Else
            ' Start is not called here, so the stopped state must be shown explicitly.
            UpdateWinkeyStatusUi(ClassWinkeyProxyService.WinkeyProxyState.Stopped)
        End If
    End Function

    ''' <summary>
    ''' Queries the Box for its current keyer setup by sending AUDIOKEY:SHOW and
    ''' KEYER:SHOW after a short delay. Best-effort; errors are ignored.
    ''' </summary>
    Private Async Function QueryKeyerStatusForPretrainAsync() As Task
        Try
            Await Task.Delay(300)
            Await SendCommandAsync("AUDIOKEY:SHOW")
            Await SendCommandAsync("KEYER:SHOW")
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Queries the Winkey daemon for the current keyer number (KEYER:SHOW) and
    ''' returns the daemon's reply line. Waits up to 30*50ms for the reply; returns
    ''' Nothing on timeout.
    ''' </summary>
    Public Async Function QueryKeyerShowLineAsync() As Task(Of String)
        Try
            ' Cleared before sending so a stale reply from an earlier query is never returned as
            ' this one's answer.
            _lastKnownKeyerShowLine = Nothing
            Await SendCommandAsync("KEYER:SHOW")
            ' This polls at most 30 × 50 ms, about 1.5 s, before giving up and returning Nothing.
            For i As Integer = 1 To 30
                Dim line As String = _lastKnownKeyerShowLine
                If Not line Is Nothing Then Return line
                Await Task.Delay(50)
            Next
        Catch
        End Try
        Return Nothing
    End Function

End Class
End Namespace
