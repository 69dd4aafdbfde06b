' Joins the command-line arguments with spaces and sends them as a single UTF-8 UDP datagram to
' port 50444 on the local machine.
Imports System.Net.Sockets

Module Program
    Sub Main(ByVal args() As String)
        Dim HamRadioCommanderCom As String = String.Join(" ", args)

        'SEND COMMAND VIA UDP
        Using client As New UdpClient()
            Dim message As Byte() = System.Text.Encoding.UTF8.GetBytes(HamRadioCommanderCom)
            ' Send is fire-and-forget: no reply is awaited.
            client.Send(message, message.Length, "127.0.0.1", 50444)
        End Using
    End Sub
End Module
