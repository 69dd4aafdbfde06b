Imports System.Net
Imports System.Net.Sockets

''' <summary>PRINERIO hands its command line to the Keyer's receiver as one UDP datagram.</summary>
<Collection("UDP 50444")>
Public Class PrinerioTests

    <Fact>
    Public Sub CommandLineArrivesAsOneDatagramOn50444()
        Using listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 50444))
            listener.Client.ReceiveTimeout = 5000
            PRINERIO.Program.Main(New String() {"CW", "CQ TEST"})
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim data = listener.Receive(from)
            Assert.Equal("CW CQ TEST", Text.Encoding.UTF8.GetString(data))
        End Using
    End Sub

End Class
