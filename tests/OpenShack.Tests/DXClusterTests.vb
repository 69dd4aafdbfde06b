Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports CW1

''' <summary>The DX cluster client, the band plan and the country and locator data it rests on.</summary>
Public Class DXClusterTests

    ''' <summary>A loopback node asks for a login, then sends spot lines: the service logs in with the
    ''' callsign and hands on each spot with its band and mode from the frequency.</summary>
    <Fact>
    Public Sub ServiceLogsInAndParsesSpotLines()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim loginSeen As String = Nothing
        Dim node = Task.Run(Sub()
                                Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                                    Dim send = Sub(s As String)
                                                   Dim b = Encoding.ASCII.GetBytes(s)
                                                   stream.Write(b, 0, b.Length)
                                               End Sub
                                    send("login: ")
                                    Dim buf(63) As Byte
                                    loginSeen = Encoding.ASCII.GetString(buf, 0, stream.Read(buf, 0, buf.Length)).Trim()
                                    send("DX de DL2CC:     14025.0  K1ABC        CQ TEST                        1234Z" & vbCrLf)
                                    send("DX de G4ABC:     21074.0  VK2DEF       FT8 -12 dB                     1236Z JO01" & vbCrLf)
                                    Thread.Sleep(2000)
                                End Using
                            End Sub)
        Dim spots As New List(Of DXSpot)
        Dim states As New List(Of DXClusterLinkState)
        Using service As New ClassDXClusterService()
            AddHandler service.SpotReceived, Sub(s, spot) spots.Add(spot)
            AddHandler service.LinkStateChanged, Sub(s, state, detail) states.Add(state)
            service.ConnectAsync("127.0.0.1", port, "dl1xyz").Wait(5000)
            Dim deadline = Date.UtcNow.AddSeconds(5)
            While spots.Count < 2 AndAlso Date.UtcNow < deadline
                Thread.Sleep(20)
            End While
            Assert.True(service.IsSessionReady)
        End Using
        listener.Stop()
        Assert.Equal("DL1XYZ", loginSeen)
        Assert.Equal({DXClusterLinkState.Connecting, DXClusterLinkState.Authenticating, DXClusterLinkState.Ready}, states.Take(3).ToArray())
        Assert.Equal(2, spots.Count)
        Assert.Equal("K1ABC", spots(0).DXCall)
        Assert.Equal("DL2CC", spots(0).Spotter)
        Assert.Equal(14025000L, spots(0).FrequencyHz)
        Assert.Equal("20m", spots(0).Band)
        Assert.Equal("CW", spots(0).Mode)
        Assert.Equal("EU", spots(0).SpotterContinent)
        Assert.Equal("15m", spots(1).Band)
        Assert.Equal("DIGI", spots(1).Mode)
    End Sub

    <Fact>
    Public Sub RefusedConnectionReportsTheErrorAndDisconnects()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim errors As New List(Of String)
        Dim last As DXClusterLinkState = DXClusterLinkState.Ready
        Using service As New ClassDXClusterService()
            AddHandler service.ErrorOccurred, Sub(s, m) errors.Add(m)
            AddHandler service.LinkStateChanged, Sub(s, state, d) last = state
            service.ConnectAsync("127.0.0.1", port, "DL1XYZ").Wait(5000)
            Assert.False(service.IsConnected)
        End Using
        Assert.Single(errors)
        Assert.Equal(DXClusterLinkState.Disconnected, last)
    End Sub

    ''' <summary>The window lists the host station's spots and filters them by DX call; a wildcard
    ''' filter still being typed, such as an unclosed [, shows no spot.</summary>
    <Fact>
    Public Sub WindowFiltersSpotsByDxCall()
        SelfTestReport.OnOwnUiThread(
            Sub()
                Using window As New FormDXCluster()
                    window.Show()
                    window.ApplyHostSpotSnapshot("", {("EA1ABC", 14025000L, 10, 25), ("DL1XYZ", 7012000L, 8, 22)})
                    Assert.Equal(2, window.LvSpots.Items.Count)
                    window.TxtFilterDXCall.Text = "EA*"
                    window.ApplyHostSpotSnapshot("", {("EA1ABC", 14025000L, 10, 25), ("DL1XYZ", 7012000L, 8, 22), ("EA2XYZ", 3520000L, 6, 20)})
                    Assert.Equal({"EA1ABC", "EA2XYZ"}, window.LvSpots.Items.Cast(Of Windows.Forms.ListViewItem)().Select(Function(i) i.SubItems(1).Text).OrderBy(Function(c) c).ToArray())
                    window.TxtFilterDXCall.Text = "EA*["
                    window.ApplyHostSpotSnapshot("", {("EA1ABC", 14025000L, 10, 25), ("DL1XYZ", 7012000L, 8, 22)})
                    Assert.Empty(window.LvSpots.Items)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub CountryFileResolvesPrefixesPortablesAndExactCalls()
        Dim cty = ClassCtyDat.Instance
        Assert.True(cty.Resolve("DL2CC").Resolved)
        Assert.Equal("DL", cty.Resolve("DL2CC").DxccPrefix)
        Assert.Equal(14, cty.Resolve("DL2CC").CqZone)
        Assert.Equal("K", cty.Resolve("W1AW/P").DxccPrefix)
        Assert.Equal("DL", cty.Resolve("DL/W1AW").DxccPrefix)
        Assert.True(cty.Resolve("DL/W1AW").IsPortable)
        Assert.Equal(31, cty.Resolve("KH6LT").CqZone)
        Assert.True(cty.Resolve("W1AW/MM").NoDxcc)
        Assert.False(cty.Resolve("QQ0QQ").Resolved)
        Assert.True(cty.IsMainDxccPrefix("DL"))
        Assert.False(cty.IsMainDxccPrefix("HQ"))
    End Sub

    <Fact>
    Public Sub LocatorsGiveDistanceAndEurope()
        Dim lat, lon As Double
        Assert.True(ClassMaidenhead.TryToLatLon("JN58TD", lat, lon))
        Assert.Equal("JN58TD", ClassMaidenhead.FromLatLon(lat, lon))
        Assert.InRange(ClassMaidenhead.DistanceKm("JN48WM", "KO85UR"), 2000, 2100)
        Assert.True(ClassMaidenhead.IsEuropean("JN58TD"))
        Assert.False(ClassMaidenhead.IsEuropean("FN31PR"))
        Assert.False(ClassMaidenhead.TryToLatLon("ZZ99", lat, lon))
        ClassMaidenhead.DestinationPoint(0, 0, 111.195, 90, lat, lon)
        Assert.InRange(lon, 0.99, 1.01)
    End Sub

End Class
