Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace CW1
''' <summary>
''' Listens for the QSOs a logger broadcasts over UDP (ADIF records, N1MM+ contactinfo) and uploads
''' each to Wavelog with the configured URL, API key and station profile. Status and keep-alive
''' packets are ignored (noted once). A port that is taken is reported, not stolen.
''' </summary>
Public Class ClassWavelogQsoUdpListener
    Implements IDisposable

    Public Event QsoProcessed(result As WavelogQsoResult)
    Public Event StatusChanged(message As String)

    Private ReadOnly _sync As New Object()
    Private _client As UdpClient
    Private _baseUrl As String = ""
    Private _apiKey As String = ""
    Private _stationProfileId As String = ""
    Private _keepAliveNoted As Boolean

    Public ReadOnly Property IsRunning As Boolean
        Get
            SyncLock _sync
                Return _client IsNot Nothing
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ListenPort As Integer

    ''' <summary>Where and as whom the contacts are uploaded.</summary>
    Public Sub UpdateConfig(baseUrl As String, apiKey As String, stationProfileId As String)
        SyncLock _sync
            _baseUrl = If(baseUrl, "").Trim()
            _apiKey = If(apiKey, "").Trim()
            _stationProfileId = If(stationProfileId, "").Trim()
        End SyncLock
    End Sub

    ''' <summary>Listens on the address and port, leaving the port it listened on before.</summary>
    Public Sub Start(address As IPAddress, port As Integer)
        Dim client As UdpClient
        Try
            Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            socket.ExclusiveAddressUse = True
            socket.Bind(New IPEndPoint(address, port))
            client = New UdpClient() With {.Client = socket}
        Catch ex As SocketException
            RaiseEvent StatusChanged($"Wavelog QSO listener cannot bind UDP port {port}: {ex.Message}")
            Return
        End Try
        StopListening()
        SyncLock _sync
            _client = client
            _ListenPort = port
        End SyncLock
        RaiseEvent StatusChanged($"Wavelog QSO listener on UDP port {port}")
        ReceiveLoopAsync(client)
    End Sub

    Private Sub StopListening()
        Dim old As UdpClient
        SyncLock _sync
            old = _client
            _client = Nothing
        End SyncLock
        If old IsNot Nothing Then old.Close()
    End Sub

    Private Async Sub ReceiveLoopAsync(client As UdpClient)
        While True
            Dim received As UdpReceiveResult
            Try
                received = Await client.ReceiveAsync()
            Catch ex As Exception
                Exit While
            End Try
            Dim text = Encoding.UTF8.GetString(received.Buffer)
            Dim ignored = Task.Run(Function() ProcessAsync(text))
        End While
    End Sub

    Private Async Function ProcessAsync(text As String) As Task
        Dim fields As List(Of KeyValuePair(Of String, String))
        Try
            fields = ClassWavelogQsoService.ContactFields(text)
        Catch ex As Exception
            fields = Nothing
        End Try
        If fields Is Nothing Then
            Dim first As Boolean
            SyncLock _sync
                first = Not _keepAliveNoted
                _keepAliveNoted = True
            End SyncLock
            If first Then RaiseEvent StatusChanged("Wavelog QSO listener: status or keep-alive packets are ignored")
            Return
        End If
        Dim value = Function(name As String) If(fields.LastOrDefault(Function(f) f.Key = name).Value, "")
        Dim result As New WavelogQsoResult With {.Call = value("CALL"), .Band = value("BAND"), .Mode = value("MODE"),
            .RstSent = value("RST_SENT"), .RstRcvd = value("RST_RCVD"), .TimeOn = value("TIME_ON")}
        Dim url, key, station As String
        SyncLock _sync
            url = _baseUrl : key = _apiKey : station = _stationProfileId
        End SyncLock
        If url.Length = 0 OrElse key.Length = 0 OrElse station.Length = 0 Then
            result.Reason = "Wavelog upload not configured (URL, API key and station profile are needed)"
        Else
            Dim upload = Await ClassWavelogQsoService.UploadAdifAsync(url, key, station, ClassWavelogQsoService.BuildAdif(fields))
            result.Success = upload.Success
            result.Reason = upload.Reason
        End If
        RaiseEvent QsoProcessed(result)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopListening()
    End Sub

End Class
End Namespace
