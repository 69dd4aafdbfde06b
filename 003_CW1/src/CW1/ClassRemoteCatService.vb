Imports System.IO.Ports
Imports System.Net.Sockets

Namespace CW1
''' <summary>
''' The host's CAT link to the radio, over a serial port or a TCP bridge: bytes from the radio
''' are raised as CatBytesOutbound (they go out to the client), bytes from the client are written
''' to the radio with WriteInboundBytes.
''' </summary>
Public Class ClassRemoteCatService

    Public Event CatBytesOutbound(bytes() As Byte)
    Public Event CatStatusChanged(message As String)

    Private _port As SerialPort
    Private _tcp As TcpClient

    Public Function IsHostComConnected() As Boolean
        Return _port IsNot Nothing AndAlso _port.IsOpen
    End Function

    Public Function IsHostTcpConnected() As Boolean
        Return _tcp IsNot Nothing AndAlso _tcp.Connected
    End Function

    Public Function ConnectHostCom(portName As String, baudRate As Integer) As Boolean
        DisconnectAll()
        Try
            Dim port As New SerialPort(portName, baudRate)
            AddHandler port.DataReceived, Sub(sender, e)
                                              Dim buffer(port.BytesToRead - 1) As Byte
                                              Dim count = port.Read(buffer, 0, buffer.Length)
                                              If count > 0 Then RaiseEvent CatBytesOutbound(buffer.Take(count).ToArray())
                                          End Sub
            port.Open()
            _port = port
            RaiseEvent CatStatusChanged($"CAT on {portName} at {baudRate} Bd.")
            Return True
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
            RaiseEvent CatStatusChanged($"CAT port {portName} failed: {ex.Message}")
            Return False
        End Try
    End Function

    Public Function ConnectHostTcp(host As String, port As Integer) As Boolean
        DisconnectAll()
        Try
            Dim client As New TcpClient()
            client.Connect(host, port)
            _tcp = client
            Dim stream = client.GetStream()
            Task.Run(Async Function()
                         Dim buffer(4095) As Byte
                         Try
                             Do
                                 Dim count = Await stream.ReadAsync(buffer, 0, buffer.Length).ConfigureAwait(False)
                                 If count <= 0 Then Exit Do
                                 RaiseEvent CatBytesOutbound(buffer.Take(count).ToArray())
                             Loop
                         Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
                         End Try
                         RaiseEvent CatStatusChanged($"CAT bridge {host}:{port} closed.")
                     End Function)
            RaiseEvent CatStatusChanged($"CAT on {host}:{port}.")
            Return True
        Catch ex As SocketException
            RaiseEvent CatStatusChanged($"CAT bridge {host}:{port} failed: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>Writes the client's CAT bytes to the radio.</summary>
    Public Sub WriteInboundBytes(bytes() As Byte)
        Try
            If IsHostComConnected() Then
                _port.Write(bytes, 0, bytes.Length)
            ElseIf IsHostTcpConnected() Then
                _tcp.GetStream().Write(bytes, 0, bytes.Length)
            End If
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is InvalidOperationException
            RaiseEvent CatStatusChanged("CAT write failed: " & ex.Message)
        End Try
    End Sub

    Public Sub DisconnectAll()
        _port?.Close()
        _port = Nothing
        _tcp?.Close()
        _tcp = Nothing
    End Sub
End Class
End Namespace
