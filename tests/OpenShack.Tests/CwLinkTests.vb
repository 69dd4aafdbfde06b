Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports CW1

''' <summary>CW Link: the operator's keying reaching the station over the link.</summary>
Public Class CwLinkTests

    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>A client and a host linked over loopback: the keyed text and PTT arrive.</summary>
    <Fact>
    Public Async Function LinkCarriesKeyingAndPtt() As Task
        Dim port = FreePort()
        Using host As New ClassB2bHostService(port, "secret", "windows-box"),
              client As New ClassB2bClientService("127.0.0.1", port, "secret")
            Dim text As New Text.StringBuilder()
            Dim marks As Integer, ptt As Boolean
            Dim done As New ManualResetEventSlim(False)
            AddHandler host.TimingReceived, Sub(type As Integer, us As Long)
                                                If type = 0 Then Interlocked.Increment(marks)
                                            End Sub
            AddHandler host.TextReceived, Sub(t As String)
                                              SyncLock text : text.Append(t) : End SyncLock
                                          End Sub
            AddHandler host.PttChanged, Sub(isOn As Boolean)
                                            ptt = isOn
                                            done.Set()
                                        End Sub
            Assert.Equal("", host.Start())
            Assert.Equal("", Await client.ConnectAsync())
            Assert.Equal("windows-box", client.RemoteStationType)
            Await client.SendTextAsync("CQ K", 25)
            Await client.SetPttAsync(True)
            Assert.True(done.Wait(5000), "PTT did not arrive")
            Assert.True(ptt)
            Assert.Equal(11, marks)
            Assert.Equal("CQ K", text.ToString())
        End Using
    End Function

    ''' <summary>A wrong link password and a port with no station each give their own error.</summary>
    <Fact>
    Public Async Function RefusedLinksSayWhy() As Task
        Dim port = FreePort()
        Using host As New ClassB2bHostService(port, "secret", "windows-box")
            Assert.Equal("", host.Start())
            Using client As New ClassB2bClientService("127.0.0.1", port, "guess")
                Assert.Equal("The station refused the link password.", Await client.ConnectAsync())
                Assert.False(client.IsConnected)
            End Using
        End Using
        Using client As New ClassB2bClientService("127.0.0.1", port, "secret")
            Assert.StartsWith("Could not reach the station at 127.0.0.1:" & port, Await client.ConnectAsync())
        End Using
    End Function

    ''' <summary>The FlexRadio path: text and a keyed element reach the radio's port as commands.</summary>
    <Fact>
    Public Async Function FlexKeyerSendsCwCommands() As Task
        Dim radio As New TcpListener(IPAddress.Loopback, 0)
        radio.Start()
        Dim port = DirectCast(radio.LocalEndpoint, IPEndPoint).Port
        Using flex As New ClassFlexKeyerService("127.0.0.1", port)
            Dim accepting = radio.AcceptTcpClientAsync()
            Assert.Equal("", Await flex.ConnectAsync())
            Using client = Await accepting
                Await flex.SendTextAsync("CQ")
                flex.QueueTiming(0, 50000)
                Dim reader As New IO.StreamReader(client.GetStream())
                Assert.Equal("C1|cwx send ""CQ""", Await reader.ReadLineAsync())
                Assert.Equal("C2|cw key 1", Await reader.ReadLineAsync())
                Assert.Equal("C3|cw key 0", Await reader.ReadLineAsync())
            End Using
        End Using
        radio.Stop()
    End Function

End Class
