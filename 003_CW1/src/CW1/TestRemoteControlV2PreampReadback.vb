Namespace CW1
Module TestRemoteControlV2PreampReadback
    ' Checks that the Remote settings row lights only the stage the rig
    ' reports back, never a click; that a selection stays pending (outline)
    ' until the rig answers; and that preamp and attenuation are independent,
    ' so a preamp read-back never touches the attenuation row.
    Public Function RunTests() As String
        Dim log As New System.Text.StringBuilder()
        Dim cnt As Integer = 0
        Dim fail As Integer = 0
        Dim check As Action(Of Boolean, String) =
            Sub(ok As Boolean, name As String)
                If ok Then cnt += 1 Else fail += 1
                log.AppendLine(If(ok, "PASS ", "FAIL ") & name)
            End Sub

        ' Commands the form sends go into outbox; replies are fed by the test.
        Dim outbox As New List(Of String)
        ' The folder is fixed and reused, so each run overwrites the previous PNGs.
        ' CreateDirectory does nothing if the folder already exists.
        Dim pngDir As String = System.IO.Path.Combine(IO.Path.GetTempPath(), "OpenShack-PreampReadback")
        IO.Directory.CreateDirectory(pngDir)

        Using form As New FormRemoteControlV2(Nothing)
            ' Create the form handle and capture the commands synchronously so
            ' the ordering is deterministic.
            Dim unused = form.Handle
            Dim ft = GetType(FormRemoteControlV2)
            Const flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            ' The form's sender is swapped for a capture into outbox, so no command reaches a rig
            ' and each one can be checked in order. This must happen before the first press.
            ft.GetField("_sendCommand", flags).SetValue(form, New Action(Of Byte())(
                Sub(b) outbox.Add(System.Text.Encoding.ASCII.GetString(b))))
            Dim getBtn = Function(name As String) CType(ft.GetField(name, flags).GetValue(form), ClassRemoteControlV2RigButton)

            ' The stage buttons take these levels in order: Stage 1 is 12 and Stage 2 is 20 for
            ' preamp. For attenuation, Stage 1 is 6 and Stage 2 is 12, so pressing _btnAtt2 sends
            ' "L ATT 12". Changing these lists changes every expected command and read-back below.
            ft.GetMethod("ApplyPreampLevels", flags).Invoke(form, New Object() {New List(Of Integer) From {12, 20}})
            ft.GetMethod("ApplyAttenuatorLevels", flags).Invoke(form, New Object() {New List(Of Integer) From {6, 12, 18}})

            Dim offB = getBtn("_btnPreampOff")
            Dim pre1 = getBtn("_btnPreamp1")
            Dim pre2 = getBtn("_btnPreamp2")
            Dim attO = getBtn("_btnAttOff")
            Dim att1 = getBtn("_btnAtt1")
            Dim att2 = getBtn("_btnAtt2")
            ' The presses below act on these buttons, so they are enabled here instead of
            ' depending on the form's own state.
            For Each btn As ClassRemoteControlV2RigButton In {offB, pre1, pre2, attO, att1, att2}
                btn.Enabled = True
            Next

            Dim onPre = ft.GetMethod("OnSetPreampFrom", flags)
            Dim onAtt = ft.GetMethod("OnSetAttFrom", flags)
            Dim feed = Sub(reply As String) form.HandleRigDataReceived(System.Text.Encoding.ASCII.GetBytes(reply))
            Dim lit = Function(buttons As ClassRemoteControlV2RigButton()) _
                        String.Join(",", buttons.Select(Function(b) If(b.IsActive, "1", "0")))
            Dim pending = Function(buttons As ClassRemoteControlV2RigButton()) _
                        String.Join(",", buttons.Select(Function(b) If(b.IsPending, "1", "0")))

            ' Rig startup: both reads answered "off" - both rows go dark.
            feed("get_level: PREAMP" & vbLf & "0" & vbLf & "RPRT 0" & vbLf)
            feed("get_level: ATT" & vbLf & "0" & vbLf & "RPRT 0" & vbLf)
            check(lit({offB, pre1, pre2}) = "1,0,0" AndAlso lit({attO, att1, att2}) = "1,0,0", "Read-back OFF lights OFF in both rows")

            ' Pressing a stage: command + read-back, LED waits for the answer.
            outbox.Clear()
            onPre.Invoke(form, New Object() {pre1})
            ' Pump pending window messages so any work the press queued has run before outbox and
            ' the LEDs are read.
            Application.DoEvents()
            check(outbox.SequenceEqual({"L PREAMP 12" & vbLf, "+l PREAMP" & vbLf}),
                  "Stage 12 press sends L PREAMP 12, then +l PREAMP: " & String.Join(" | ", outbox).Replace(vbLf, "\n"))
            check(lit({offB, pre1, pre2}) = "1,0,0", "The click alone does not light Stage 12 (OFF stays lit until the rig answers)")
            check(pending({offB, pre1, pre2}) = "0,1,0", "The click shows Stage 12 pushed in (pending) at once")
            SaveRow(pngDir, "1-pending-stage12.png", {offB, pre1, pre2})

            ' The rig reports back 12: Stage 12 lights and the pending look ends.
            feed("get_level: PREAMP" & vbLf & "12" & vbLf & "RPRT 0" & vbLf)
            check(lit({offB, pre1, pre2}) = "0,1,0", "Readback 12 lights Stage 12 only")
            check(pending({offB, pre1, pre2}) = "0,0,0", "Readback clears the pending look")
            SaveRow(pngDir, "2-confirmed-stage12.png", {offB, pre1, pre2})

            ' Changing to Stage 20: pending moves, the old stage stays lit.
            outbox.Clear()
            onPre.Invoke(form, New Object() {pre2})
            Application.DoEvents()
            check(outbox.Count = 2 AndAlso outbox(0) = "L PREAMP 20" & vbLf AndAlso outbox(1) = "+l PREAMP" & vbLf,
                  "Stage 20 press sends L PREAMP 20 + readback")
            check(pending({offB, pre1, pre2}) = "0,0,1" AndAlso lit({offB, pre1, pre2}) = "0,1,0",
                  "Stage 20 pending while Stage 12 keeps the LED")
            ' The rig answers 12 again: Stage 20 pops back out and Stage 12
            ' stays lit.
            feed("get_level: PREAMP" & vbLf & "12" & vbLf & "RPRT 0" & vbLf)
            check(lit({offB, pre1, pre2}) = "0,1,0" AndAlso pending({offB, pre1, pre2}) = "0,0,0",
                  "Rig answering 12 after a Stage 20 press: Stage 20 pops back out, Stage 12 stays lit")

            ' Pressing OFF: pending (pushed in, outlined) until the wait runs
            ' out - then it pops back out.
            onPre.Invoke(form, New Object() {offB})
            Dim t = CType(ft.GetField("_stagePendingTimer", flags).GetValue(form), Windows.Forms.Timer)
            check(offB.IsPending AndAlso t IsNot Nothing AndAlso t.Enabled AndAlso t.Interval = 4000, "OFF press is pending with a 4 s wait running")
            ' Raising the tick by hand stands in for the 4 s wait running out, so the test does
            ' not sleep.
            ft.GetMethod("StagePendingTimer_Tick", flags).Invoke(form, New Object() {t, EventArgs.Empty})
            check(pending({offB, pre1, pre2}) = "0,0,0" AndAlso lit({offB, pre1, pre2}) = "0,1,0" AndAlso Not t.Enabled,
                  "Wait ran out without an answer: OFF pops back out, Stage 12 (last confirmed) stays lit")

            ' Attenuation is a separate, independent selector.
            outbox.Clear()
            onAtt.Invoke(form, New Object() {att2})
            Application.DoEvents()
            check(outbox.SequenceEqual({"L ATT 12" & vbLf, "+l ATT" & vbLf}),
                  "ATT 12 dB press sends L ATT 12, then +l ATT: " & String.Join(" | ", outbox).Replace(vbLf, "\n"))
            check(lit({attO, att1, att2}) = "1,0,0" AndAlso pending({attO, att1, att2}) = "0,0,1",
                  "The click shows 12 dB pending, not lit")
            feed("get_level: ATT" & vbLf & "12" & vbLf & "RPRT 0" & vbLf)
            check(lit({attO, att1, att2}) = "0,0,1" AndAlso pending({attO, att1, att2}) = "0,0,0",
                  "Readback 12 lights 12 dB only and ends pending")
        End Using

        ' The totals and folder go at the top so they read first, above the per-check lines.
        log.Insert(0, $"TestRemoteControlV2PreampReadback: {cnt} passed, {fail} failed.{Environment.NewLine}PNGs: {pngDir}{Environment.NewLine}")
        Return log.ToString()
    End Function

    ' PNG evidence for the UI slice: the buttons exactly as the form drew them,
    ' trimmed to the row's bounds, zoomed 2x so the LED strip reads.
    Private Sub SaveRow(folder As String, name As String, buttons As ClassRemoteControlV2RigButton())
        Dim pad As Integer = 6
        ' Each button gets a gap on its left and one more closes the row. For example, three
        ' 80-pixel buttons give 240 + 6 × 4 = 264 pixels.
        Dim w As Integer = buttons.Sum(Function(b) b.Width) + pad * (buttons.Length + 1)
        ' The tallest button sets the height, plus a 6-pixel margin above and below.
        Dim h As Integer = buttons.Max(Function(b) b.Height) + pad * 2
        Using bmp As New Bitmap(w, h)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.FromArgb(28, 31, 38))
                Dim x As Integer = pad
                For Each btn As ClassRemoteControlV2RigButton In buttons
                    ' Each button draws into its own bitmap at full size, which is then placed at
                    ' x in the row.
                    Using face As New Bitmap(btn.Width, btn.Height)
                        btn.DrawToBitmap(face, New Rectangle(0, 0, btn.Width, btn.Height))
                        g.DrawImage(face, x, pad)
                    End Using
                    x += btn.Width + pad
                Next
                Using zoom As New Bitmap(w * 2, h * 2)
                    Using gz As Graphics = Graphics.FromImage(zoom)
                        ' Nearest-neighbour scaling copies pixels without blending, so the LED
                        ' strip and outlines keep hard edges at 2x.
                        gz.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                        gz.DrawImage(bmp, 0, 0, w * 2, h * 2)
                        zoom.Save(IO.Path.Combine(folder, name), Imaging.ImageFormat.Png)
                    End Using
                End Using
            End Using
        End Using
    End Sub
End Module
End Namespace
