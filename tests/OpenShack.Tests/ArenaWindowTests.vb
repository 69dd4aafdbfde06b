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

    ''' <summary>The window's rules: a prefix is complete once a digit follows a letter; a knob
    ''' chord tunes one, five or ten STEPs (the button none); the meter reads S9 key down, nothing
    ''' in the own over's gaps, the detector otherwise; a blank QTH goes out as MY QTH.</summary>
    <Fact>
    Public Sub WindowRules()
        Assert.True({"K1LT", "LT1", "4X4AB", "3DA0RS", "1A0KM"}.All(AddressOf FormContestArena.HasCompletePrefix))
        Assert.False({"LT", "1LT", "K", ""}.Any(AddressOf FormContestArena.HasCompletePrefix))
        Assert.Equal({0, -1, 1, -10, 10, -5, 5}, Enumerable.Range(0, 7).Select(AddressOf FormContestArena.VfoKnobClicks).ToArray())
        Dim s5 = ClassQsoContentGenerator.AmplitudeForSUnits(5.0)
        Assert.Equal(0.833, FormContestArena.MeterReading(s5, True, True))
        Assert.Equal(0.0, FormContestArena.MeterReading(s5, False, True))
        Assert.InRange(FormContestArena.MeterReading(s5, False, False), 0.4528, 0.4728)
        Dim styles = QsoStyleDefinition.BuiltInStyles()
        Assert.Equal("MY QTH", FormContestArena.QsoOwnQth(styles.Single(Function(st) st.Id = "standard"), "  "))
        Assert.Equal("DM/BW-001", FormContestArena.QsoOwnQth(styles.Single(Function(st) st.Id = "sota"), "dm/bw-001"))
        Assert.Equal("", FormContestArena.QsoOwnQth(styles.Single(Function(st) st.Id = "rst"), ""))
    End Sub
End Class
