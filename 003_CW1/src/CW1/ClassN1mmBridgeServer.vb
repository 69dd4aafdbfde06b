Imports System.IO
Imports System.IO.Pipes
Imports System.Threading

Namespace CW1
''' <summary>
''' OpenShack's end of the N1MM+ bridge: the pipe server that the bridge (002_MorseRunnerStub,
''' installed as N1MM+'s morserunner4.exe) connects to, one connection per emulated radio. A
''' connection opens with "HELLO r1" or "HELLO r2"; every later line is a verb and its argument
''' ("KEY F1", "WPM 32", "CALL DL1ABC", "START CQWW", "BC QRN 5", "AUDIO 800", ...). Events are
''' raised on the connection's own thread, so handlers marshal before touching controls.
''' SendTx tells the bridges whether DX Arena's transmitter is on ("TX 1" / "TX 0").
''' </summary>
Public NotInheritable Class ClassN1mmBridgeServer

    Public Const PipeName As String = "OpenShack.N1MMBridge"

    Public Event ClientConnected(radio As String)
    Public Event ClientDisconnected(radio As String)
    Public Event CommandReceived(radio As String, verb As String, arg As String)

    Private ReadOnly _clients As New List(Of StreamWriter)
    Private _cts As CancellationTokenSource
    ' The instance waiting for the next bridge; disposing it ends the wait.
    Private _listening As NamedPipeServerStream

    Public Sub StartServer()
        StopServer()
        _cts = New CancellationTokenSource()
        Dim token = _cts.Token
        Dim acceptThread = New Thread(Sub() AcceptLoop(token)) With {.IsBackground = True, .Name = "N1MMBridge"}
        acceptThread.Start()
    End Sub

    ''' <summary>Stops listening and closes every bridge connection.</summary>
    Public Sub StopServer()
        Dim open As StreamWriter()
        SyncLock _clients
            _cts?.Cancel()
            _cts = Nothing
            _listening?.Dispose()
            _listening = Nothing
            open = _clients.ToArray()
            _clients.Clear()
        End SyncLock
        For Each w In open
            Try : w.Dispose() : Catch : End Try
        Next
    End Sub

    ''' <summary>Tells every connected bridge whether DX Arena is transmitting.</summary>
    Public Sub SendTx(transmitting As Boolean)
        Dim open As StreamWriter()
        SyncLock _clients
            open = _clients.ToArray()
        End SyncLock
        For Each w In open
            Try
                SyncLock w
                    w.WriteLine(If(transmitting, "TX 1", "TX 0"))
                End SyncLock
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
                ' That bridge has gone; its reader ends the connection.
            End Try
        Next
    End Sub

    Private Sub AcceptLoop(token As CancellationToken)
        While Not token.IsCancellationRequested
            Dim pipe As NamedPipeServerStream
            Try
                SyncLock _clients
                    If token.IsCancellationRequested Then Return
                    pipe = New NamedPipeServerStream(PipeName, PipeDirection.InOut,
                                                     NamedPipeServerStream.MaxAllowedServerInstances,
                                                     PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
                    _listening = pipe
                End SyncLock
                pipe.WaitForConnection()
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
                ' Stopped, or the pipe could not be opened.
                Return
            End Try
            SyncLock _clients
                If _listening Is pipe Then _listening = Nothing
            End SyncLock
            Dim connected = pipe
            Dim clientThread = New Thread(Sub() Serve(connected, token)) With {.IsBackground = True, .Name = "N1MMBridgeClient"}
            clientThread.Start()
        End While
    End Sub

    Private Sub Serve(pipe As NamedPipeServerStream, token As CancellationToken)
        Dim utf8 = New Text.UTF8Encoding(False)
        Dim writer = New StreamWriter(pipe, utf8) With {.AutoFlush = True}
        Dim radio = ""
        Try
            Dim reader = New StreamReader(pipe, utf8)
            Dim hello = reader.ReadLine()
            If hello Is Nothing OrElse Not hello.StartsWith("HELLO ", StringComparison.Ordinal) Then Return
            radio = hello.Substring(6).Trim()
            SyncLock _clients
                If token.IsCancellationRequested Then Return
                _clients.Add(writer)
            End SyncLock
            RaiseEvent ClientConnected(radio)
            Dim line = reader.ReadLine()
            While line IsNot Nothing
                Dim space = line.IndexOf(" "c)
                RaiseEvent CommandReceived(radio, If(space < 0, line, line.Substring(0, space)),
                                           If(space < 0, "", line.Substring(space + 1)))
                line = reader.ReadLine()
            End While
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
            ' The bridge closed the pipe, or the server stopped.
        Finally
            Dim wasOpen As Boolean
            SyncLock _clients
                wasOpen = _clients.Remove(writer)
            End SyncLock
            Try : writer.Dispose() : Catch : End Try
            If wasOpen Then RaiseEvent ClientDisconnected(radio)
        End Try
    End Sub
End Class
End Namespace
