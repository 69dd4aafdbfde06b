Imports System.Net.Sockets
Imports CW1

''' <summary>The DX Arena window and its companions: the logger's telnet cluster.</summary>
Public Class ArenaWindowTests

    ''' <summary>A telnet client on the arena's cluster port logs in and receives the arena's
    ''' spots as skimmer lines.</summary>
    <Fact>
    Public Sub TelnetClientReceivesTheArenasSpots()
        Using server As New ClassArenaClusterServer() With {.Spotter = "DL1ARENA-#"}
            Dim failure As String = ""
            Assert.True(server.Start(0, failure), failure)
            Using client As New TcpClient("localhost", server.Port)
                Dim stream = client.GetStream()
                stream.ReadTimeout = 5000
                Dim deadline = Date.UtcNow.AddSeconds(5)
                Do While server.ClientCount = 0 AndAlso Date.UtcNow < deadline
                    Threading.Thread.Sleep(20)
                Loop
                server.Publish({New ClassArenaClusterServer.SkimmerReport With {.Callsign = "OH2XYZ", .Hz = 14025100, .SnrDb = 21, .Wpm = 28}}, Date.UtcNow)
                Dim received As New Text.StringBuilder()
                Dim buffer(4095) As Byte
                Do While Not received.ToString().Contains("OH2XYZ") AndAlso Date.UtcNow < deadline
                    Dim n = stream.Read(buffer, 0, buffer.Length)
                    If n <= 0 Then Exit Do
                    received.Append(Text.Encoding.ASCII.GetString(buffer, 0, n))
                Loop
                Dim spotLine = received.ToString().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(Function(l) l.Contains("OH2XYZ"))
                Assert.NotNull(spotLine)
                Assert.StartsWith("DX de DL1ARENA-#:", spotLine)
                Assert.Contains("14025.1", spotLine)
            End Using
        End Using
    End Sub
End Class
