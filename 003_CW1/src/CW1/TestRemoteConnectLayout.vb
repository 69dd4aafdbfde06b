' Opens the Remote Connect form off screen and lays it out as the Client and then as the Host,
' checking the bounds of visible controls on every tab. The results are appended as PASS, FAIL and
' INFO lines to a text report, which RunTests returns. RunTests holds the form, the counters and
' the report, and it calls the form's private members through reflection in a fixed order: build
' the shell, show the form, size the buttons, then apply each role. BringToFrontThroughTabs
' selects the tabs above a page before the page is measured. SeenBounds gives the width an
' auto-sized label really draws in, for the overlap tests. SaveWindow and the recursive DrawTree
' paint the control tree into a PNG in a temp folder.
Imports System.Drawing.Imaging
Imports System.IO

Namespace CW1
Module TestRemoteConnectLayout

' Lay out the Remote Connect window off screen for both instance roles,
' report every overlap and size error, and save a PNG per tab.

    Public Function RunTests() As String
        ' The check lambda captures passed and failed and adds one to one of them for each
        ' assertion, so the totals that end the report count every check made before a failure or
        ' the end of the run.
        Dim passed As Integer = 0
        Dim failed As Integer = 0
        Dim report As New System.Text.StringBuilder
        Dim check As Action(Of Boolean, String) =
            Sub(ok As Boolean, name As String)
                If ok Then passed += 1 Else failed += 1
                report.AppendLine((If(ok, "PASS ", "FAIL ")) & name)
            End Sub
        ' CreateDirectory leaves an existing folder as it is, so a repeated run overwrites
        ' screenshots that have the same name.
        Dim outDir As String = Path.Combine(Path.GetTempPath(), "OpenShack-RemoteConnectLayout")
        IO.Directory.CreateDirectory(outDir)
        ' The current license context is saved so that the Finally block can restore it, whether
        ' the run ends normally or throws.
        Dim licContext As System.ComponentModel.LicenseContext =
            System.ComponentModel.LicenseManager.CurrentContext
        Try
            ' Build the form under the design time license context and
            ' without a synchronization context.
            System.ComponentModel.LicenseManager.CurrentContext =
                New System.ComponentModel.Design.DesigntimeLicenseContext
            System.Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
            ' A single form instance serves both roles, so any state the Client pass leaves behind
            ' is still there for the Host pass; the form is disposed only after both passes.
            Using form As New FormRemoteConnect
                Dim bf As System.Reflection.BindingFlags =
                    System.Reflection.BindingFlags.Instance Or
                    System.Reflection.BindingFlags.NonPublic
                Dim t As Type = GetType(FormRemoteConnect)
                ' The shell is built before Show; the button widths and the command center
                ' placement are applied only after Show and one DoEvents pass.
                t.GetMethod("InitializeV2Shell", bf).Invoke(form, Nothing)
                form.StartPosition = FormStartPosition.Manual
                ' The far negative location keeps the shown window off the visible desktop while
                ' the form is still shown and laid out.
                form.Location = New Point(-20000, -20000)
                form.ShowInTaskbar = False
                form.Show()
                Application.DoEvents()
                t.GetMethod("ApplyUniformButtonWidths", bf).Invoke(form, Nothing)
                t.GetMethod("PositionCommandCenterButton", bf).Invoke(form, Nothing)

                ' Clear the size limits so the window can be sized to fit tabMain.
                form.MinimumSize = Size.Empty
                form.MaximumSize = Size.Empty
                form.Width = form.tabMain.Width + 20
                form.Height = form.tabMain.Height + 102
                Application.DoEvents()
                report.AppendLine(String.Format(
                    "INFO window {0} x {1}, tabMain {2}", form.Width, form.Height, form.tabMain.Bounds))

                For Each role As String In {"Client", "Host"}
                    ' Switch the role without loading settings, then apply the role layout.
                    t.GetField("_isLoadingSettings", bf).SetValue(form, True)
                    form.cmbInstanceRole.SelectedItem = role
                    t.GetField("_isLoadingSettings", bf).SetValue(form, False)
                    Try
                        t.GetMethod("ApplyInstanceRoleMode", bf).Invoke(form, Nothing)
                    Catch ex As Reflection.TargetInvocationException
                        report.AppendLine(String.Format(
                            "INFO [{0}] ApplyInstanceRoleMode threw {1}: {2} - layout parts applied one by one",
                            role, ex.InnerException?.GetType().Name, ex.InnerException?.Message))
                        t.GetMethod("ApplyMicPolicyControlVisibility", bf).Invoke(form, Nothing)
                        t.GetMethod("LayoutAudioCards", bf).Invoke(form, Nothing)
                        t.GetMethod("PlaceCatServiceRow", bf).Invoke(form, {role = "Host"})
                    End Try
                    Dim visibleRoleTab As TabPage =
                        If(role = "Host", form.tabSettingsRigHost, form.tabSettingsRigClient)
                    Dim hiddenRoleTab As TabPage =
                        If(role = "Host", form.tabSettingsRigClient, form.tabSettingsRigHost)

                    ' The role page that is not in use is parked first, and the page for the
                    ' current role is shown second.
                    t.GetMethod("ParkRoleSettingsPage", bf).Invoke(form, {hiddenRoleTab})
                    t.GetMethod("ShowRoleSettingsPage", bf).Invoke(form, {visibleRoleTab})
                    Application.DoEvents()

                    Dim ops As TabPage = form.tabOperation
                    BringToFrontThroughTabs(ops)
                    Application.DoEvents()

                    ' Only visible direct children of the Session page count as cards; if none is
                    ' visible, Max throws and the outer Catch turns the whole run into one
                    ' failure.
                    Dim cards As List(Of Control) = ops.Controls.Cast(Of Control)().Where(Function(c) c.Visible).ToList()
                    Dim lastCardEnd As Integer = cards.Max(Function(c) c.Bottom)

                    ' Two visible cards collide when their bounds intersect.
                    Dim collisions As List(Of String) =
                        (From a In cards, b In cards
                         Where String.CompareOrdinal(a.Name, b.Name) < 0 AndAlso a.Bounds.IntersectsWith(b.Bounds)
                         Select $"{a.Name}/{b.Name}").ToList()
                    report.AppendLine($"INFO [{role}] Session page {ops.ClientSize}, cards: " &
                        String.Join("; ", (From c In cards
                                           Order By c.Left, c.Top
                                           Select $"{c.Name} {c.Top}-{c.Bottom} (h {c.Height})")))
                    ' For example, a 600 px page passes when the last card ends at 592 or higher
                    ' up, and fails when it ends at 593.
                    check(lastCardEnd + 8 <= ops.ClientSize.Height,
                        $"[{role}] Session tab: all cards fit with 8 px below (last card ends at {lastCardEnd}, page {ops.ClientSize.Height})")
                    ' Pairs are taken in ordinal name order, so each pair is tested once and a
                    ' control is never tested against itself; two cards with the same Name are
                    ' never compared.
                    check(collisions.Count = 0, "[" & role & "] Session tab: no card on another" &
                        If(collisions.Count > 0, ": " & String.Join(", ", collisions), ""))

                    ' A column is made of the cards with exactly the same Left. The gaps come from
                    ' Top minus the Bottom of the card above: Bottom 120 and next Top 127 gives 7,
                    ' which passes. A column with one card yields no gaps and no check.
                    For Each columnGroup In cards.GroupBy(Function(c) c.Left)
                        Dim column As List(Of Control) = columnGroup.OrderBy(Function(c) c.Top).ToList()
                        Dim cardGaps As List(Of Integer) = (From i In Enumerable.Range(1, Math.Max(0, column.Count - 1))
                                                            Select column(i).Top - column(i - 1).Bottom).ToList()
                        If cardGaps.Count > 0 Then
                            check(cardGaps.All(Function(g) g >= 6 AndAlso g <= 8),
                                $"[{role}] Session tab column x {columnGroup.Key}: cards 6-8 px apart " &
                                $"({String.Join(", ", cardGaps)} px)")
                        End If
                    Next

                    Dim isHostRole As Boolean = (role = "Host")
                    ' For Client the CAT box must sit one row pitch below TRX Emu: with RigCtld at
                    ' 40 and TRX at 64, CAT must be at 88. For Host it must take TRX's own Top.
                    check(form.cbAutoStartTrx.Visible = (Not isHostRole) AndAlso
                          form.cbLocalPttOut.Visible = (Not isHostRole) AndAlso
                          form.cbMuteTx.Visible = isHostRole AndAlso
                          form.cbAutoStartCom.Top = If(isHostRole,
                              form.cbAutoStartTrx.Top,
                              form.cbAutoStartTrx.Top + (form.cbAutoStartTrx.Top - form.cbAutoStartRigCtld.Top)),
                          $"[{role}] Role layout applied: TRX Emu {If(isHostRole, "hidden", "shown")}, " &
                          $"CAT at y {form.cbAutoStartCom.Top}, Local PTT out {If(isHostRole, "hidden", "shown")}, " &
                          $"Mute TX {If(isHostRole, "shown", "hidden")}")

                    SaveWindow(form, Path.Combine(outDir, $"{role.ToLowerInvariant()}-session.png"))

                    ' The long identity text fills the connection card so that the single-line
                    ' title, note and role layout is tested with text that overflows it.
                    t.GetMethod("UpdateRemoteIdentityDisplay", bf).
                      Invoke(form, {"N0CALL-HOME", "IC-7610, 100 W into a 3-element Yagi at 18 m, remote via fibre, please QSY when asked"})

                    ' With a remote identity shown, no two controls on these cards overlap.
                    Application.DoEvents()
                    For Each card As Control In {form.cardOpConnect, form.cardOpCwPtt}
                        Dim visible As List(Of Control) = card.Controls.Cast(Of Control)().Where(Function(c) c.Visible).ToList()
                        ' SeenBounds is used here, so an auto-sized label whose text is drawn
                        ' wider than its Bounds still counts as overlapping its neighbour.
                        Dim underButton As List(Of String) =
                            (From a In visible, b In visible
                             Where String.CompareOrdinal(a.Name, b.Name) < 0 AndAlso SeenBounds(a).IntersectsWith(SeenBounds(b))
                             Select $"{a.Name}/{b.Name}").ToList()
                        check(underButton.Count = 0,
                            $"[{role}] {card.Name}: no two controls overlap" &
                            If(underButton.Count > 0, ": " & String.Join(", ", underButton), ""))
                    Next
                    ' Left to right, the title must end before the note starts and the note before
                    ' the Role label; both labels must truncate with an ellipsis, and the Connect
                    ' button must start below the role combo.
                    check(form.lblOpConnectSection.Right <= form.lblOpRemoteNote.Left AndAlso
                          form.lblOpRemoteNote.Right <= form.lblInstanceRole.Left AndAlso
                          form.lblOpRemoteNote.AutoEllipsis AndAlso form.lblOpConnectSection.AutoEllipsis AndAlso
                          form.btnConnect.Top >= form.cmbInstanceRole.Bottom,
                          $"[{role}] Connection card: title (to {form.lblOpConnectSection.Right}), note " &
                          $"({form.lblOpRemoteNote.Left}-{form.lblOpRemoteNote.Right}) and Role ({form.lblInstanceRole.Left}) " &
                          $"on one line, ending in ..., buttons below (y {form.btnConnect.Top})")
                    SaveWindow(form, Path.Combine(outDir, $"{role.ToLowerInvariant()}-session-connected.png"))
                    ' The identity is reset to empty strings before the per-card content checks,
                    ' so those checks measure the cards without it.
                    t.GetMethod("UpdateRemoteIdentityDisplay", bf).Invoke(form, {"", ""})

                    ' The content of each card stays inside the card.
                    For Each card As Control In cards
                        Dim cardContent As List(Of Control) = card.Controls.Cast(Of Control)().Where(Function(c) c.Visible).ToList()
                        If cardContent.Count = 0 Then Continue For
                        ' An auto-sized label is measured by PreferredSize.Height instead of
                        ' Height: a label at Top 80 wanting 34 px ends at 114, even if its Height
                        ' is 20.
                        Dim cardContentEnd As Integer = cardContent.Max(
                            Function(c) c.Top + If(TypeOf c Is Label AndAlso c.AutoSize, c.PreferredSize.Height, c.Height))
                        report.AppendLine($"INFO [{role}] {card.Name}: content ends at {cardContentEnd} of {card.ClientSize.Height}")
                        check(cardContentEnd <= card.ClientSize.Height,
                            $"[{role}] {card.Name}: content inside the card (ends at {cardContentEnd} of {card.ClientSize.Height})")
                    Next

                    Dim allPages As New List(Of TabPage)
                    allPages.Add(form.tabStations)
                    allPages.Add(form.tabStatus)
                    allPages.Add(form.tabDebug)
                    ' The pages of tabSettingsSplit include whichever role page
                    ' ShowRoleSettingsPage left in the collection for this role.
                    allPages.AddRange(form.tabSettingsSplit.TabPages.Cast(Of TabPage)())
                    For Each page In allPages
                        BringToFrontThroughTabs(page)
                        Application.DoEvents()
                        Dim visibleControls As List(Of Control) =
                            page.Controls.Cast(Of Control)().Where(Function(c) c.Visible).ToList()
                        If visibleControls.Count = 0 Then Continue For
                        ' AutoScrollPosition.Y is zero or negative, so subtracting it gives the
                        ' unscrolled position: Bottom 300 at a scroll of -120 gives 420.
                        Dim contentEnd As Integer = visibleControls.Max(Function(c) c.Bottom - page.AutoScrollPosition.Y)
                        report.AppendLine($"INFO [{role}] {page.Name} ({page.Text}): page {page.ClientSize}, content to {contentEnd}" &
                            If(contentEnd > page.ClientSize.Height, ", scrolls", ""))
                        ' The check passes when the content fits or when the page has AutoScroll;
                        ' only the Stations page must also fit outright.
                        check(Not (contentEnd > page.ClientSize.Height) OrElse page.AutoScroll,
                            $"[{role}] {page.Name}: content taller than the page scrolls ({contentEnd} in {page.ClientSize.Height})")

                        ' The Stations page must fit without scrolling.
                        If page Is form.tabStations Then
                            check(contentEnd + 8 <= page.ClientSize.Height,
                                $"[{role}] {page.Text}: fits without scrolling, 8 px below ({contentEnd} in {page.ClientSize.Height})")
                        End If

                        SaveWindow(form, Path.Combine(outDir, $"{role.ToLowerInvariant()}-{page.Name}.png"))
                    Next
                Next
            End Using
        Catch ex As Exception
            ' Any exception counts as one failure with its full trace, and the checks that were
            ' not reached are not counted at all.
            check(False, "Threw: " & ex.ToString())
        Finally
            System.ComponentModel.LicenseManager.CurrentContext = licContext
        End Try

        report.AppendLine($"{passed} passed, {failed} failed.")
        Return report.ToString()
    End Function

    ' The bounds an auto-sized label actually draws in.
    Private Function SeenBounds(c As Control) As Rectangle
        ' The Height is kept and only the width comes from PreferredSize, so a label 100 px wide
        ' whose text needs 140 px is treated as 140 px wide.
        If TypeOf c Is Label AndAlso c.AutoSize Then
            Return New Rectangle(c.Left, c.Top, c.PreferredSize.Width, c.Height)
        End If
        Return c.Bounds
    End Function

    ' Selects every tab page on the way from the control up to the form,
    ' so the control is laid out as it is when shown.
    Private Sub BringToFrontThroughTabs(target As Control)
        ' The walk climbs Parent links until it passes the form, selecting each TabPage in its
        ' TabControl on the way.
        Dim current As Control = target
        Do While current IsNot Nothing
            Dim page As TabPage = TryCast(current, TabPage)
            If page IsNot Nothing Then
                Dim owner As TabControl = TryCast(page.Parent, TabControl)
                If owner IsNot Nothing Then
                    ' A page that is no longer in its parent TabControl's TabPages is added back
                    ' before it is selected.
                    If Not owner.TabPages.Contains(page) Then owner.TabPages.Add(page)
                    owner.SelectedTab = page
                End If
            End If
            current = current.Parent
        Loop
    End Sub

    Private Sub SaveWindow(form As Form, path As String)
        ' The bitmap has the window's full outer size and is first filled with the form's
        ' BackColor, so areas no control covers keep that color.
        Using bmp As New Bitmap(form.Width, form.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(form.BackColor)
                DrawTree(g, form, Point.Empty)
            End Using
            bmp.Save(path, ImageFormat.Png)
        End Using
    End Sub

    ' Renders every visible control into its own bitmap, recursively,
    ' and draws it at its place in the window.
    Private Sub DrawTree(g As Graphics, parent As Control, origin As Point)
        ' The Controls collection lists the topmost control first, so the reversed order paints
        ' controls lower in the z-order first and the topmost last.
        For Each child As Control In parent.Controls.Cast(Of Control)().Reverse()
            ' Hidden controls and controls with no width or height are skipped together with their
            ' whole subtree.
            If Not child.Visible OrElse child.Width <= 0 OrElse child.Height <= 0 Then Continue For
            Dim location As Point = New Point(origin.X + child.Left, origin.Y + child.Top)
            ' If a control fails to render, its image is left out silently and its children are
            ' still visited.
            Try
                Using controlImage As New Bitmap(child.Width, child.Height)
                    child.DrawToBitmap(controlImage, New Rectangle(0, 0, child.Width, child.Height))
                    g.DrawImage(controlImage, location)
                End Using
            Catch
            End Try
            ' Children of grids, combo boxes and numeric up-downs are not drawn one by one; the
            ' parent's own image stands for them.
            If child.HasChildren AndAlso Not (TypeOf child Is DataGridView) AndAlso
               Not (TypeOf child Is ComboBox) AndAlso Not (TypeOf child Is NumericUpDown) Then
                Dim childOrigin As Point = If(TypeOf child Is ScrollableControl,
                    New Point(location.X, location.Y), location)
                ' Each level adds the child's Left and Top to the origin, so nested controls are
                ' drawn at their position in window coordinates.
                DrawTree(g, child, childOrigin)
            End If
        Next
    End Sub

End Module
End Namespace
