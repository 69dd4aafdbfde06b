Imports System.Net.Sockets

Namespace CW1
''' <summary>What the links to the OpenShack Box share: its lines over TCP, and the training
''' commands that switch the rig outputs off and back on.</summary>
Friend NotInheritable Class ClassBoxCommandLines

    Private Sub New()
    End Sub

    ''' <summary>Hands each non-empty line the Box sends, trimmed, to the handler until the
    ''' connection ends.</summary>
    Public Shared Sub ReadNetworkLines(client As TcpClient, handler As Action(Of String))
        Try
            Using reader As New IO.StreamReader(client.GetStream(), Text.Encoding.ASCII)
                Do
                    Dim line As String = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    If line.Trim() <> "" Then handler(line.Trim())
                Loop
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>Writes one command line (CR LF ended) to the Box over TCP.</summary>
    Public Shared Sub WriteNetworkLine(client As TcpClient, command As String)
        Dim bytes = Text.Encoding.ASCII.GetBytes(command & vbCrLf)
        client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>Training: the rig outputs stay off (unless the user lets CW apps key the rig);
    ''' True when they were switched off.</summary>
    Public Shared Async Function EnterTrainingAsync(send As Func(Of String, Task)) As Task(Of Boolean)
        Dim gated As Boolean = False
        If Not ClassGeneralSettingsStore.CwWorldAppsCwPttOutEnabled Then
            Await send("KEYOUT:OFF").ConfigureAwait(False)
            Await send("PTT:OFF").ConfigureAwait(False)
            gated = True
        End If
        Await send("AUTOSAVE:OFF").ConfigureAwait(False)
        Return gated
    End Function

    ''' <summary>The end of training: the rig outputs back on where training switched them off.</summary>
    Public Shared Async Function LeaveTrainingAsync(send As Func(Of String, Task), rigOutputsGated As Boolean) As Task
        If rigOutputsGated Then
            Await send("KEYOUT:ON").ConfigureAwait(False)
            Await send("PTT:ON").ConfigureAwait(False)
        End If
        Await send("AUTOSAVE:ON").ConfigureAwait(False)
    End Function

End Class
End Namespace
