Imports System.Net.Sockets

Namespace CW1
''' <summary>
''' The TCP link of a radio keyed over its control port: connecting, disconnecting, writing one
''' command at a time and reading the radio's own answers, which are dropped. The radio's name
''' and the framing of a command come from the keyer.
''' </summary>
Public MustInherit Class ClassTcpKeyerServiceBase
    Implements IDisposable

    Public Event Log(message As String)
    Public Event StateChanged(connected As Boolean, detail As String)

    Private ReadOnly _host As String
    Private ReadOnly _port As Integer
    Private ReadOnly _radioName As String
    Private _client As TcpClient
    Private _writer As IO.StreamWriter
    Private ReadOnly _lineWriter As New ClassLinkLineWriter()

    Protected Sub New(host As String, port As Integer, radioName As String)
        _host = If(host, "")
        _port = port
        _radioName = radioName
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _writer IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property Endpoint As String
        Get
            Return String.Format("{0}:{1}", _host, _port)
        End Get
    End Property

    ''' <summary>Connects; returns "" or the reason it could not.</summary>
    Public Async Function ConnectAsync() As Task(Of String)
        Disconnect()
        If _host = "" Then Return String.Format("Enter the {0}'s address.", _radioName)
        Dim client As New TcpClient() With {.NoDelay = True}
        Try
            Await client.ConnectAsync(_host, _port).ConfigureAwait(False)
        Catch ex As SocketException
            client.Dispose()
            Return String.Format("Could not reach the {0} at {1} ({2}).", _radioName, Endpoint, ex.Message)
        End Try
        _client = client
        _writer = New IO.StreamWriter(client.GetStream(), New Text.UTF8Encoding(False)) With {.NewLine = vbLf}
        OnConnected()
        Dim unused = Task.Run(Function() ReadLoopAsync(client))
        RaiseEvent StateChanged(True, Endpoint)
        Return ""
    End Function

    Public Sub Disconnect()
        Dim client = _client
        _client = Nothing
        _writer = Nothing
        OnDisconnecting()
        If client Is Nothing Then Return
        Try : client.Dispose() : Catch : End Try
        RaiseEvent StateChanged(False, Endpoint)
    End Sub

    ''' <summary>Runs once the link is up, before the state is reported.</summary>
    Protected Overridable Sub OnConnected()
    End Sub

    ''' <summary>Runs on every Disconnect, also when no link was up.</summary>
    Protected Overridable Sub OnDisconnecting()
    End Sub

    ''' <summary>The text that goes out for a command; called one command at a time.</summary>
    Protected Overridable Function Frame(command As String) As String
        Return command
    End Function

    Protected Function SendCommandAsync(command As String) As Task
        Return _lineWriter.WriteAsync(_writer, Function() Frame(command), Sub(ex) RaiseEvent Log(_radioName & ": " & ex.Message))
    End Function

    Private Async Function ReadLoopAsync(client As TcpClient) As Task
        Try
            Dim reader As New IO.StreamReader(client.GetStream())
            Dim buffer(255) As Char
            While Await reader.ReadAsync(buffer, 0, buffer.Length).ConfigureAwait(False) > 0
            End While
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
        If ReferenceEquals(_client, client) Then
            RaiseEvent Log(String.Format("The {0} closed the connection.", _radioName))
            Disconnect()
        End If
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Disconnect()
    End Sub

End Class
End Namespace
