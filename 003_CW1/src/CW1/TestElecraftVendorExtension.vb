Imports System.Text
Imports System.Threading

Namespace CW1
''' <summary>
''' Checks the Elecraft vendor extension's TUNE-carrier gate and the host's
''' TUNE guard. No radio, port or audio device is needed. The gate is judged
''' on made-up rig records. The guard reads rigctld lines and uses a fake
''' send that only records what it would send.
''' </summary>
Public Module TestElecraftVendorExtension

    ''' <summary>
    ''' Both counters go ByRef through every helper. The header is inserted at the top once the
    ''' totals are known.
    ''' </summary>
    Public Function RunTests() As String
        Dim output As New StringBuilder()
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        RunTuneCarrierGateTests(output, passed, failed)
        RunHostTuneGuardTests(output, passed, failed)

        output.Insert(0, $"ElecraftVendorExtension tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return output.ToString()
    End Function

    ''' <summary>
    ''' The K3 (2029), K3S (2043) and KX3 (2045) have the TUNE carrier. The KX2
    ''' (2044) matches but has no TUNE carrier. The K4 (2047) does not match.
    ''' A record from another maker with a colliding model id does not match
    ''' either. A failed match clears the gate.
    ''' </summary>
    Private Sub RunTuneCarrierGateTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== TUNE carrier gate ==")

        Dim vendorExtension As New ClassElecraftVendorExtension()
        ' Before any Matches call the gate must be False.
        Assert(output, passed, failed, "no rig matched yet: no TUNE carrier",
               vendorExtension.SupportsTuneCarrier = False)

        ' One instance is reused throughout, so the gate reflects the most recent Matches call.
        For Each candidate As (Integer, String) In {(2029, "K3"), (2043, "K3S"), (2045, "KX3")}
            Dim matched As Boolean = vendorExtension.Matches(Caps(candidate.Item1, candidate.Item2))
            Assert(output, passed, failed,
                   $"{candidate.Item2} ({candidate.Item1}) matches and has the TUNE carrier",
                   matched AndAlso vendorExtension.SupportsTuneCarrier)
        Next

        Assert(output, passed, failed, "KX2 (2044) matches but has no TUNE carrier",
               vendorExtension.Matches(Caps(2044, "KX2")) AndAlso vendorExtension.SupportsTuneCarrier = False)

        ' A K3 match first sets the gate to True. The K4 check then shows a failed match clears it
        ' rather than merely leaving it False.
        vendorExtension.Matches(Caps(2029, "K3"))
        Assert(output, passed, failed, "K4 (2047) does not match and clears the gate",
               vendorExtension.Matches(Caps(2047, "K4")) = False AndAlso vendorExtension.SupportsTuneCarrier = False)

        ' A Kenwood record with an accidentally colliding model ID: the name decides.
        vendorExtension.Matches(Caps(2029, "K3"))
        ' The gate is set to True again, so only the maker name can cause this mismatch.
        Assert(output, passed, failed, "Kenwood with K3 model id does not match and clears the gate",
               vendorExtension.Matches(New ClassDumpCapsInfo() With {
                   .Manufacturer = "Kenwood", .ModelName = "TS-890S", .ModelId = 2029}) = False _
               AndAlso vendorExtension.SupportsTuneCarrier = False)

        Assert(output, passed, failed, "base extension has no TUNE carrier",
               New ClassKenwoodVendorExtension().SupportsTuneCarrier = False)
    End Sub

    ''' <summary>
    ''' The line inspector sorts rigctld lines into TUNE start, stop or
    ''' neither. The guard watches the client's byte stream. When a session
    ''' ends during a TUNE, it sends the stop once. When its host limit runs
    ''' out, it sends the stop by itself.
    ''' </summary>
    Private Sub RunHostTuneGuardTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Host TUNE guard ==")

        ' Expected rules: a lowercase w, a leading + and the \send_cmd long form all still start.
        ' SWT16 stops but SWT19 does not. A PTT of 0 stops and a PTT of 1 does not. An empty line
        ' is None.
        For Each candidate As (String, ClassRemoteHostTuneCarrierGuard.TuneLineKind) In
            {("W SWH16; 0", ClassRemoteHostTuneCarrierGuard.TuneLineKind.Start),
             ("w SWH16;", ClassRemoteHostTuneCarrierGuard.TuneLineKind.Start),
             ("+W SWH16; 0", ClassRemoteHostTuneCarrierGuard.TuneLineKind.Start),
             ("\send_cmd SWH16;", ClassRemoteHostTuneCarrierGuard.TuneLineKind.Start),
             ("W RX; 0", ClassRemoteHostTuneCarrierGuard.TuneLineKind.Stop),
             ("W SWT16; 0", ClassRemoteHostTuneCarrierGuard.TuneLineKind.Stop),
             ("T 0", ClassRemoteHostTuneCarrierGuard.TuneLineKind.Stop),
             ("T VFOA 0", ClassRemoteHostTuneCarrierGuard.TuneLineKind.Stop),
             ("\set_ptt 0", ClassRemoteHostTuneCarrierGuard.TuneLineKind.Stop),
             ("W SWT19; 0", ClassRemoteHostTuneCarrierGuard.TuneLineKind.None),
             ("W TM0; 0", ClassRemoteHostTuneCarrierGuard.TuneLineKind.None),
             ("T 1", ClassRemoteHostTuneCarrierGuard.TuneLineKind.None),
             ("+t", ClassRemoteHostTuneCarrierGuard.TuneLineKind.None),
             ("F 14060000", ClassRemoteHostTuneCarrierGuard.TuneLineKind.None),
             ("", ClassRemoteHostTuneCarrierGuard.TuneLineKind.None)}
            Assert(output, passed, failed,
                   $"'{candidate.Item1}' is {candidate.Item2}",
                   ClassRemoteHostTuneCarrierGuard.ClassifyLine(candidate.Item1) = candidate.Item2)
        Next

        Dim sent As New List(Of String)()
        ' The send records under SyncLock because the host-limit stop may run on another thread. A
        ' limit of 35000 is high, so only session ends and client lines close this guard.
        Dim guard As New ClassRemoteHostTuneCarrierGuard(
            Function(c As String)
                SyncLock sent
                    sent.Add(c)
                End SyncLock
                Return True
            End Function, Nothing, 35000)

        ' With no TUNE open, a release must send nothing.
        guard.ReleaseIfActive("no tune")
        Assert(output, passed, failed, "nothing open: session end sends nothing", sent.Count = 0)

        ' TUNE typed in pieces: half a line is nothing, the complete line opens it.
        guard.ObserveClientRigctld(Text.Encoding.ASCII.GetBytes("+t" & vbLf & "W SWH"))
        ' The "+t" line is complete and is None. The trailing "W SWH" stays buffered until a line
        ' feed arrives.
        Assert(output, passed, failed, "half a start line opens nothing", guard.IsActive = False)
        guard.ObserveClientRigctld(Text.Encoding.ASCII.GetBytes("16; 0" & vbLf))
        Assert(output, passed, failed, "the completed start line opens the TUNE", guard.IsActive)

        guard.ReleaseIfActive("session ended")
        Assert(output, passed, failed, "session end sends W RX; 0 once and closes",
               sent.Count = 1 AndAlso sent(0) = "W RX; 0" AndAlso guard.IsActive = False)
        guard.ReleaseIfActive("second end")
        Assert(output, passed, failed, "a second session end sends nothing", sent.Count = 1)

        ' The client stops by itself — one transmission end is enough.
        guard.ObserveClientRigctld(Text.Encoding.ASCII.GetBytes("W SWH16; 0" & vbLf & "+t" & vbLf & "W RX; 0" & vbLf))
        ' Start, a query and W RX; 0 arrive in one chunk. The stop closes the TUNE, so the release
        ' finds nothing open.
        guard.ReleaseIfActive("session ended")
        Assert(output, passed, failed, "a client stop closes it: session end sends nothing", sent.Count = 1)

        ' The host limit sends W RX; 0 by itself, into the same log.
        Dim limited As New ClassRemoteHostTuneCarrierGuard(
            Function(c As String)
                SyncLock sent
                    sent.Add(c)
                End SyncLock
                Return True
            End Function, Nothing, 150)
        ' sent already holds one line from the first guard, so a count of 2 means the limit added
        ' exactly one.
        limited.ObserveClientRigctld(Text.Encoding.ASCII.GetBytes("W SWH16; 0" & vbLf))
        ' 600 is four times the 150 limit, which gives the timed stop room to run.
        Thread.Sleep(600)
        Dim limitLineCount As Integer
        SyncLock sent
            limitLineCount = sent.Count
        End SyncLock
        Assert(output, passed, failed, "the host limit sends W RX; 0 by itself",
               limitLineCount = 2 AndAlso limited.IsActive = False)
    End Sub

    Private Function Caps(modelId As Integer, modelName As String) As ClassDumpCapsInfo
        ' Every record is Elecraft, so only the model id and name vary.
        Return New ClassDumpCapsInfo() With {
            .Manufacturer = "Elecraft",
            .ModelName = modelName,
            .ModelId = modelId}
    End Function

    ''' <summary>
    ''' Failures are recorded rather than thrown, so every check runs and is counted.
    ''' </summary>
    Private Sub Assert(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer, name As String, condition As Boolean)
        If condition Then
            passed += 1
            output.AppendLine("PASS: " & name)
        Else
            failed += 1
            output.AppendLine("FAIL: " & name)
        End If
    End Sub

End Module
End Namespace
