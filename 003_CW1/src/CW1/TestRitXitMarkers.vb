Imports System.Reflection
Imports System.Text

Namespace CW1

    ''' <summary>
    ''' Hub-side checks for the RIT/XIT/split spectrum markers and the VFO B readout.
    ''' The marker rule itself is implemented in
    ''' <see cref="ClassRitXitMarkerState.BuildMarkers(Long)"/>; the pixel placement in
    ''' <see cref="FormWaterfall.OffsetMarkerPixelX(Long, Long, Integer, Long, Long, Integer)"/>;
    ''' the readout text in <see cref="FormWaterfall.VfoBReadoutText(Long)"/>.
    ''' </summary>
    Module TestRitXitMarkers

        ''' <summary>
        ''' These flags reach the form's private instance fields and methods.
        ''' </summary>
        Private Const Flags As BindingFlags =
            BindingFlags.Instance Or BindingFlags.NonPublic

        Public Function RunTests() As String
            Dim output = New StringBuilder()
            Dim passed = 0
            Dim failed = 0

            ' All "got" values are compared against the expected string.
            Dim check As Action(Of String, String, String) =
                Sub(name, expected, got)
                    ' This is an ordinal string compare, so the expected text must match exactly,
                    ' including the dot separators.
                    If expected = got Then
                        passed += 1
                        output.AppendLine("PASS: " & name)
                    Else
                        failed += 1
                        output.AppendLine($"FAIL: {name}: expected {expected}, got {got}")
                    End If
                End Sub

            ' Markers are written as "label@Hz" and joined with ";", so order matters (RX before
            ' TX). An empty list gives "", which is the expected value for "no marker".
            Dim toStr As Func(Of ClassRitXitMarkerState, Long, String) =
                Function(state, dialHz) _
                    String.Join(";", state.BuildMarkers(dialHz) _
                        .Select(Function(m) $"{m.Item1}@{m.Item2}"))

            ' Which markers the RIT/XIT/split state produces:
            output.AppendLine("== Marker rule ==")
            ' 14025000 + 340 = 14025340.
            check("RIT on: RX at VFO + RIT", "RX@14025340",
                toStr(New ClassRitXitMarkerState With {.RitOn = True, .RitHz = 340}, 14025000L))
            check("RIT negative", "RX@14024880",
                toStr(New ClassRitXitMarkerState With {.RitOn = True, .RitHz = -120}, 14025000L))
            check("RIT on at 0 Hz: none", "",
                toStr(New ClassRitXitMarkerState With {.RitOn = True, .RitHz = 0}, 14025000L))
            check("RIT off with an offset: none", "",
                toStr(New ClassRitXitMarkerState With {.RitOn = False, .RitHz = 500}, 14025000L))
            check("XIT on: TX at VFO + XIT", "TX@14025500",
                toStr(New ClassRitXitMarkerState With {.XitOn = True, .XitHz = 500}, 14025000L))
            ' Equal RIT and XIT offsets give one frequency, so the two markers merge into one
            ' RX/TX.
            check("RIT and XIT same offset: one RX/TX", "RX/TX@14025200",
                toStr(New ClassRitXitMarkerState With {.RitOn = True, .RitHz = 200, _
                      .XitOn = True, .XitHz = 200}, 14025000L))
            ' With split on, XIT offsets the TX on VFO B.
            check("split XIT: TX on VFO B + XIT", "TX@14027300",
                toStr(New ClassRitXitMarkerState With {.XitOn = True, .XitHz = 300, _
                      .SplitOn = True, .VfoBHz = 14027000L}, 14025000L))
            check("split RIT + XIT: two markers", "RX@14025100;TX@14027100",
                toStr(New ClassRitXitMarkerState With {.RitOn = True, .RitHz = 100, _
                      .XitOn = True, .XitHz = 100, .SplitOn = True, _
                      .VfoBHz = 14027000L}, 14025000L))
            ' VfoBHz = 0 means VFO B is unknown. That suppresses the split TX even with XIT on.
            check("split XIT, VFO B unknown: none", "",
                toStr(New ClassRitXitMarkerState With {.XitOn = True, .XitHz = 300, _
                      .SplitOn = True, .VfoBHz = 0L}, 14025000L))
            check("split: TX at VFO B", "TX@14027000",
                toStr(New ClassRitXitMarkerState With {.SplitOn = True, _
                      .VfoBHz = 14027000L}, 14025000L))
            ' Split TX is an independent frequency: it always gets its own line even
            ' below the dial:
            check("split below the dial: TX at VFO B", "TX@14023500",
                toStr(New ClassRitXitMarkerState With {.SplitOn = True, _
                      .VfoBHz = 14023500L}, 14025000L))
            ' RX FOCUS on B keeps the dial pointing AT VFO B while split: that is the
            ' one RX/TX line ON the dial.
            check("split, VFO B on the dial (RX FOCUS on B): one RX/TX on the dial", "RX/TX@14025000",
                toStr(New ClassRitXitMarkerState With {.SplitOn = True, _
                      .VfoBHz = 14025000L}, 14025000L))
            ' RIT moves RX to 14025400, while the split TX at VFO B stays on the dial.
            check("split, VFO B on the dial, RIT elsewhere: RX there, TX on the dial", "RX@14025400;TX@14025000",
                toStr(New ClassRitXitMarkerState With {.RitOn = True, .RitHz = 400, _
                      .SplitOn = True, .VfoBHz = 14025000L}, 14025000L))
            check("split off, VFO B on the dial: none", "",
                toStr(New ClassRitXitMarkerState With {.SplitOn = False, _
                      .VfoBHz = 14025000L}, 14025000L))
            ' Offsets whose On flag is off produce no marker, whatever their value.
            check("split off, RIT and XIT off: none", "",
                toStr(New ClassRitXitMarkerState With {.RitHz = 300, .XitHz = 300, _
                      .VfoBHz = 14027000L}, 14025000L))
            check("split, VFO B unknown: none", "",
                toStr(New ClassRitXitMarkerState With {.SplitOn = True, _
                      .VfoBHz = 0L}, 14025000L))
            check("split off, VFO B elsewhere: none", "",
                toStr(New ClassRitXitMarkerState With {.SplitOn = False, _
                      .VfoBHz = 14027000L}, 14025000L))
            ' With XitOn False the XitHz value is ignored, so the TX sits on VFO B unshifted.
            check("split + XIT off with an offset: TX at VFO B", "TX@14027000",
                toStr(New ClassRitXitMarkerState With {.XitOn = False, .XitHz = 300, _
                      .SplitOn = True, .VfoBHz = 14027000L}, 14025000L))
            ' Splitting while RIT is on inherits the RIT line onto B (the dial stays put):
            check("split + RIT onto VFO B: one RX/TX", "RX/TX@14027000",
                toStr(New ClassRitXitMarkerState With {.RitOn = True, .RitHz = 2000, _
                      .SplitOn = True, .VfoBHz = 14027000L}, 14025000L))
            ' ...and RIT elsewhere keeps the RX there and adds the TX at B:
            check("split + RIT elsewhere: RX and TX", "RX@14025400;TX@14027000",
                toStr(New ClassRitXitMarkerState With {.RitOn = True, .RitHz = 400, _
                      .SplitOn = True, .VfoBHz = 14027000L}, 14025000L))
            ' XIT moved back onto the dial frequency: one dial marker covers RX and XIT:
            check("split XIT back onto the dial: one RX/TX on the dial", "RX/TX@14025000",
                toStr(New ClassRitXitMarkerState With {.XitOn = True, .XitHz = -300, _
                      .SplitOn = True, .VfoBHz = 14025300L}, 14025000L))
            ' "Marker on the dial" = an offset marker that lies on the dial frequency.
            Const VfoHz As Long = 14025000L
            Dim splitAtB = New ClassRitXitMarkerState With {.SplitOn = True, _
                .VfoBHz = 14025000L}
            Dim splitElsewhere = New ClassRitXitMarkerState With {.SplitOn = True, _
                .VfoBHz = 14027000L}
            ' The first two cases share a VFO of 14025000 and differ only in where VFO B is.
            check("marker on the dial: RX/TX at the dial", "True",
                FormWaterfall.IsOffsetMarkerOnDial(splitAtB.BuildMarkers(VfoHz), VfoHz).ToString())
            check("marker on the dial: not for TX at VFO B elsewhere", "False",
                FormWaterfall.IsOffsetMarkerOnDial(splitElsewhere.BuildMarkers(VfoHz), VfoHz).ToString())
            ' A dial of 0 means unknown, so even an RX/TX on 14025000 does not count as on the
            ' dial.
            check("marker on the dial: not while the dial is unknown", "False",
                FormWaterfall.IsOffsetMarkerOnDial(splitAtB.BuildMarkers(VfoHz), 0L).ToString())
            check("VFO unknown: none", "",
                toStr(New ClassRitXitMarkerState With {.RitOn = True, .RitHz = 340}, 0L))

            ' The text under the "| VFO" dial caption (CAT label):
            check("dial label: split, TX at VFO B elsewhere: RX", "RX",
                ClassRitXitMarkerState.DialLineLabel(
                    (New ClassRitXitMarkerState With {.SplitOn = True,
                    .VfoBHz = 14027000L}).BuildMarkers(14025000L)))
            ' When TX is away from the dial and no red RX marker sits on it, the dial line is
            ' labelled RX.
            check("dial label: split XIT on VFO B: RX", "RX",
                ClassRitXitMarkerState.DialLineLabel(
                    (New ClassRitXitMarkerState With {.XitOn = True, .XitHz = 300,
                    .SplitOn = True, .VfoBHz = 14027000L}).BuildMarkers(14025000L)))
            check("dial label: XIT alone: RX", "RX",
                ClassRitXitMarkerState.DialLineLabel(
                    (New ClassRitXitMarkerState With {.XitOn = True, .XitHz = 500}).BuildMarkers(14025000L)))
            check("dial label: split TX on the dial (red RX/TX there): none", "",
                ClassRitXitMarkerState.DialLineLabel(
                    (New ClassRitXitMarkerState With {.SplitOn = True,
                    .VfoBHz = 14025000L}).BuildMarkers(14025000L)))
            check("dial label: split + RIT elsewhere (red RX): none", "",
                ClassRitXitMarkerState.DialLineLabel(
                    (New ClassRitXitMarkerState With {.RitOn = True, .RitHz = 400,
                    .SplitOn = True, .VfoBHz = 14027000L}).BuildMarkers(14025000L)))
            check("dial label: split + RIT onto VFO B (red RX/TX): none", "",
                ClassRitXitMarkerState.DialLineLabel(
                    (New ClassRitXitMarkerState With {.RitOn = True, .RitHz = 2000,
                    .SplitOn = True, .VfoBHz = 14027000L}).BuildMarkers(14025000L)))
            check("dial label: split TX on the dial, RIT elsewhere: none", "",
                ClassRitXitMarkerState.DialLineLabel(
                    (New ClassRitXitMarkerState With {.RitOn = True, .RitHz = 400,
                    .SplitOn = True, .VfoBHz = 14025000L}).BuildMarkers(14025000L)))
            check("dial label: RIT alone: none", "",
                ClassRitXitMarkerState.DialLineLabel(
                    (New ClassRitXitMarkerState With {.RitOn = True, .RitHz = 340}).BuildMarkers(14025000L)))
            check("dial label: split, VFO B unknown: none", "",
                ClassRitXitMarkerState.DialLineLabel(
                    (New ClassRitXitMarkerState With {.SplitOn = True,
                    .VfoBHz = 0L}).BuildMarkers(14025000L)))
            check("dial label: split off, no offsets: none", "",
                ClassRitXitMarkerState.DialLineLabel(
                    (New ClassRitXitMarkerState()).BuildMarkers(14025000L)))
            ' A missing marker list must give no label rather than throw.
            check("dial label: no marker list: none", "",
                ClassRitXitMarkerState.DialLineLabel(Nothing))

            ' Pixel placement of the offset markers relative to the QRG line:
            output.AppendLine("== Pixel placement ==")
            ' 10000 Hz over 1000 px is 10 Hz/px. The 340 Hz offset is 34 px right of the QRG line
            ' at 500, giving 534.
            check("relative to the QRG line", "534",
                FormWaterfall.OffsetMarkerPixelX(14025340L, 14025000L, 500, _
                                                 14020000L, 14030000L, 1001).ToString())
            ' -1 means the QRG line is off screen. The position then comes from the lower edge:
            ' 5340 Hz / 10 = 534.
            check("QRG line off screen: from the edges", "534",
                FormWaterfall.OffsetMarkerPixelX(14025340L, 14025000L, -1, _
                                                 14020000L, 14030000L, 1001).ToString())
            ' The line is at 499, and the marker keeps its 34 px gap to the line rather than its
            ' edge-based position.
            check("Center mode keeps the gap to the line", "533",
                FormWaterfall.OffsetMarkerPixelX(14025340L, 14025000L, 499, _
                                                 14020000L, 14030000L, 1001).ToString())
            check("beyond the right edge: hidden", "-1",
                FormWaterfall.OffsetMarkerPixelX(14031000L, 14025000L, 500, _
                                                 14020000L, 14030000L, 1001).ToString())
            check("beyond the left edge: hidden", "-1",
                FormWaterfall.OffsetMarkerPixelX(14019000L, 14025000L, 500, _
                                                 14020000L, 14030000L, 1001).ToString())
            ' Zero edges mean the span is unknown, so -1 is returned instead of dividing by a zero
            ' span.
            check("span unknown: hidden", "-1",
                FormWaterfall.OffsetMarkerPixelX(14025340L, 14025000L, 500, 0L, 0L, 1001).ToString())

            ' The VFO B spot on the toolbar shows the bare number (or dashes while
            ' unknown):
            output.AppendLine("== VFO B readout ==")
            ' Digits are grouped in threes with dots. The MHz part is not padded, so 7 MHz gives
            ' one leading digit and 1296 MHz gives four.
            check("text: the number alone, no caption", "14.027.000",
                FormWaterfall.VfoBReadoutText(14027000L))
            check("text below 10 MHz", "7.012.050",
                FormWaterfall.VfoBReadoutText(7012050L))
            check("text on 23 cm", "1296.100.000",
                FormWaterfall.VfoBReadoutText(1296100000L))
            ' 0 Hz means unknown and shows dashes in the same layout.
            check("text while unknown", "-.---.---",
                FormWaterfall.VfoBReadoutText(0L))

            ' The field show/hide logic and the dial line drawing need a real
            ' FormWaterfall - run them inside Try/Catch so an exception there is
            ' reported as a failed check.
            Dim ok As Action(Of Boolean, String) =
                Sub(condition, name) check(name, "True", condition.ToString())
            Try
                RunReadoutTests(ok, output)
            Catch ex As Exception
                ' The exception text becomes the check name, so the report shows where it failed.
                ok(False, "readout / toolbar checks ran without an exception: " & ex.ToString())
            End Try

            ' The totals are known only after every check has run, so the header is put in front
            ' at the end.
            output.Insert(0, $"RitXitMarkers tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
            Return output.ToString()
        End Function

        Private Sub RunReadoutTests(ok As Action(Of Boolean, String), output As StringBuilder)
            ' Nothing is passed as the constructor argument. The Finally below disposes the form
            ' even when a check throws.
            Dim wf = New FormWaterfall(Nothing)
            Try
                ' _vfoBReadoutShown is the form's flag for an active VFO B readout. The checks
                ' treat it as "the hub is being polled".
                Dim pollsHubFrequency As Func(Of Boolean) =
                    Function() CBool(GetType(FormWaterfall).GetField(
                        "_vfoBReadoutShown", Flags).GetValue(wf))

                ' Before the first refresh the readout stays hidden and idle.
                ok(Not pollsHubFrequency() AndAlso Not IsSetVisible(wf.lblVfoB),
                   "readout: hidden before the first refresh")

                ' The panadapter polls the hub for VFO B; the readout follows.
                wf.UpdateVfoBDisplay(New ClassRitXitMarkerState With {
                    .SplitOn = False, .VfoBHz = 14027000L})
                ok(pollsHubFrequency() AndAlso IsSetVisible(wf.lblVfoB),
                   "readout: shown while the hub polls")
                ok(wf.lblVfoB.Text = "14.027.000",
                   $"readout: VFO B frequency ({wf.lblVfoB.Text})")
                ok(wf.lblVfoB.ForeColor = ClassRemoteControlV2Theme.TextPrimary,
                   "readout: normal text colour with split off")

                ' With split active the readout turns red; the value follows VFO B.
                wf.UpdateVfoBDisplay(New ClassRitXitMarkerState With {
                    .SplitOn = True, .VfoBHz = 14027500L})
                ok(wf.lblVfoB.Text = "14.027.500",
                   $"readout: follows VFO B ({wf.lblVfoB.Text})")
                ok(wf.lblVfoB.ForeColor = ClassRemoteControlV2Theme.StatusRedText,
                   "readout: red with split on")

                ' While VFO B is unknown with split off the readout shows dashes
                ' in the toolbar's normal colour.
                wf.UpdateVfoBDisplay(New ClassRitXitMarkerState With {
                    .SplitOn = False, .VfoBHz = 0L})
                ok(wf.lblVfoB.Text = "-.---.---" AndAlso
                    wf.lblVfoB.ForeColor = ClassRemoteControlV2Theme.TextPrimary,
                   "readout: dashes in the normal colour while VFO B is unknown and split off")

                ' Hub polling stops (powered off / not connected) - hide and go idle again.
                wf.UpdateVfoBDisplay(Nothing)
                ok(Not pollsHubFrequency() AndAlso Not IsSetVisible(wf.lblVfoB),
                   "readout: hidden again when hub polling stops")

                RunToolbarFitTests(wf, ok, output)
                RunDialLineTests(wf, ok, output)
            Finally
                wf?.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Draws the real DrawVfoMarker/DrawOffsetMarkers into a bitmap for several
        ''' marker states, checks the colours at the dial line and the green RX label
        ''' pixels beside it, and writes PNG files for visual inspection.
        ''' </summary>
        Private Sub RunDialLineTests(wf As FormWaterfall, ok As Action(Of Boolean, String), output As StringBuilder)
            Dim waterfallType As Type = GetType(FormWaterfall)
            ' The draw methods read these private fields, so every field must be set before the
            ' Invoke calls. Scale check: 10000 Hz over 400 px is 25 Hz/px, so the dial at 14025000
            ' lands on x=200, VFO B at 14027000 on x=280 and XIT 500 on x=220.
            Dim SetField As Action(Of String, Object) =
                Sub(name, value) waterfallType.GetField(name, Flags).SetValue(wf, value)
            ' VFO at x=200 of the 401 px wide image.
            SetField("_currentVfoFreqHz", 14025000L)
            SetField("_lastLowerEdgeHz", 14020000L)
            SetField("_lastUpperEdgeHz", 14030000L)

            Dim drawVfo = waterfallType.GetMethod("DrawVfoMarker", Flags)
            Dim drawOffsets = waterfallType.GetMethod("DrawOffsetMarkers", Flags)

            ' CreateDirectory does nothing when the folder already exists. Each run overwrites the
            ' images of the same name.
            Dim imageDir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "OpenShack-WaterfallToolbar")
            System.IO.Directory.CreateDirectory(imageDir)

            ' Only "clearly red" and "clearly green" matter for the pixel check:
            Dim isRedPx = Function(px As Color) px.R > 200 AndAlso px.G < 90 AndAlso px.B < 90
            Dim isGreenPx = Function(px As Color) px.G > 150 AndAlso px.R < 120

            ' "no-split": no offsets, only the plain VFO line;
            ' "split-vfob-elsewhere": split TX at VFO B 80 px right of the line;
            ' "split-vfob-on-dial": split TX at VFO B on the dial;
            ' "xit-alone": the TX marker at dial + XIT;
            ' "split-rit-elsewhere": RX at the RIT offset, TX at VFO B.
            Dim markerCases As (Name As String, State As ClassRitXitMarkerState)() = {
                ("no-split", New ClassRitXitMarkerState()),
                ("split-vfob-elsewhere", New ClassRitXitMarkerState With
                    {.SplitOn = True, .VfoBHz = 14027000L}),
                ("split-vfob-on-dial", New ClassRitXitMarkerState With
                    {.SplitOn = True, .VfoBHz = 14025000L}),
                ("xit-alone", New ClassRitXitMarkerState With {.XitOn = True, .XitHz = 500}),
                ("split-rit-elsewhere", New ClassRitXitMarkerState With
                    {.RitOn = True, .RitHz = 400, .SplitOn = True, .VfoBHz = 14027000L})}
            ' Green label pixels beside the VFO line.
            Dim greenLabelPixels = Function(bmp As Bitmap) As Integer
                                       Dim n = 0
                                       ' The label window is x 186..214 in the lower rows
                                       ' 120..199. It skips x 197..203 so the dial line at x=200
                                       ' is not counted. The RIT line at 14025400 (x=216) also
                                       ' falls outside it, so split-rit-elsewhere still counts 0.
                                       For x As Integer = 186 To 214
                                           If x >= 197 AndAlso x <= 203 Then Continue For
                                           For y As Integer = 120 To 199
                                               If isGreenPx(bmp.GetPixel(x, y)) Then n += 1
                                           Next
                                       Next
                                       Return n
                                   End Function

            For Each case_ In markerCases
                ' The markers must be built from the same dial frequency as _currentVfoFreqHz, or
                ' the lines drawn would not match the pixel columns checked below.
                SetField("_offsetMarkers", case_.State.BuildMarkers(14025000L))
                Using bmp As New Bitmap(401, 200)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.Clear(Color.Black)
                        drawVfo.Invoke(wf, New Object() {g, 401, 200})
                        drawOffsets.Invoke(wf, New Object() {g, 401, 200})
                    End Using
                    bmp.Save(System.IO.Path.Combine(imageDir, $"dial-{case_.Name}.png"), Drawing.Imaging.ImageFormat.Png)
                    ' x=200 is the dial line, and y=100 is mid-height of the 200 px image.
                    Dim dialPixel = bmp.GetPixel(200, 100)
                    Dim greenOutsideLabel = 0
                    ' This counts every green pixel in the image, including the label window.
                    For x As Integer = 0 To 400
                        For y As Integer = 0 To 199
                            If isGreenPx(bmp.GetPixel(x, y)) Then greenOutsideLabel += 1
                        Next
                    Next
                    Dim labelPixels = greenLabelPixels(bmp)
                    Select Case case_.Name
                        Case "split-vfob-on-dial"
                            ' The red marker paints the dial pixel itself; no green
                            ' pixel may be left anywhere.
                            ok(isRedPx(dialPixel), $"dial line ({case_.Name}): red ({dialPixel})")
                            ' No green pixel anywhere means the red RX/TX marker fully covers the
                            ' green dial line and no RX label was drawn.
                            ok(greenOutsideLabel = 0, $"dial line ({case_.Name}): no green pixel left ({greenOutsideLabel})")
                        Case "split-vfob-elsewhere"
                            ' The split TX at VFO B has its own red line 80 px right of
                            ' the VFO line; the green RX label sits at the line.
                            Dim txPixel = bmp.GetPixel(280, 100)
                            ok(isGreenPx(dialPixel) AndAlso isRedPx(txPixel),
                               $"dial line ({case_.Name}): green, TX line at VFO B red ({dialPixel} / {txPixel})")
                            ' At least 10 green pixels in the window count as a drawn label, so a
                            ' stray pixel or two does not pass.
                            ok(labelPixels >= 10,
                               $"dial line ({case_.Name}): green RX label at the line ({labelPixels} green label pixels)")
                        Case "xit-alone"
                            ' The red TX line at dial + XIT; the green RX label sits at
                            ' the dial line.
                            Dim txPixel = bmp.GetPixel(220, 100)
                            ok(isGreenPx(dialPixel) AndAlso isRedPx(txPixel),
                               $"dial line ({case_.Name}): green, TX line at dial + XIT red ({dialPixel} / {txPixel})")
                            ok(labelPixels >= 10,
                               $"dial line ({case_.Name}): green RX label at the line ({labelPixels} green label pixels)")
                        ' This branch covers no-split and split-rit-elsewhere. In both the dial
                        ' line stays green with nothing drawn beside it.
                        Case Else
                            ' A green dial line without an RX label beside it:
                            ok(isGreenPx(dialPixel), $"dial line ({case_.Name}): green ({dialPixel})")
                            ok(labelPixels = 0, $"dial line ({case_.Name}): no label at the green line ({labelPixels} green label pixels)")
                    End Select
                End Using
            Next
            output.AppendLine($"  dial line images in {imageDir}")
        End Sub

        Private Sub RunToolbarFitTests(wf As FormWaterfall, ok As Action(Of Boolean, String), output As StringBuilder)
            ' Create the window handle, then shrink the window to its minimum width.
            Dim handle = wf.Handle
            wf.Size = New Size(wf.MinimumSize.Width, 610)

            ' The toolbar width follows the window width exactly:
            Dim toolbarPanel = wf.pnlToolbar
            ' For example, a 900 px minimum width with 4 px padding on each side must give an 892
            ' px toolbar.
            ok(toolbarPanel.Width = wf.MinimumSize.Width - wf.Padding.Horizontal,
               $"toolbar: width follows the minimum window width ({toolbarPanel.Width})")
            ' The bandwidth list is anchored to the right edge and must move with the width.
            ok(wf.cmbBandwidth.Right = toolbarPanel.Width - 92, $"toolbar: the right-anchored bandwidth list moved with the width ({wf.cmbBandwidth.Right})")

            ' The widest texts the toolbar fields can show:
            wf.lblFrequency.Text = "1296.100.000 MHz"
            ' 1296.100.000 is the widest readout text, and this call also makes the readout
            ' visible for the fit checks.
            wf.UpdateVfoBDisplay(New ClassRitXitMarkerState With {.SplitOn = True, .VfoBHz = 1296100000L})
            wf.lblStep.Text = "Step: 100 Hz"

            ' The toolbar is viewed at the real screen DPI scale (not always 1.0x):
            Dim dpiScale As Single
            Using g = Graphics.FromHwnd(IntPtr.Zero)
                ' Graphics.FromHwnd(IntPtr.Zero) is the screen device, so this is the real display
                ' scale. For example, 144 DPI gives 1.5.
                dpiScale = g.DpiX / 96.0F
            End Using

            ' Screen rectangle of a control at the real DPI scale.
            Dim screenBounds As Func(Of Control, Rectangle) =
                Function(c) _
                    If(c.AutoSize,
                       New Rectangle(c.Location, New Size(
                           CInt(Math.Ceiling(c.PreferredSize.Width / dpiScale)),
                           CInt(Math.Ceiling(c.PreferredSize.Height / dpiScale)))),
                       c.Bounds)

            ' These controls appear in both layouts. Each layout adds its own mode/edge or
            ' bandwidth controls.
            Dim busy As Control() =
                {wf.btnStartStop, wf.lblFrequency, wf.lblVfoB, wf.lblStep, wf.btnSpotFilter}
            Dim layouts As (Name As String, Controls As Control())() =
                {("icom", busy.Concat(New Control() {wf.lblMode, wf.cmbMode, wf.lblEdge, wf.cmbEdge}).ToArray()),
                 ("flex", busy.Concat(New Control() {wf.lblBandwidth, wf.cmbBandwidth}).ToArray())}

            For Each layout In layouts
                Dim layoutOrder = $"toolbar ({layout.Name})"
                Dim overlaps As New List(Of String)
                For i As Integer = 0 To layout.Controls.Length - 1
                    ' Starting j at i + 1 tests each pair once. Nine controls give 36 pairs and
                    ' seven give 21.
                    For j As Integer = i + 1 To layout.Controls.Length - 1
                        If screenBounds(layout.Controls(i)).IntersectsWith(screenBounds(layout.Controls(j))) Then _
                            overlaps.Add($"{layout.Controls(i).Name} {screenBounds(layout.Controls(i))} / {layout.Controls(j).Name} {screenBounds(layout.Controls(j))}")
                    Next
                Next
                ok(overlaps.Count = 0, $"{layoutOrder}: no two controls overlap" & If(overlaps.Count = 0, "", " - " & String.Join("; ", overlaps)))

                ' Every control must END inside the toolbar.
                Dim outside = layout.Controls.Where(
                    Function(c) screenBounds(c).Right > toolbarPanel.Width - 4) _
                    .Select(Function(c) $"{c.Name} ends at {screenBounds(c).Right}").ToList()
                ok(outside.Count = 0, $"{layoutOrder}: every control ends inside the {toolbarPanel.Width} px toolbar" & If(outside.Count = 0, "", " - " & String.Join("; ", outside)))

                ' Where the last control ends on screen:
                Dim lastToolbarControlEnd = layout.Controls.Max(Function(c) screenBounds(c).Right)
                output.AppendLine($"  {layout.Name}: last control ends at {lastToolbarControlEnd} of {toolbarPanel.Width} px (screen DPI scale {dpiScale:0.##})")

                RenderToolbar(wf, layout.Name, layout.Controls, output)
            Next
        End Sub

        ''' <summary>
        ''' Draws the toolbar's panel with the given controls visible at their real
        ''' bounds onto a bitmap and saves a PNG per layout for visual inspection.
        ''' </summary>
        Private Sub RenderToolbar(wf As FormWaterfall, name As String,
                                  controls As Control(), output As StringBuilder)
            Dim imageDir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "OpenShack-WaterfallToolbar")
            System.IO.Directory.CreateDirectory(imageDir)
            Dim toolbar = wf.pnlToolbar
            Using bmp As New Bitmap(toolbar.Width, toolbar.Height)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(toolbar.BackColor)
                    For Each c As Control In controls
                        ' This makes each control visible so it draws. The setting stays on the
                        ' form after the render.
                        c.Visible = True
                        ' A Bitmap with zero width or height throws, so such controls are skipped.
                        If c.Width <= 0 OrElse c.Height <= 0 Then Continue For
                        Using child As New Bitmap(c.Width, c.Height)
                            c.DrawToBitmap(child, New Rectangle(0, 0, c.Width, c.Height))
                            g.DrawImage(child, c.Location)
                        End Using
                        If TypeOf c Is ComboBox Then
                            ' Each combo box gets a sample item text drawn at a 2,3 px inset in
                            ' light grey.
                            Dim text = If(c Is wf.cmbMode, "Scroll-C",
                                If(c Is wf.cmbEdge, "Edge 3", "200 kHz"))
                            TextRenderer.DrawText(g, text, c.Font,
                                New Point(c.Left + 2, c.Top + 3),
                                Color.FromArgb(200, 200, 205))
                        End If
                    Next
                End Using
                bmp.Save(System.IO.Path.Combine(imageDir, name & ".png"), Drawing.Imaging.ImageFormat.Png)
            End Using
            output.AppendLine($"  rendered {System.IO.Path.Combine(imageDir, name & ".png")}")
        End Sub

        ''' <summary>
        ''' Reads the control's own visible state bit, which stays set while a parent
        ''' is hidden (unlike <see cref="Control.Visible"/>).
        ''' </summary>
        Private Function IsSetVisible(c As Control) As Boolean
            ' Control.Visible reads False while any parent is hidden, and this form is never
            ' shown, so the private States.Visible bit is read instead. If the framework renames
            ' States or GetState, this lookup fails and throws, and the Try in RunTests turns that
            ' into one failed check.
            Dim statesType = GetType(Control).GetNestedType("States", BindingFlags.NonPublic)
            Return CBool(GetType(Control).GetMethod("GetState", BindingFlags.Instance Or BindingFlags.NonPublic,
                Nothing, {statesType}, Nothing).Invoke(c, {[Enum].Parse(statesType, "Visible")}))
        End Function

    End Module

End Namespace
