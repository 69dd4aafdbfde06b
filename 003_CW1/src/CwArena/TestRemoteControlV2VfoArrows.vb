Imports System.Reflection

Namespace CW1
'==============================================================================================================================================
' Rendering tests for the VFO arrow buttons in RemoteControl-V2 (MAIN tab): the A→B, B→A and A↔B buttons
' draw their arrow in a larger font than the letters.
'
'   - SplitArrowRuns splits a caption into letter runs and arrow runs;
'   - SPLIT keeps a plain caption, and the arrow buttons keep their size;
'   - the arrow drawn at ArrowFontSize is larger than the arrow drawn in the caption font;
'   - both letters sit at the same height as in the plain caption, the arrow is centred on them
'     with the same gap on each side, and the caption is centred in the button.
'
' The MAIN panel is moved into an off-screen borderless window so that its buttons can be rendered.
' Enlarged PNG snapshots are written to a folder in the temp directory.
'==============================================================================================================================================
Module TestRemoteControlV2VfoArrows

    ''' <summary>
    ''' The result of measuring one button's glyph: the ink <see cref="Groups"/> split by its empty columns.
    ''' Each group is normally one arrow or one letter glyph.
    ''' </summary>
    Private Structure Ink
        Public Groups As List(Of Rectangle)
    End Structure

    ''' <summary>
    ''' Render a control to a fresh bitmap onto a button-face background.
    ''' </summary>
    Private Function RenderButton(b As Control) As Bitmap
        Dim bmp As New Bitmap(b.Width, b.Height)
        Using g = Graphics.FromImage(bmp)
            ' Clearing first gives pixels the control does not paint the panel colour instead of
            ' transparent black, which would measure as brightness 0.
            g.Clear(Color.FromArgb(28, 31, 38))
        End Using
        b.DrawToBitmap(bmp, New Rectangle(0, 0, b.Width, b.Height))
        Return bmp
    End Function

    ''' <summary>
    ''' Find the bright ink in a rendered button: per column the top and bottom bright pixel (border and
    ''' gap rows excluded), grouped into runs of adjacent ink columns. A pixel counts as ink when it is
    ''' brighter than the midpoint between the background and the button's text colour.
    ''' </summary>
    Private Function MeasureInk(bmp As Bitmap) As Ink
        ' The background is sampled at column 3, halfway down. This assumes that pixel lies inside
        ' the border and left of any ink. If the caption reached it, the threshold would be taken
        ' against ink.
        Dim backBrightness = bmp.GetPixel(3, bmp.Height \ 2).GetBrightness()
        ' The threshold is the midpoint of the two brightnesses. With a background of 0.13 and
        ' text of 0.9, pixels brighter than about 0.51 count as ink.
        Dim inkBrightness = (backBrightness + ClassRemoteControlV2Theme.ButtonFaceText.GetBrightness()) / 2.0F
        Dim groups As New List(Of Rectangle)
        Dim runStart As Integer = -1
        Dim runTop As Integer = Integer.MaxValue
        Dim runBottom As Integer = -1
        ' The last column, Width - 2, is never scanned, so it always reads as empty. This closes
        ' any run still open at the right edge.
        For columnIndex = 2 To bmp.Width - 2
            Dim columnTop As Integer = Integer.MaxValue
            Dim columnBottom As Integer = -1
            If columnIndex < bmp.Width - 2 Then
                ' Rows 0 to 2 and the bottom rows are skipped so the button border is not counted
                ' as ink.
                For rowIndex = 3 To bmp.Height - 3
                    If bmp.GetPixel(columnIndex, rowIndex).GetBrightness() > inkBrightness Then
                        columnTop = Math.Min(columnTop, rowIndex)
                        columnBottom = Math.Max(columnBottom, rowIndex)
                    End If
                Next
            End If
            If columnBottom >= 0 Then
                If runStart < 0 Then runStart = columnIndex
                runTop = Math.Min(runTop, columnTop)
                runBottom = Math.Max(runBottom, columnBottom)
            ElseIf runStart >= 0 Then
                ' Right and bottom are exclusive. Ink in columns 10 to 14 and rows 8 to 15 gives
                ' Left 10, Width 5, Top 8, Height 8.
                groups.Add(Rectangle.FromLTRB(runStart, runTop, columnIndex, runBottom + 1))
                runStart = -1
                runTop = Integer.MaxValue
                runBottom = -1
            End If
        Next
        Return New Ink With {.Groups = groups}
    End Function

    Private Function FileName(caption As String) As String
        ' The arrow characters are replaced in file names, so "A→B" becomes "A-to-B" and "A↔B"
        ' becomes "A-swap-B".
        Return caption.Replace("→", "-to-").Replace("↔", "-swap-")
    End Function

    Private Sub SaveZoom(bmp As Bitmap, path As String)
        ' Nearest-neighbour scaling with a half-pixel offset keeps each source pixel as a sharp 4
        ' x 4 block.
        Using zoomed As New Bitmap(bmp.Width * 4, bmp.Height * 4)
            Using g = Graphics.FromImage(zoomed)
                g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                g.DrawImage(bmp, New Rectangle(0, 0, zoomed.Width, zoomed.Height))
            End Using
            zoomed.Save(path, Imaging.ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>
    ''' Save an overview of the MAIN row: every visible button down to the given row is rendered at its
    ''' position, and the top-left part of the panel is saved at double size.
    ''' </summary>
    Private Sub SaveRow(panel As Panel, rowButton As Control, path As String)
        Using img As New Bitmap(panel.Width, panel.Height)
            Using g = Graphics.FromImage(img)
                g.Clear(Color.FromArgb(28, 31, 38))
            End Using
            ' Index 0 of Controls is the front of the z-order. Drawing in reverse paints back
            ' controls first, so front ones end up on top.
            For Each b As Control In panel.Controls.Cast(Of Control).Reverse()
                ' Zero-size controls are skipped because a Bitmap cannot be created with a zero
                ' width or height.
                If b.Visible AndAlso b.Width > 0 AndAlso b.Height > 0 AndAlso b.Top <= rowButton.Bottom Then
                    Using bmp = RenderButton(b)
                        Using g = Graphics.FromImage(img)
                            g.DrawImageUnscaled(bmp, b.Left, b.Top)
                        End Using
                    End Using
                End If
            Next
            ' The crop must lie inside the panel bitmap, so the row must end at least 8 px above
            ' the panel's bottom.
            Dim area = New Rectangle(0, 0, Math.Min(panel.Width, 400), rowButton.Bottom + 8)
            Using cropped = img.Clone(area, img.PixelFormat)
                Using zoomed As New Bitmap(area.Width * 2, area.Height * 2)
                    Using g = Graphics.FromImage(zoomed)
                        g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                        g.DrawImage(cropped, New Rectangle(0, 0, zoomed.Width, zoomed.Height))
                    End Using
                    zoomed.Save(path, Imaging.ImageFormat.Png)
                End Using
            End Using
        End Using
    End Sub

    Public Function RunTests() As String
        Dim log As New System.Text.StringBuilder
        Dim passed = 0
        Dim failed = 0
        Dim expect As Action(Of Boolean, String) = Sub(ok As Boolean, name As String)
                                                       ' The lambda captures passed, failed and log, so the
                                                       ' counts keep adding up across all checks.
                                                       If ok Then passed += 1 Else failed += 1
                                                       log.AppendLine((If(ok, "PASS ", "FAIL ")) & name)
                                                   End Sub

        ' The folder name is fixed, so each run overwrites the previous snapshots.
        Dim outDir = IO.Path.Combine(IO.Path.GetTempPath(), "OpenShack-VfoArrows")
        IO.Directory.CreateDirectory(outDir)

        '------------------------------------------------------------------
        ' SplitArrowRuns splits a caption into letter runs and arrow runs
        '------------------------------------------------------------------
        Dim runs = ClassRemoteControlV2RigButton.SplitArrowRuns("A→B")
        expect(runs.Count = 3 AndAlso
               runs(0).Equals(("A", False)) AndAlso runs(1).Equals(("→", True)) AndAlso runs(2).Equals(("B", False)),
               "SplitArrowRuns(""A→B"") = A | → | B")
        runs = ClassRemoteControlV2RigButton.SplitArrowRuns("SPLIT")
        expect(runs.Count = 1 AndAlso Not runs(0).Item2, "A caption without arrows stays one run")
        runs = ClassRemoteControlV2RigButton.SplitArrowRuns("↔")
        expect(runs.Count = 1 AndAlso runs(0).Item2, "An arrow-only caption is one arrow run")

        Using remoteForm As New FormRemoteControlV2(Nothing)

            ' The window is shown far off-screen so that window handles are created and layout
            ' runs without anything appearing on the display.
            Using carrier As New Form() With {
                    .ShowInTaskbar = False,
                    .StartPosition = FormStartPosition.Manual,
                    .Location = New Point(-20000, -20000),
                    .FormBorderStyle = FormBorderStyle.None,
                    .BackColor = Color.FromArgb(28, 31, 38)
                }
                Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
                ' The private field names are looked up by string. If a field is renamed, GetField
                ' returns Nothing and the cast fails.
                Dim mainPanel = DirectCast(GetType(FormRemoteControlV2).GetField("_tabPanels", flags).GetValue(remoteForm), Dictionary(Of String, Panel))("MAIN")

                ' The carrier takes the original parent's size so that anchored and docked buttons
                ' keep their layout.
                carrier.ClientSize = mainPanel.Parent.Size
                ' Adding the panel here removes it from its parent in the remote form, because a
                ' control has only one parent.
                carrier.Controls.Add(mainPanel)
                carrier.Show()
                ' Control.Visible also reflects the parent chain. The panel must be visible for
                ' the Visible check in SaveRow to pass for its buttons.
                mainPanel.Visible = True
                ' Pending layout and paint messages are processed before anything is rendered.
                Application.DoEvents()

                Dim arrowButtons = {"_vfoAtoBButton", "_vfoBtoAButton", "_vfoSwapButton"}.Select(Function(n) DirectCast(GetType(FormRemoteControlV2).GetField(n, flags).GetValue(remoteForm), ClassRemoteControlV2RigButton)).ToList()
                Dim splitButton = DirectCast(GetType(FormRemoteControlV2).GetField("_splitButton", flags).GetValue(remoteForm), ClassRemoteControlV2RigButton)

                '------------------------------------------------------------------
                ' SPLIT keeps a plain caption
                '------------------------------------------------------------------
                expect(splitButton.ArrowFontSize = 0.0F, "SPLIT and the other buttons keep plain captions (ArrowFontSize 0)")

                '------------------------------------------------------------------
                ' The arrow buttons keep their size and draw the arrow in a
                ' larger font than the letters. Each button is rendered with a
                ' plain caption, with the arrow alone in the caption font, and
                ' with the large arrow, and the ink groups are compared.
                '------------------------------------------------------------------
                SaveRow(mainPanel, arrowButtons(0), IO.Path.Combine(outDir, "main-row-after.png"))

                For Each btn In arrowButtons
                    expect(btn.Size = New Size(54, 32), String.Format("""{0}"" keeps its size ({1} x {2} px)", btn.Caption, btn.Width, btn.Height))
                    expect(btn.ArrowFontSize = 13.0F AndAlso btn.ArrowFontSize > 9.0F, String.Format("""{0}"" draws its arrow at {1} pt, letters at 9 pt", btn.Caption, btn.ArrowFontSize))

                    ' Render the plain caption, then the arrow alone in the caption font, then the
                    ' caption with the large arrow.
                    Dim arrowFontSize = btn.ArrowFontSize
                    Dim caption = btn.Caption
                    btn.ArrowFontSize = 0.0F
                    Dim beforeLetters As Ink, beforeArrow As Ink, beforeSmall As Ink
                    Using bmpBefore = RenderButton(btn)
                        beforeLetters = MeasureInk(bmpBefore)
                        SaveZoom(bmpBefore, IO.Path.Combine(outDir, String.Format("{0}-before.png", FileName(caption))))
                    End Using
                    ' This takes the middle character, so it assumes a three-character caption
                    ' with the arrow at index 1: "A→B" becomes "→". ArrowFontSize is still 0 here,
                    ' so the arrow is drawn in the caption font.
                    btn.Caption = caption.Substring(1, 1)
                    Using bmpSmall = RenderButton(btn)
                        beforeSmall = MeasureInk(bmpSmall)
                    End Using
                    ' The caption and arrow size are restored before the final render, so each
                    ' button leaves the loop as it entered.
                    btn.Caption = caption
                    btn.ArrowFontSize = arrowFontSize
                    Using bmpAfter = RenderButton(btn)
                        beforeArrow = MeasureInk(bmpAfter)
                        SaveZoom(bmpAfter, IO.Path.Combine(outDir, String.Format("{0}-after.png", FileName(caption))))
                    End Using

                    expect(beforeArrow.Groups.Count = 3 AndAlso beforeSmall.Groups.Count = 1 AndAlso beforeLetters.Groups.Count > 0, String.Format("""{0}"": letter, arrow, letter drawn apart ({1} ink groups)", caption, beforeArrow.Groups.Count))
                    ' Groups(0) to Groups(2) are indexed below only when exactly three ink groups
                    ' were found.
                    If beforeArrow.Groups.Count = 3 AndAlso beforeSmall.Groups.Count = 1 AndAlso beforeLetters.Groups.Count <> 0 Then
                        ' The large arrow is wider and taller than the arrow in the caption font.
                        Dim smallArrow = beforeSmall.Groups(0)
                        Dim bigArrow = beforeArrow.Groups(1)
                        expect(bigArrow.Width > smallArrow.Width AndAlso bigArrow.Height > smallArrow.Height, String.Format("""{0}"": arrow grows from {1} x {2} to {3} x {4} px", caption, smallArrow.Width, smallArrow.Height, bigArrow.Width, bigArrow.Height))

                        ' Both letters sit at the same height as in the plain caption
                        Dim lettersTop = beforeLetters.Groups.Min(Function(r) r.Top)
                        Dim lettersBottom = beforeLetters.Groups.Max(Function(r) r.Bottom)
                        For Each letterIndex In {0, 2}
                            Dim letter = beforeArrow.Groups(letterIndex)
                            expect(letter.Top = lettersTop AndAlso letter.Bottom = lettersBottom, String.Format("""{0}"": letter {1} at the same height (y {2}..{3} -> {4}..{5}, {6} px wide)", caption, letterIndex \ 2 + 1, lettersTop, lettersBottom, letter.Top, letter.Bottom, letter.Width))
                        Next

                        ' The arrow is centred on the letters and clear of both of them
                        Dim lettersMiddle = (beforeArrow.Groups(0).Top + beforeArrow.Groups(0).Bottom) / 2.0
                        Dim arrowMiddle = (bigArrow.Top + bigArrow.Bottom) / 2.0
                        expect(Math.Abs(arrowMiddle - lettersMiddle) <= 0.5, String.Format("""{0}"": arrow middle y {1:0.0} on the letters' middle y {2:0.0}", caption, arrowMiddle, lettersMiddle))
                        ' Right is exclusive, so the gap counts empty columns. A letter ending at
                        ' Right 20 and an arrow starting at Left 23 leave a gap of 3.
                        Dim gapLeft = bigArrow.Left - beforeArrow.Groups(0).Right
                        Dim gapRight = beforeArrow.Groups(2).Left - bigArrow.Right
                        expect(gapLeft >= 2 AndAlso gapRight >= 2 AndAlso Math.Abs(gapLeft - gapRight) <= 1, String.Format("""{0}"": arrow clear of both letters, same gap each side ({1} / {2} px)", caption, gapLeft, gapRight))
                        Dim marginLeft = beforeArrow.Groups(0).Left
                        ' The left margin counts from column 0, and the right margin from the
                        ' exclusive right edge to the button width.
                        Dim marginRight = btn.Width - beforeArrow.Groups(2).Right
                        expect(marginLeft >= 8 AndAlso marginRight >= 8 AndAlso Math.Abs(marginLeft - marginRight) <= 2, String.Format("""{0}"": caption centred with room to the edges ({1} / {2} px)", caption, marginLeft, marginRight))
                    End If

                Next

                ' The row is rendered once more with plain captions for comparison. Then 13 pt is
                ' restored, the value checked for every arrow button.
                For Each btn In arrowButtons : btn.ArrowFontSize = 0.0F : Next
                SaveRow(mainPanel, arrowButtons(0), IO.Path.Combine(outDir, "main-row-before.png"))
                For Each btn In arrowButtons : btn.ArrowFontSize = 13.0F : Next

            End Using  ' carrier

        End Using  ' RemoteControlV2 form

        ' The summary is inserted at the top of the log only after every check has run, so the
        ' counts are final.
        log.Insert(0, String.Format("RemoteControlV2 VFO arrows: {0} passed, {1} failed.{2}PNGs: {3}{4}{5}", passed, failed, vbCrLf, outDir, vbCrLf, vbCrLf))

        Return log.ToString()
    End Function

End Module
End Namespace
