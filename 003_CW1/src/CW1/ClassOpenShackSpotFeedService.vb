Imports System.Net.Http
Imports System.Threading

Namespace CW1

''' <summary>
''' The receive-only OpenShack spot feed: polls the feed URL, which serves the recent spots as
''' cluster lines ("DX de ..."), hands the first answer on as one batch and each line that comes
''' later as a single spot. Events are raised on the polling thread.
''' </summary>
Public Class ClassOpenShackSpotFeedService
    Implements IDisposable

    Public Event LinkStateChanged(source As Object, state As DXClusterLinkState, detail As String)
    Public Event ErrorOccurred(source As Object, message As String)
    Public Event RawLineReceived(source As Object, line As String)
    Public Event SpotReceived(source As Object, spot As DXSpot)
    Public Event SpotBatchReceived(source As Object, spots As List(Of DXSpot))

    Private Shared ReadOnly PollInterval As TimeSpan = TimeSpan.FromSeconds(15)

    Private ReadOnly _http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(15)}
    Private _cts As CancellationTokenSource
    Private _connected As Boolean

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _connected
        End Get
    End Property

    Public Async Function ConnectAsync(feedUrl As String) As Task
        Await DisconnectCoreAsync(raise:=False).ConfigureAwait(False)
        Dim cts As New CancellationTokenSource()
        _cts = cts
        RaiseEvent LinkStateChanged(Me, DXClusterLinkState.Connecting, "Connecting to the spot feed...")
        Dim lines As String()
        Try
            lines = Await FetchAsync(feedUrl).ConfigureAwait(False)
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, $"Spot feed unreachable: {ex.Message}")
            RaiseEvent LinkStateChanged(Me, DXClusterLinkState.Disconnected, "Spot feed unreachable.")
            Return
        End Try
        If cts.IsCancellationRequested Then Return
        _connected = True
        RaiseEvent LinkStateChanged(Me, DXClusterLinkState.Ready, "spot feed")
        Dim seen As New HashSet(Of String)(lines)
        Dim batch As New List(Of DXSpot)()
        For Each line In lines
            RaiseEvent RawLineReceived(Me, line)
            Dim spot = ClassDXClusterService.ParseSpotLine(line)
            If spot IsNot Nothing Then spot.Source = "FEED" : batch.Add(spot)
        Next
        RaiseEvent SpotBatchReceived(Me, batch)
        Task.Run(Function() PollLoopAsync(feedUrl, seen, cts.Token))
    End Function

    Private Async Function FetchAsync(feedUrl As String) As Task(Of String())
        Dim text = Await _http.GetStringAsync(feedUrl).ConfigureAwait(False)
        Return text.Split(ChrW(10)).Select(Function(l) l.TrimEnd(ChrW(13))).Where(Function(l) l.Trim().Length > 0).ToArray()
    End Function

    Private Async Function PollLoopAsync(feedUrl As String, seen As HashSet(Of String), ct As CancellationToken) As Task
        Do
            Try
                Await Task.Delay(PollInterval, ct).ConfigureAwait(False)
                Dim lines = Await FetchAsync(feedUrl).ConfigureAwait(False)
                If ct.IsCancellationRequested Then Return
                For Each line In lines.Where(Function(l) seen.Add(l))
                    RaiseEvent RawLineReceived(Me, line)
                    Dim spot = ClassDXClusterService.ParseSpotLine(line)
                    If spot IsNot Nothing Then spot.Source = "FEED" : RaiseEvent SpotReceived(Me, spot)
                Next
            Catch ex As OperationCanceledException When ct.IsCancellationRequested
                Return
            Catch ex As Exception
                ' A failed poll ends the link; the window's auto-reconnect takes it from there.
                _connected = False
                RaiseEvent ErrorOccurred(Me, $"Spot feed lost: {ex.Message}")
                RaiseEvent LinkStateChanged(Me, DXClusterLinkState.Disconnected, "Spot feed lost.")
                Return
            End Try
        Loop
    End Function

    Public Function DisconnectAsync() As Task
        Return DisconnectCoreAsync(raise:=True)
    End Function

    Private Function DisconnectCoreAsync(raise As Boolean) As Task
        _cts?.Cancel()
        _cts = Nothing
        Dim was = _connected
        _connected = False
        If raise AndAlso was Then RaiseEvent LinkStateChanged(Me, DXClusterLinkState.Disconnected, "Disconnected")
        Return Task.CompletedTask
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        DisconnectCoreAsync(raise:=False)
        _http.Dispose()
    End Sub

End Class

End Namespace
