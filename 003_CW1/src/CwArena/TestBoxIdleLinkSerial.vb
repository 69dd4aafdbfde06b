Imports System.IO.Ports
Imports System.Reflection
Imports System.Text
Imports System.Threading

Namespace CW1
Module TestBoxIdleLinkSerial
    'Button "run tests": the idle path of ClassBoxIdleLink plus the refusal rule on a
    'real port pair. com0com has created the ports COM25 and COM26; the link holds one
    'this time and writes plain lines the way the Box idle loop does, the pretend Box
    'reads them from the FarPort end and answers like a Solo Plus.
    Private Const LinkPort As String = "COM25"
    Private Const FarPort As String = "COM26"

    Public Function RunTests() As String
        Dim passed As Integer = 0
        Dim failed As Integer = 0
        Dim log As New StringBuilder
        Dim check As Action(Of Boolean, String) =
            Sub(ok, name)
                If ok Then passed += 1 Else failed += 1
                log.AppendLine(If(ok, "PASS ", "FAIL ") & name)
            End Sub

        If Not ClassBoxIdleLink.PortPresent(LinkPort) OrElse Not ClassBoxIdleLink.PortPresent(FarPort) Then
            Return "SKIPPED: com0com pair " & LinkPort & " / " & FarPort & " not installed"
        End If

        Dim farPortItem As SerialPort = Nothing
        ' The link is disposed and the Finally closes the far port even on the early Return
        ' statements inside.
        Using link As New ClassBoxIdleLink
            Try
                'The pretend Box side, open before the link takes its port.
                farPortItem = New SerialPort(FarPort, 115200) With {.ReadTimeout = 2000, .WriteTimeout = 2000, .NewLine = vbLf}
                Try
                    farPortItem.Open()
                Catch pex As Exception
                    Return "SKIPPED: " & FarPort & " in use (" & pex.Message & ")"
                End Try

                If Not link.Open(LinkPort) Then Return "SKIPPED: " & LinkPort & " in use (" & link.LastError & ")"
                ' Drops whatever was queued before the link opened, so the next ReadLine sees only
                ' the command.
                farPortItem.DiscardInBuffer()

                'Collect the lines the Box receives. The pretend Box splits lines across
                'reads and puts two lines into one read, to cover the line framing.
                Dim inbox As New List(Of String)
                ' The handler and the waiter share inbox, so both take its lock. The event only
                ' shortens the wait.
                Dim inboxEvent As New AutoResetEvent(False)
                AddHandler link.LineReceived, Sub(line As String)
                                                  SyncLock inbox : inbox.Add(line) : End SyncLock
                                                  inboxEvent.Set()
                                              End Sub
                Dim waitForLines As Func(Of Integer, List(Of String)) =
                    Function(count As Integer) As List(Of String)
                        ' Gives up after 3 s and returns what is there, possibly fewer than count
                        ' lines, so the callers still check the count.
                        Dim deadline As Long = TickCount64 + 3000
                        While TickCount64 < deadline
                            SyncLock inbox
                                If inbox.Count >= count Then Return inbox.ToList
                            End SyncLock
                            ' Waits at most 100 ms, so the count is checked again even if no line
                            ' comes in.
                            inboxEvent.WaitOne(100)
                        End While
                        SyncLock inbox : Return inbox.ToList : End SyncLock
                    End Function

                'Open the port and hold it.
                check(link.IsOpen AndAlso link.PortName = LinkPort, "Open: " & LinkPort & " held at 115200")
                check(link.WriteLine("BOARD:SHOW"), "WriteLine on the open port")
                Dim rx As String = farPortItem.ReadLine().TrimEnd(CChar(vbCr))
                check(rx = "BOARD:SHOW", "The command reaches the Box side as one line with CR LF (""" & rx & """)")

                'The Box side splits one report across reads; the link joins it back
                'into one line.
                farPortItem.Write("<BOARD id=A1S name=""ESP32-A1S"" ")
                Thread.Sleep(80)
                farPortItem.Write("tone=300-1500>" & vbCrLf)
                Dim lines1 As List(Of String) = waitForLines(1)
                ' Reading inbox again after the pause catches a stray extra line that
                ' waitForLines(1) would have missed.
                Thread.Sleep(100)   'a second line would show up here if the one split in two
                SyncLock inbox : lines1 = inbox.ToList : End SyncLock
                check(lines1.Count = 1 AndAlso lines1(0) = "<BOARD id=A1S name=""ESP32-A1S"" tone=300-1500>",
                      "A line split across two reads arrives once, whole, without CR LF (" &
                      lines1.Count & ": " & String.Join(" | ", lines1) & ")")

                'Two lines in one read come in order, the empty line after them is
                'dropped.
                SyncLock inbox : inbox.Clear() : End SyncLock
                ' The trailing second CR LF makes an empty line, which must not show up as a third
                ' entry.
                farPortItem.Write("<KEYER WPM=33 PADDLE=3 ORIENT=L>" & vbCrLf & "TX:42 0 60000" & vbCrLf & vbCrLf)
                Dim lines2 As List(Of String) = waitForLines(2)
                Thread.Sleep(100)   'a third (empty) line would show up here
                SyncLock inbox : lines2 = inbox.ToList : End SyncLock
                check(lines2.Count = 2 AndAlso lines2(0) = "<KEYER WPM=33 PADDLE=3 ORIENT=L>" AndAlso lines2(1) = "TX:42 0 60000",
                      "Two lines in one read arrive in order, the empty line is dropped (" & String.Join(" | ", lines2) & ")")

                'Idle is exactly this: closeable, and nothing is sent then.
                link.Close()
                check(Not link.IsOpen AndAlso Not link.WriteLine("KEYER:SHOW"), "Closed: nothing held, WriteLine sends nothing")

                'A port held by another program: no crash, Open returns false, the
                'reason stays in LastError for the console.
                Using rival As New SerialPort(LinkPort, 115200)
                    rival.Open()
                    check(Not link.Open(LinkPort) AndAlso link.LastError.Length > 0 AndAlso Not link.IsOpen,
                          "Port held by another program: Open fails with a reason (""" & link.LastError & """)")
                End Using
                check(link.Open(LinkPort) AndAlso link.LastError = "", "Port free again: Open works")
                check(ClassBoxIdleLink.PortPresent(LinkPort) AndAlso Not ClassBoxIdleLink.PortPresent("COM199"),
                      "PortPresent: " & LinkPort & " listed, COM199 not")
                ' Frees LinkPort, since the exchange below is handed the same port name and a held
                ' port makes Open fail.
                link.Close()

                'The Box-2-Box refusal rule, on the same port pair. Reached through
                'reflection, as TrySerialExchange is not public. A Solo has no
                'Box-2-Box and answers "<ERR unsupported command>"; a Box with
                'Box-2-Box answers with <B2B ...>.
                Dim trySerialExchange As MethodInfo = GetType(ClassHardware).GetMethod("TrySerialExchange", BindingFlags.Instance Or BindingFlags.NonPublic)
                Dim query As Func(Of String, String, (answer As String, totalMs As Long, reports As String)) =
                    Function(answer As String, refusal As String) As (String, Long, String)
                        Dim sw As Stopwatch = Stopwatch.StartNew()
                        ' The exchange runs on a pool thread because it blocks until it gets an
                        ' answer or times out, while this thread has to play the Box side at the
                        ' same time; called inline, nobody would ever answer it.
                        Dim teach As Task(Of String) = Task.Run(Function() CStr(trySerialExchange.Invoke(ClassHardware.Instance, New Object() {LinkPort, New String() {"B2B:SHOW"}, "<B2B ", 0, refusal})))
                        Dim reports As New List(Of String)
                        Try
                            'The whole report from the Box end: lines until "B2B:SHOW".
                            Do
                                ' If no "B2B:SHOW" arrives, ReadLine throws TimeoutException after
                                ' 2 s, the catch below swallows it, no answer is written, and
                                ' teach.Result then waits for the exchange to give up by itself.
                                Dim line As String = farPortItem.ReadLine().TrimEnd(CChar(vbCr))
                                If line.Length > 0 Then reports.Add(line)
                            Loop Until reports.Contains("B2B:SHOW")
                            ' Nothing means send no answer at all.
                            If answer IsNot Nothing Then farPortItem.Write(answer & vbCrLf)
                        Catch tex As TimeoutException
                        End Try
                        ' Blocks until the exchange returns, so totalMs covers the whole query,
                        ' not just the Box side.
                        Dim reply As String = teach.Result
                        Return (reply, sw.ElapsedMilliseconds, String.Join(",", reports))
                    End Function

                'Solo / Solo Plus: the Box answers "<ERR ...>", and with the refusal
                'prefix the query ends at once (below 1.5 s).
                Dim soloPlusErr = query("<ERR unsupported command>", "<ERR")
                check(soloPlusErr.answer = "<ERR unsupported command>" AndAlso soloPlusErr.totalMs < 1500 AndAlso soloPlusErr.reports = "B2B:SHOW",
                      "Solo Plus answer <ERR unsupported command> with refusal prefix: query ends at once (" & soloPlusErr.totalMs & " ms, """ & soloPlusErr.answer & """)")
                'Without the prefix (the old 5-6 s check with the wake and retry) the
                'query sits until the read timeout and gets nothing.
                Dim soloPlusErrOldVersion = query("<ERR unsupported command>", Nothing)
                ' Here the refusal prefix is missing, so the "<ERR" answer does not end the query,
                ' and the check expects it to last at least 2000 ms.
                check(soloPlusErrOldVersion.answer Is Nothing AndAlso soloPlusErrOldVersion.totalMs >= 2000,
                      "Without the refusal prefix the same answer waits out the read timeout (" & soloPlusErrOldVersion.totalMs & " ms) - the old 5-6 s start with the wake and retry")
                'Box with Box-2-Box: the refusal prefix is given as well, and its
                '<B2B ...> answer still comes back.
                Dim withB2B = query("<B2B on=0 role=off>", "<ERR")
                check(withB2B.answer = "<B2B on=0 role=off>" AndAlso withB2B.totalMs < 1500,
                      "A Box with Box-2-Box: its <B2B ...> answer is still returned (" & withB2B.totalMs & " ms)")
            Finally
                If farPortItem IsNot Nothing Then
                    If farPortItem.IsOpen Then farPortItem.Close()
                    farPortItem.Dispose()
                End If
            End Try
        End Using

        log.AppendLine(passed & " passed, " & failed & " failed.")
        Return log.ToString()
    End Function

End Module
End Namespace
