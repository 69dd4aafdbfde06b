Imports System.Net.Sockets
Imports System.Text

Namespace CW1
''' <summary>
''' The OpenShack Box in network mode: one TCP link carrying the Box's command lines both ways.
''' With AuthenticateOnConnect the Box must first name itself (FW:SHOW / MAC:SHOW answered with
''' its "&lt;MAC ...&gt;" line) before the link counts as connected.
''' </summary>
Public Class ClassNetwork
    Private Const AuthenticationTimeoutMs As Integer = 3000

    Public Event DataReceived(data As String)
    Public Event ConnectionStatusChanged(isConnected As Boolean)
    Public Event ErrorOccurred(message As String)

    Public Property AuthenticateOnConnect As Boolean

    Private _client As TcpClient
    Private _stream As NetworkStream
    Private _connected As Boolean

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _connected AndAlso _client IsNot Nothing AndAlso _client.Connected
        End Get
    End Property

    Public Async Function ConnectAsync(host As String, port As Integer) As Task
        Disconnect()
        Dim client As New TcpClient() With {.NoDelay = True}
        Try
            Await client.ConnectAsync(host.Trim(), port).ConfigureAwait(False)
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ArgumentException
            client.Close()
            RaiseEvent ErrorOccurred($"Box at {host}:{port} not reachable: {ex.Message}")
            RaiseEvent ConnectionStatusChanged(False)
            Return
        End Try
        _client = client
        _stream = client.GetStream()
        Dim identified As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim reader = Task.Run(Function() ReadLinesAsync(_stream, identified))
        If AuthenticateOnConnect Then
            Await WriteRawAsync("FW:SHOW" & vbCrLf & "MAC:SHOW" & vbCrLf).ConfigureAwait(False)
            If Await Task.WhenAny(identified.Task, Task.Delay(AuthenticationTimeoutMs)).ConfigureAwait(False) IsNot identified.Task Then
                RaiseEvent ErrorOccurred($"The device at {host}:{port} did not name itself as an OpenShack Box.")
                Disconnect()
                Return
            End If
        End If
        _connected = True
        RaiseEvent ConnectionStatusChanged(True)
    End Function

    Private Async Function ReadLinesAsync(stream As NetworkStream, identified As TaskCompletionSource(Of Boolean)) As Task
        Dim buffer(4095) As Byte
        Dim pending As New StringBuilder()
        Try
            Do
                Dim n = Await stream.ReadAsync(buffer, 0, buffer.Length).ConfigureAwait(False)
                If n <= 0 Then Exit Do
                pending.Append(Encoding.ASCII.GetString(buffer, 0, n))
                Dim text = pending.ToString()
                Dim lastBreak = text.LastIndexOf(ChrW(10))
                If lastBreak < 0 Then Continue Do
                pending.Remove(0, lastBreak + 1)
                For Each line In text.Substring(0, lastBreak).Split(ChrW(10))
                    Dim trimmed = line.Trim()
                    If trimmed.Length = 0 Then Continue For
                    If trimmed.StartsWith("<MAC ") Then identified.TrySetResult(True)
                    RaiseEvent DataReceived(trimmed)
                Next
            Loop
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
        If ReferenceEquals(stream, _stream) AndAlso _connected Then
            _connected = False
            RaiseEvent ConnectionStatusChanged(False)
        End If
    End Function

    Public Async Function WriteAsync(text As String) As Task
        If Not IsConnected Then
            RaiseEvent ErrorOccurred("The Box is not connected.")
            Return
        End If
        Await WriteRawAsync(text).ConfigureAwait(False)
    End Function

    Private Async Function WriteRawAsync(text As String) As Task
        Dim bytes = Encoding.ASCII.GetBytes(If(text, ""))
        Try
            Await _stream.WriteAsync(bytes, 0, bytes.Length).ConfigureAwait(False)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
            RaiseEvent ErrorOccurred("Writing to the Box failed: " & ex.Message)
        End Try
    End Function

    Public Sub Disconnect()
        Dim wasConnected = _connected
        _connected = False
        _stream = Nothing
        _client?.Close()
        _client = Nothing
        If wasConnected Then RaiseEvent ConnectionStatusChanged(False)
    End Sub
End Class
End Namespace
