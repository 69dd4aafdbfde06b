Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Text

Namespace CW1
Module TestAudioCardLayout

    ''' <summary>Checks the layout of the Operate tab's Audio card and of the
    ''' cards on the Settings -> Audio page for both the client and the host
    ''' role.  Rows must line up and no card may overlap a card laid out above
    ''' it.  Pictures of the cards are saved to the temp folder.  Returns one
    ''' PASS / FAIL line per check and a summary line.</summary>
    Public Function RunTests() As String
        ' Saved so the Finally block can put it back, even after an exception.
        Dim previousLicenseContext As LicenseContext = LicenseManager.CurrentContext
        Dim results As New StringBuilder()
        Dim passed = 0, failed = 0
        ' Every check adds one PASS or FAIL line and bumps one of the two counters used by the
        ' summary.
        Dim check As Action(Of Boolean, String) = Sub(ok As Boolean, name As String)
                                                      If ok Then passed += 1 Else failed += 1
                                                      results.AppendLine((If(ok, "PASS ", "FAIL ")) & name)
                                                  End Sub

        Dim saveFolder = IO.Path.Combine(IO.Path.GetTempPath(), "OpenShack-AudioCardLayout")
        ' This does nothing if the folder already exists.
        IO.Directory.CreateDirectory(saveFolder)

        Try
            ' Run the throwaway form under a design-time licence context; the
            ' previous context is restored at the end.
            LicenseManager.CurrentContext = New ComponentModel.Design.DesigntimeLicenseContext()
            ' Clear the synchronization context before creating the form.
            Threading.SynchronizationContext.SetSynchronizationContext(Nothing)

            Using form As New FormRemoteConnect()
                ' Show the form off-screen and out of the taskbar, so its
                ' controls lay out and render without the window appearing.
                form.StartPosition = FormStartPosition.Manual
                ' This is far outside any screen, so the window never shows while it still lays
                ' out and paints.
                form.Location = New Point(-20000, -20000)
                form.ShowInTaskbar = False
                form.Show()

                ' A tab page's controls only render while the page is selected.
                BringToFrontThroughTabs(form.cardOpAudio)
                ' Lets pending layout and paint messages run before anything is measured.
                Application.DoEvents()

                Dim privateFlags = BindingFlags.Instance Or BindingFlags.NonPublic
                Dim frmType = GetType(FormRemoteConnect)
                ' No instance is connected in a test run, so the role is set
                ' through the private role field and the audio cards laid out again.
                Dim applyRole = Sub(role As String)
                                    ' If a field or method is not found, this line or the Invoke
                                    ' calls below fail. The Catch then reports the failure as a
                                    ' single "Threw" line.
                                    frmType.GetField("_currentInstanceRole", privateFlags).SetValue(form, role)
                                    frmType.GetMethod("ApplyMicPolicyControlVisibility", privateFlags).Invoke(form, Nothing)
                                    frmType.GetMethod("LayoutAudioCards", privateFlags).Invoke(form, Nothing)
                                    Application.DoEvents()
                                End Sub

                Dim opAudio = form.cardOpAudio
                ' Passes only when the dropdown is no longer a direct child of the Operate tab's
                ' Audio card.
                check.Invoke(Not opAudio.Controls.Contains(form.cmbMicPolicy),
                             "The Mic dropdown is no longer on the Operate tab's Audio card")

                For Each role In {"Client", "Host"}
                    ' Each role lays out the Operate tab's Audio card on its own.
                    applyRole(role)

                    BringToFrontThroughTabs(opAudio)
                    Application.DoEvents()

                    ' The visible rows of the Operate tab's Audio card.
                    Dim siblings = New Control() {form.lblOpAudioSection, form.cbAutoStartAudio,
                    form.lblActiveTxDevice, form.lblActiveRxDevice,
                    form.lblRxVolumeCaption, form.lvlRxLevel, form.lblDeviceVolumeCaption,
                    form.cbMuteRx, form.lblTxVolumeCaption, form.lvlTxLevel,
                    form.lblTxDeviceVolumeCaption, form.cbMuteTx}.
                    Where(Function(c) c.Visible).ToList()

                    ' Every row starts at the same left x.
                    check.Invoke(siblings.All(Function(c) c.Left = 14),
                             $"[{role}] Every row of the Audio card starts at x 14: " &
                             String.Join(", ", siblings.Where(Function(c) c.Left <> 14).
                                 Select(Function(c) $"{c.Name} at {c.Left}")))

                    ' Drawn pixels: the level bars start where the Audio and Mute RX
                    ' checkboxes start, and the captions where the title and the TX
                    ' line start.
                    Dim inkLefts = siblings.ToDictionary(Function(c) c.Name, Function(c) InkLeft(c))
                    check.Invoke(inkLefts("lvlRxLevel") = inkLefts("cbAutoStartAudio") AndAlso
                             inkLefts("lvlTxLevel") = inkLefts("cbAutoStartAudio") AndAlso
                             inkLefts("cbMuteRx") = inkLefts("cbAutoStartAudio"),
                             $"[{role}] Drawn: the RX / TX bars start where the Audio and Mute RX boxes start (bars {inkLefts("lvlRxLevel")} / {inkLefts("lvlTxLevel")}, boxes {inkLefts("cbAutoStartAudio")} / {inkLefts("cbMuteRx")})")
                    ' The captions are allowed 1 px of difference from the TX line; the bars and
                    ' boxes above must match exactly.
                    check.Invoke(
                    {"lblRxVolumeCaption", "lblDeviceVolumeCaption", "lblTxVolumeCaption",
                     "lblTxDeviceVolumeCaption", "lblActiveTxDevice", "lblOpAudioSection"}.
                    All(Function(n) Math.Abs(inkLefts(n) - inkLefts("lblActiveTxDevice")) <= 1),
                    $"[{role}] Drawn: the four slider captions start where the title and the TX / RX lines start ({String.Join(", ", inkLefts.Where(Function(p) p.Key.StartsWith("lbl")).Select(Function(p) p.Key & " " & p.Value))})")

                    ' Each level bar ends before its volume slider starts.
                    For Each pair In {(form.lvlRxLevel, form.tbRxVolume), (form.lvlTxLevel, form.tbTxVolume)}
                        ' A bar must end at least 4 px before its slider starts.
                        check.Invoke(pair.Item1.Right <= pair.Item2.Left - 4,
                        $"[{role}] {pair.Item1.Name} ({pair.Item1.Left}-{pair.Item1.Right}, {pair.Item1.Width} px) ends before {pair.Item2.Name} (x {pair.Item2.Left})")
                    Next

                    ' Each caption's text ends before its own minimum label begins,
                    ' and that label ends before the slider.
                    For Each pair In {(form.lblRxVolumeCaption, form.lblRxVolumeMin),
                                   (form.lblDeviceVolumeCaption, form.lblDeviceVolumeMin),
                                   (form.lblTxVolumeCaption, form.lblTxVolumeMin),
                                   (form.lblTxDeviceVolumeCaption, form.lblTxDeviceVolumeMin)}
                        ' PreferredSize gives the width the caption's text needs, which can be
                        ' less than the label's Width.
                        check.Invoke(pair.Item1.Left + pair.Item1.PreferredSize.Width <= pair.Item2.Left AndAlso
                                 pair.Item2.Right <= form.tbRxVolume.Left,
                                 $"[{role}] ""{pair.Item1.Text}"" ends at {pair.Item1.Left + pair.Item1.PreferredSize.Width}, before ""{pair.Item2.Text}"" ({pair.Item2.Left}-{pair.Item2.Right}, slider at {form.tbRxVolume.Left})")
                    Next

                    ' 'Mute RX' must not run into the 'Mute RX during TX' box beside it.
                    check.Invoke(Not form.cbMuteRx.Bounds.IntersectsWith(form.cbMuteRxDuringTx.Bounds),
                             $"[{role}] Mute RX ({form.cbMuteRx.Left}-{form.cbMuteRx.Right}) clear of Mute RX during TX ({form.cbMuteRxDuringTx.Left})")

                    ' 'Mute TX' belongs to the host's Audio card and only shows there.
                    check.Invoke(form.cbMuteTx.Visible = (role = "Host"),
                             $"[{role}] Mute TX checkbox {(If(role = "Host", "shown", "hidden"))} on the Audio card")

                    SaveCard(opAudio, IO.Path.Combine(saveFolder, $"operate-audio-card-{role.ToLowerInvariant()}.png"))
                Next

                Dim audioTab As TabPage = form.tabSettingsAudio
                For Each role In {"Client", "Host"}
                    ' The Settings -> Audio page lays out its own cards, and no
                    ' card may overlap a card above it.
                    applyRole(role)
                    BringToFrontThroughTabs(form.cardAudioDevices)
                    Application.DoEvents()

                    Dim micCard = form.cardAudioMic
                    If role = "Client" Then
                        ' The mic policy lives on its own Microphone card.
                        check.Invoke(micCard.Visible AndAlso form.cmbMicPolicy.Parent Is micCard AndAlso form.cmbMicPolicy.Visible,
                                 "[Client] The Mic dropdown is in its own Microphone card on Settings → Audio")
                        ' The gap between the two cards must equal the Audio source and target
                        ' card's left margin. For example, Left 10 and Bottom 200 put the
                        ' Microphone card's Top at 210.
                        check.Invoke(micCard.Top = form.cardAudioDevices.Bottom + form.cardAudioDevices.Left,
                                 $"[Client] The Microphone card sits right below Audio source and target ({form.cardAudioDevices.Bottom} -> {micCard.Top})")

                        ' The card's visible rows - title, dropdown, hint - fit inside it.
                        Dim micCardKids = micCard.Controls.Cast(Of Control)().
                        Where(Function(c) c.Visible).ToList()
                        ' An auto-size label is judged by its text width; other controls by their
                        ' Width. Controls starting left of or above the client area also count as
                        ' overflowing.
                        Dim overflowing = micCardKids.Where(Function(c) c.Left < 0 OrElse c.Top < 0 OrElse
                                                           c.Left + If(TypeOf c Is Label AndAlso c.AutoSize, c.PreferredSize.Width, c.Width) > micCard.ClientSize.Width OrElse
                                                           c.Bottom > micCard.ClientSize.Height).ToList()
                        ' The Microphone card must show exactly three controls: title, dropdown
                        ' and hint.
                        check.Invoke(micCardKids.Count = 3 AndAlso overflowing.Count = 0,
                                 $"[Client] Title, dropdown and hint fit the card ({String.Join(", ", micCardKids.Select(Function(c) $"{c.Name} {c.Bounds}"))} in {micCard.ClientSize})")

                        check.Invoke(form.cmbMicPolicy.Left = form.lblAudioMicSection.Left AndAlso
                                 form.lblAudioMicHint.Left = form.lblAudioMicSection.Left,
                                 "[Client] Title, dropdown and hint share the card's left edge (x 14)")

                        ' Save the part of the page from the source / target card
                        ' down to the digital audio card.
                        Dim audioArea As New Rectangle(0, form.cardAudioDevices.Top,
                                                       audioTab.ClientSize.Width,
                                                       form.cardDigitalAudio.Bottom - form.cardAudioDevices.Top + 10)
                        SaveArea(audioTab, audioArea, IO.Path.Combine(saveFolder, "settings-audio-client.png"))
                    Else
                        ' The host's Operate card keeps its Mute TX row, so the
                        ' Settings -> Audio page shows no Microphone card.
                        check.Invoke(Not micCard.Visible AndAlso Not form.cardDigitalAudio.Visible,
                                 "[Host] No Microphone card (the host has Mute TX on the Operate tab)")
                    End If

                    Dim sortedCards = audioTab.Controls.Cast(Of Control)().
                        Where(Function(c) c.Visible).OrderBy(Function(c) c.Top).ToList()
                    ' Only pairs with a strictly smaller Top are compared, so each overlapping
                    ' pair is reported once. Cards with equal Tops are not compared.
                    Dim cardsOverlapping = (From above In sortedCards
                                            From below In sortedCards
                                            Where above IsNot below AndAlso above.Top < below.Top AndAlso
                                                  above.Bounds.IntersectsWith(below.Bounds)
                                            Select $"{above.Name}/{below.Name}").ToList()
                    check.Invoke(cardsOverlapping.Count = 0,
                             $"[{role}] Settings → Audio: no card on another ({String.Join(", ", sortedCards.Select(Function(c) c.Name))})" &
                             If(cardsOverlapping.Count > 0, ": " & String.Join(", ", cardsOverlapping), ""))
                Next
            End Using

        Catch ex As Exception
            ' An exception counts as one failure and skips all later checks; the summary line is
            ' still written.
            check.Invoke(False, "Threw: " & ex.ToString())
        Finally
            ' Restored whether the checks finished or threw.
            LicenseManager.CurrentContext = previousLicenseContext
        End Try

        ' The summary is appended last, after any "Threw" line.
        results.AppendLine($"{passed} passed, {failed} failed.")
        Return results.ToString()
    End Function

    Friend Function InkLeft(c As Control) As Integer
        ' A Bitmap cannot have a zero or negative size. A control with no area, or one with no
        ' ink, yields -1.
        If c.Width <= 0 OrElse c.Height <= 0 Then Return -1
        Using b As New Bitmap(c.Width, c.Height)
            Using g As Graphics = Graphics.FromImage(b)
                ' Transparent parts of the control then read as the parent's colour and are not
                ' taken for ink.
                g.Clear(c.Parent.BackColor)
            End Using
            c.DrawToBitmap(b, New Rectangle(0, 0, c.Width, c.Height))

            Dim background = c.Parent.BackColor
            ' Columns are scanned outermost, so the first column holding any ink gives the left
            ' edge, whatever its height.
            For x = 0 To b.Width - 1
                For y = 0 To b.Height - 1
                    Dim px = b.GetPixel(x, y)
                    ' Channel distances are summed, so a pixel counts as ink only when R, G and B
                    ' together differ from the background by more than 60. For example, against
                    ' (240,240,240) a pixel of (200,240,240) differs by 40 and is skipped, while
                    ' (200,200,230) differs by 90 and counts.
                    If Math.Abs(CInt(px.R) - CInt(background.R)) + Math.Abs(CInt(px.G) - CInt(background.G)) +
               Math.Abs(CInt(px.B) - CInt(background.B)) > 60 Then
                        Return c.Left + x
                    End If
                Next
            Next
        End Using
        Return -1
    End Function

    ''' <summary>A tab page's contents only render when its TabControl has made
    ''' it the selected page - walk up to the enclosing TabControl(s) and
    ''' select it, so the page's controls can be bitmapped.</summary>
    Private Sub BringToFrontThroughTabs(target As Control)
        Dim ctrl As Control = target
        While ctrl IsNot Nothing
            Dim pg As TabPage = TryCast(ctrl, TabPage)
            If pg IsNot Nothing Then
                Dim tabs = TryCast(pg.Parent, TabControl)
                If tabs IsNot Nothing Then
                    ' A page missing from its TabControl's collection is added back so it can be
                    ' selected. The loop continues upward, so every enclosing TabControl selects
                    ' the page on the path.
                    If Not tabs.TabPages.Contains(pg) Then tabs.TabPages.Add(pg)
                    tabs.SelectedTab = pg
                End If
            End If
            ctrl = ctrl.Parent
        End While
    End Sub

    ''' <summary>Render a rectangle of the page (in the page's co-ordinates)
    ''' into a PNG by bitmapping each overlapping card and placing it in position.</summary>
    Private Sub SaveArea(page As Control, area As Rectangle, path As String)
        ' Bitmap needs a width and height of at least 1.
        Using bmp As New Bitmap(Math.Max(1, area.Width), Math.Max(1, area.Height))
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(page.BackColor)

                For Each c As Control In page.Controls
                    If Not c.Visible OrElse Not c.Bounds.IntersectsWith(area) Then Continue For

                    ' The same scratch file is reused for every card, inside the folder RunTests
                    ' creates.
                    Dim tmp As String = IO.Path.Combine(IO.Path.GetTempPath(), "OpenShack-AudioCardLayout", "_card.png")
                    SaveCard(c, tmp)
                    ' Disposing the image releases the file, so the next card can overwrite the
                    ' same temporary file.
                    Using img As Image = Image.FromFile(tmp)
                        g.DrawImage(img, c.Left - area.Left, c.Top - area.Top)
                    End Using
                Next
            End Using
            bmp.Save(path, Imaging.ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>Render a card (its background plus every visible child) into a PNG.</summary>
    Private Sub SaveCard(card As Control, path As String)
        ' The card is drawn first, then each visible child again at its own position on top.
        ' Zero-sized children are skipped because a Bitmap cannot be that small.
        Using bmp As New Bitmap(card.Width, card.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                Using layer As New Bitmap(card.Width, card.Height)
                    Using lg As Graphics = Graphics.FromImage(layer)
                        lg.Clear(card.BackColor)
                    End Using
                    card.DrawToBitmap(layer, New Rectangle(0, 0, card.Width, card.Height))
                    g.DrawImage(layer, 0, 0)
                End Using
                For Each c As Control In card.Controls
                    If Not c.Visible OrElse c.Width <= 0 OrElse c.Height <= 0 Then Continue For
                    Using layer As New Bitmap(c.Width, c.Height)
                        c.DrawToBitmap(layer, New Rectangle(0, 0, c.Width, c.Height))
                        g.DrawImage(layer, c.Left, c.Top)
                    End Using
                Next
            End Using
            bmp.Save(path, Imaging.ImageFormat.Png)
        End Using
    End Sub
End Module
End Namespace
