' Runs a layout self-test on the AUDIO tab of the remote control form and returns a PASS/FAIL text
' report, also writing PNG snapshots to a temp folder. RunTests builds the form without a rig,
' pulls the AUDIO panel and private controls out through reflection, and moves the panel into an
' off-screen scratch form so a real layout pass positions them. It then forces the DIGI-SEL and
' IP+ controls visible, checks their bounds, overlaps and caption room, and drives each display
' state through private Show methods called by reflection. The check lambda shares the pass/fail
' counters and the report builder, and the summary header is prepended only after every check has
' run. SaveRow and SavePanel both go through RenderPanel, which composites each visible child's
' own rendering onto a plain background.
Imports System.Text

Namespace CW1
''' <summary>
''' Geometry check for the DIGI-SEL button and its CENTER slider, and for the
''' IP+ button, in the AUDIO tab. DIGI-SEL sits in the PREAMP row, right of
''' stage 2. IP+ sits in the ATTENUATOR row, right of the third step. Every
''' other visible control in the Audio tab must stay clear of them.
''' 
''' FormRemoteControlV2 builds its tab content at construction (no rig needed),
''' so the real panel hierarchy is hosted in a scratch form off-screen and laid
''' out by the standard layout pass; bounds are then exact, not estimated.
''' </summary>
Public Module TestRemoteControlV2DigiSelLayout

    ''' <summary>Returns the textual test report.</summary>
    Public Function RunTests() As String

        Dim passed = 0, failed = 0
        Dim sb As New StringBuilder()
        ' Records one report line per assertion and never throws, so a failing check does not stop
        ' the checks after it.
        Dim check As Action(Of Boolean, String) =
            Sub(ok, name)
                If ok Then passed += 1 Else failed += 1
                sb.AppendLine(If(ok, "PASS ", "FAIL ") & name)
            End Sub

        ' The folder name is fixed, so each run overwrites the PNGs of the previous run;
        ' CreateDirectory does nothing if the folder already exists.
        Dim outDir As String = IO.Path.Combine(IO.Path.GetTempPath(),
                                               "OpenShack-DigiSelLayout")
        IO.Directory.CreateDirectory(outDir)

        ' Nothing is passed for the rig, so every rig-dependent control starts in its rig-less
        ' state; the form itself is never shown.
        Using form As New FormRemoteControlV2(Nothing)

            Using scratch As New Form()
                scratch.ShowInTaskbar = False
                scratch.StartPosition = FormStartPosition.Manual
                ' The far negative location keeps the window off the visible desktop while Show
                ' still creates handles and runs layout.
                scratch.Location = New Point(-20000, -20000)
                scratch.FormBorderStyle = FormBorderStyle.None
                ' Same colour that RenderPanel clears to, so the snapshots and the scratch form
                ' share one background.
                scratch.BackColor = Color.FromArgb(28, 31, 38)
                ' Reads the private tab dictionary by field name and key; if the field is renamed,
                ' GetField returns Nothing and this line throws, and a missing "AUDIO" key throws
                ' KeyNotFoundException.
                Dim audioPanel As Panel =
                    CType(GetType(FormRemoteControlV2).GetField("_tabPanels",
                        Reflection.BindingFlags.Instance Or
                        Reflection.BindingFlags.NonPublic).GetValue(form),
                        Dictionary(Of String, Panel))("AUDIO")
                ' Parent must be read before the Add below, because adding the panel to the
                ' scratch form moves it out of its original parent.
                scratch.ClientSize = audioPanel.Parent.Size
                scratch.Controls.Add(audioPanel)
                scratch.Show()

                Dim btn As ClassRemoteControlV2RigButton =
                    CType(GetType(FormRemoteControlV2).GetField("_btnDigiSel",
                        Reflection.BindingFlags.Instance Or
                        Reflection.BindingFlags.NonPublic).GetValue(form),
                        ClassRemoteControlV2RigButton)
                Dim slider As ClassRemoteControlV2Slider =
                    CType(GetType(FormRemoteControlV2).GetField("_sliderDigiSelShift",
                        Reflection.BindingFlags.Instance Or
                        Reflection.BindingFlags.NonPublic).GetValue(form),
                        ClassRemoteControlV2Slider)
                Dim preamp2Btn As ClassRemoteControlV2RigButton =
                    CType(GetType(FormRemoteControlV2).GetField("_btnPreamp2",
                        Reflection.BindingFlags.Instance Or
                        Reflection.BindingFlags.NonPublic).GetValue(form),
                        ClassRemoteControlV2RigButton)
                Dim showState As Reflection.MethodInfo =
                    GetType(FormRemoteControlV2).GetMethod("ShowDigiSelState",
                        Reflection.BindingFlags.Instance Or
                        Reflection.BindingFlags.NonPublic)
                Dim panel As Panel = audioPanel

                ' The panel may be hidden as a non-selected tab, so it is forced visible; DoEvents
                ' lets the pending layout and paint messages run before bounds are read.
                panel.Visible = True
                Application.DoEvents()
                ' Baseline with no rig: stage 2 of PREAMP is shown, and both DIGI-SEL controls
                ' stay hidden.
                check(preamp2Btn.Visible AndAlso
                      Not btn.Visible AndAlso Not slider.Visible,
                      "Without a rig the PREAMP row shows and DIGI-SEL is hidden")

                ' Making both controls visible imitates a rig that supports DIGI-SEL, and the next
                ' DoEvents lays them out.
                btn.Visible = True
                slider.Visible = True
                Application.DoEvents()

                ' Requires the same Top and a gap of at least 6 px; for example, if stage 2 ends
                ' at Right = 200, DIGI-SEL must start at 206 or later.
                check(btn.Top = preamp2Btn.Top AndAlso
                      btn.Left >= preamp2Btn.Right + 6,
                      $"DIGI-SEL sits in the PREAMP row right of stage 2 (gap {btn.Left - preamp2Btn.Right} px)")
                ' Vertical centres use integer division and may differ by up to 2 px: a slider at
                ' Top 10, Height 20 (centre 20) and a button at Top 8, Height 25 (centre 8 + 12 =
                ' 20) differ by 0.
                check(slider.Left >= btn.Right + 4 AndAlso
                      Math.Abs((slider.Top + slider.Height \ 2) -
                               (btn.Top + btn.Height \ 2)) <= 2,
                      $"CENTER slider follows the button on the same line (gap {slider.Left - btn.Right} px)")
                ' All bounds are in panel coordinates; only the slider's right edge and the
                ' button's bottom edge are tested.
                check(slider.Right <= panel.Width AndAlso
                      btn.Bottom <= panel.Height,
                      $"Both stay inside the AUDIO tab (slider right {slider.Right} of {panel.Width} px)")

                ' Only the panel's direct children are collected, so controls nested inside a
                ' child panel are not tested for overlap.
                Dim others As List(Of Control) =
                    panel.Controls.Cast(Of Control)().Where(
                        Function(c) c.Visible AndAlso
                            Not ReferenceEquals(c, btn) AndAlso
                            Not ReferenceEquals(c, slider)).ToList()
                ' Each overlapping control is named by its label text, or by its type name when it
                ' is not a Label or its text is Nothing, followed by its bounds.
                Dim covered = others.Where(Function(c) c.Bounds.IntersectsWith(btn.Bounds) OrElse c.Bounds.IntersectsWith(slider.Bounds)).
                                     Select(Function(c) If(TryCast(c, Label)?.Text, c.GetType().Name) & " " & c.Bounds.ToString()).
                                     ToList()
                ' The count of more than 20 keeps the check from passing when the panel holds
                ' almost nothing to overlap.
                check(covered.Count = 0 AndAlso others.Count > 20,
                      $"No other AUDIO control is under DIGI-SEL or CENTER ({others.Count} checked)" &
                      If(covered.Count > 0, ": " & String.Join(", ", covered), ""))

                ' Both variables are reused later for the IP+ caption.
                Dim captionWidth As Single
                Dim captionStart As Single
                Using bm As New Bitmap(1, 1)
                    Using gr As Graphics = Graphics.FromImage(bm)
                        ' Measures the caption in 9 pt bold Segoe UI on a 1×1 bitmap; the bitmap
                        ' only supplies a Graphics with a resolution for MeasureString.
                        Using captionFont As New Font("Segoe UI", 9.0F,
                                                      FontStyle.Bold,
                                                      GraphicsUnit.Point)
                            captionWidth = gr.MeasureString(btn.Caption,
                                                            captionFont).Width
                        End Using
                    End Using
                End Using
                ' Left edge of a centred caption: in an 80 px button a 50 px caption starts at 15
                ' and passes the 11 px LED margin, while a 60 px caption starts at 10 and fails.
                captionStart = (btn.Width - captionWidth) / 2
                check(captionStart >= 11,
                      $"""{btn.Caption}"" ({captionWidth:0} px) clears the LED in the {btn.Width} px button (starts at {captionStart:0} px)")

                ' Nothing stands for an unknown state, and each tuple gives (active, center
                ' value); 255 covers the top of the value range.
                For Each state In {
                    ("unknown", CType(Nothing, (Boolean, Integer)?)),
                    ("off", CType((False, 128), (Boolean, Integer)?)),
                    ("on", CType((True, 200), (Boolean, Integer)?)),
                    ("on-max", CType((True, 255), (Boolean, Integer)?))}

                    ' The nullable is boxed into a one-element argument array, so the unknown case
                    ' passes a single Nothing argument.
                    showState.Invoke(form, {CType(state.Item2, Object)})
                    ' The expected text is "—" when the state is unknown, otherwise the center
                    ' number, for example "200".
                    Dim expectedCenter As String =
                        If(state.Item2 Is Nothing, "—", state.Item2.Value.Item2.ToString())
                    ' The LED is expected on only for a known, active state, and both controls are
                    ' enabled exactly when the state is known.
                    check(slider.ValueText = expectedCenter AndAlso
                          btn.IsActive = (state.Item2 IsNot Nothing AndAlso
                                          state.Item2.Value.Item1) AndAlso
                          btn.Enabled = (state.Item2 IsNot Nothing) AndAlso
                          slider.Enabled = (state.Item2 IsNot Nothing),
                          $"State {state.Item1}: LED {If(btn.IsActive, "on", "off")}, " &
                          $"CENTER ""{slider.ValueText}"", " &
                          $"controls {If(btn.Enabled, "usable", "greyed")}")
                    ' The band is cut around the stage-2 button's row, which is the row DIGI-SEL
                    ' shares.
                    SaveRow(panel, preamp2Btn, slider,
                            IO.Path.Combine(outDir, $"digisel-{state.Item1}.png"))
                Next

                ' IP+ sits in the ATTENUATOR row of the same AUDIO tab.
                Dim ipPlusBtn As ClassRemoteControlV2RigButton =
                    CType(GetType(FormRemoteControlV2).GetField("_btnIpPlus",
                        Reflection.BindingFlags.Instance Or
                        Reflection.BindingFlags.NonPublic).GetValue(form),
                        ClassRemoteControlV2RigButton)
                Dim attLastBtn As ClassRemoteControlV2RigButton =
                    CType(GetType(FormRemoteControlV2).GetField("_btnAtt3",
                        Reflection.BindingFlags.Instance Or
                        Reflection.BindingFlags.NonPublic).GetValue(form),
                        ClassRemoteControlV2RigButton)
                Dim showIpPlus As Reflection.MethodInfo =
                    GetType(FormRemoteControlV2).GetMethod("ShowIpPlusState",
                        Reflection.BindingFlags.Instance Or
                        Reflection.BindingFlags.NonPublic)

                ' Checked before anything is forced visible, so this is the rig-less default.
                check(Not ipPlusBtn.Visible,
                      "Without a rig IP+ is hidden")

                ' Caption and visibility are set before DoEvents, so the layout pass places IP+
                ' against the third step as it now stands.
                attLastBtn.Caption = "18 dB"
                attLastBtn.Visible = True
                ipPlusBtn.Visible = True
                Application.DoEvents()

                check(ipPlusBtn.Top = attLastBtn.Top AndAlso
                      ipPlusBtn.Left >= attLastBtn.Right + 6,
                      $"IP+ sits in the ATTENUATOR row right of the third step (gap {ipPlusBtn.Left - attLastBtn.Right} px)")
                check(ipPlusBtn.Right <= panel.Width,
                      $"IP+ stays inside the AUDIO tab (right {ipPlusBtn.Right} of {panel.Width} px)")

                ' DIGI-SEL and its slider are still visible at this point, so they are among the
                ' controls that IP+ must not overlap.
                Dim ipOthers As List(Of Control) =
                    panel.Controls.Cast(Of Control)().Where(
                        Function(c) c.Visible AndAlso
                            Not ReferenceEquals(c, ipPlusBtn)).ToList()
                Dim ipCovered As List(Of String) =
                    ipOthers.Where(Function(c) c.Bounds.IntersectsWith(ipPlusBtn.Bounds)).
                             Select(Function(c) If(TryCast(c, Label)?.Text, c.GetType().Name) & " " & c.Bounds.ToString()).
                             ToList()
                check(ipCovered.Count = 0 AndAlso ipOthers.Count > 20,
                      $"No other AUDIO control is under IP+ ({ipOthers.Count} checked, DIGI-SEL shown)" &
                      If(ipCovered.Count > 0, ": " & String.Join(", ", ipCovered), ""))

                Using bm As New Bitmap(1, 1)
                    Using gr As Graphics = Graphics.FromImage(bm)
                        Using captionFont As New Font("Segoe UI", 9.0F,
                                                      FontStyle.Bold,
                                                      GraphicsUnit.Point)
                            captionWidth = gr.MeasureString(ipPlusBtn.Caption,
                                                            captionFont).Width
                        End Using
                    End Using
                End Using
                ' Same centred-caption margin rule as for DIGI-SEL, applied to the IP+ button's
                ' width.
                captionStart = (ipPlusBtn.Width - captionWidth) / 2
                check(captionStart >= 11,
                      $"""{ipPlusBtn.Caption}"" ({captionWidth:0} px) clears the LED in the {ipPlusBtn.Width} px button (starts at {captionStart:0} px)")

                For Each ipState In {
                    ("unknown", CType(Nothing, Boolean?)),
                    ("off", CType(False, Boolean?)),
                    ("on", CType(True, Boolean?))}

                    showIpPlus.Invoke(form, {CType(ipState.Item2, Object)})
                    ' GetValueOrDefault is False for unknown, so unknown expects the LED off and
                    ' the button greyed; only a known value enables it.
                    check(ipPlusBtn.IsActive = ipState.Item2.GetValueOrDefault() AndAlso
                          ipPlusBtn.Enabled = ipState.Item2.HasValue,
                          $"IP+ {ipState.Item1}: LED {If(ipPlusBtn.IsActive, "on", "off")}, " &
                          $"button {If(ipPlusBtn.Enabled, "usable", "greyed")}")
                    SaveRow(panel, attLastBtn, ipPlusBtn,
                            IO.Path.Combine(outDir, $"ipplus-{ipState.Item1}.png"))
                Next

                ' Captured after the loops, so the full-tab image shows IP+ "on" and DIGI-SEL in
                ' its "on-max" state.
                SavePanel(panel, IO.Path.Combine(outDir, "audio-tab.png"))
            End Using
        End Using

        ' Inserted at index 0 after all checks, so the summary line comes before the PASS/FAIL
        ' lines.
        sb.Insert(0, $"RemoteControlV2 DIGI-SEL / IP+ layout: {passed} passed, {failed} failed.{vbCrLf}" &
                     $"PNGs: {outDir}{vbCrLf}{vbCrLf}")
        Return sb.ToString()

    End Function

    ''' <summary>Saves a band of the tab panel around the given row control.</summary>
    Private Sub SaveRow(panel As Panel, preamp As Control, slider As Control, path As String)

        Using shot As Bitmap = RenderPanel(panel)
            ' The band starts 24 px above the row control, clamped at 0, and spans its height plus
            ' 34 px, cut at the panel bottom; with Top 100 and Height 26 it covers rows 76 to 136.
            Dim bandTop As Integer = Math.Max(0, preamp.Top - 24)
            Dim bandRect As New Rectangle(0, bandTop, panel.Width,
                                          Math.Min(panel.Height - bandTop, preamp.Height + 34))
            ' Clone needs the rectangle inside the snapshot; the width is the panel width and the
            ' height is clipped above, so the band stays within it.
            Using band As Bitmap = shot.Clone(bandRect, shot.PixelFormat)
                band.Save(path, Imaging.ImageFormat.Png)
            End Using
        End Using

    End Sub

    Private Sub SavePanel(panel As Panel, path As String)
        Using shot As Bitmap = RenderPanel(panel)
            shot.Save(path, Imaging.ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>
    ''' Returns a new panel-sized bitmap that the caller must dispose; child controls are drawn one
    ''' by one rather than capturing the screen.
    ''' </summary>
    Private Function RenderPanel(panel As Panel) As Bitmap

        Dim bmp As New Bitmap(panel.Width, panel.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.FromArgb(28, 31, 38))
        End Using
        ' Back-most children are drawn first, so the front ones end up on top.
        For Each child As Control In panel.Controls.Cast(Of Control)().Reverse()
            ' Hidden children are skipped to match what is on screen, and zero-size ones because a
            ' Bitmap cannot have a zero dimension.
            If child.Visible AndAlso child.Width > 0 AndAlso child.Height > 0 Then
                Using part As New Bitmap(child.Width, child.Height)
                    Using g As Graphics = Graphics.FromImage(part)
                        ' Pre-filled with the panel background, so any area the child leaves
                        ' unpainted matches the panel.
                        g.Clear(Color.FromArgb(28, 31, 38))
                    End Using
                    child.DrawToBitmap(part, New Rectangle(0, 0, child.Width, child.Height))
                    Using g As Graphics = Graphics.FromImage(bmp)
                        ' Children's Left and Top are panel-relative, so each part lands where the
                        ' child sits in the panel.
                        g.DrawImageUnscaled(part, child.Left, child.Top)
                    End Using
                End Using
            End If
        Next
        Return bmp

    End Function

End Module
End Namespace
