Imports System.Net.Sockets

Module Program
    Sub Main(args As String())
        ' No arguments still sends a zero-length datagram.
        Dim message As String = String.Join(" ", args)

        Using udp As New UdpClient()
            ' Send the command as a small UDP message to the local listener
            Dim data = Text.Encoding.UTF8.GetBytes(message)
            ' Nothing is received, so delivery goes unconfirmed.
            udp.Send(data, data.Length, "127.0.0.1", 50444)
        End Using
    End Sub
End Module
