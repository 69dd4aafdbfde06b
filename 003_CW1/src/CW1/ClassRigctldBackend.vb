Imports System.Net.Sockets

Namespace CW1
''' <summary>
''' The transport under the command hub: it writes the hub's command bytes to rigctld. A TCP
''' backend (Connect) also reads rigctld's answers into the hub.
''' </summary>
Public Class ClassRigctldBackend
    Private ReadOnly _send As Action(Of Byte())
    Private _client As TcpClient

    Public ReadOnly Property Name As String

    Public Sub New(name As String, send As Action(Of Byte()))
        Me.Name = name
        _send = send
    End Sub

    Public Sub Send(data As Byte())
        _send(data)
    End Sub

    ''' <summary>Connects to rigctld at host:port, attaches the link to the hub and reports it ready.</summary>
    Public Shared Async Function ConnectAsync(hub As ClassRigctldCommandHub, host As String, port As Integer) As Task(Of ClassRigctldBackend)
        Dim client As New TcpClient() With {.NoDelay = True}
        Await client.ConnectAsync(host, port).ConfigureAwait(False)
        Dim stream = client.GetStream()
        Dim backend As New ClassRigctldBackend($"rigctld {host}:{port}", Sub(data) stream.Write(data, 0, data.Length)) With {._client = client}
        hub.AttachBackend(backend)
        Dim reader = Task.Run(Async Function()
                                  Dim buffer(4095) As Byte
                                  Try
                                      Do
                                          Dim count = Await stream.ReadAsync(buffer, 0, buffer.Length).ConfigureAwait(False)
                                          If count <= 0 Then Exit Do
                                          hub.HandleInboundData(buffer.Take(count).ToArray())
                                      Loop
                                  Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
                                  End Try
                              End Function)
        hub.NotifyTransportReady()
        Return backend
    End Function

    Public Sub Close()
        _client?.Close()
    End Sub
End Class
End Namespace
