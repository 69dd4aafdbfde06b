Imports System.IO
Imports System.Runtime.InteropServices

Namespace CW1
Partial Public Class FormAudioDecoder
    Inherits ClassRemoteControlV2FormBase

#Region " Transcript "

    ''' <summary>
    ''' Applies one batch of transcript edits to the RichTextBox mirror. This covers colour, font,
    ''' the hidden-line-stamp mirror geometry, the front trim and the view pinning. Every op is
    ''' styled (received / transmitted / callsign / repaired call) as it's applied, so the mirror
    ''' text is a view of the model, never a plain append.
    ''' </summary>
    Private Sub ApplyTranscriptUpdate(ByVal update As ClassAudioDecoderTranscript.TranscriptUpdate)

        If update Is Nothing OrElse txtDecoded Is Nothing OrElse txtDecoded.IsDisposed Then Return
        If txtDecoded.InvokeRequired Then
            ' Work is marshalled to the UI thread. Without a window handle there is nothing to
            ' post to, and the update is not applied.
            If txtDecoded.IsHandleCreated Then txtDecoded.BeginInvoke(New Action(Sub() ApplyTranscriptUpdate(update)))
            Return
        End If

        '' Diagnostic auto-log: every repaired callsign, from the model's own verdicts.
        If update.FadeRepair IsNot Nothing Then
            _diagLog.LogFadeRepair(update.FadeRepair, LastDotLength, LastDashLength)
        End If

        '' A call is complete - surface it in the info strip.
        If update.CompletedCall IsNot Nothing Then
            ShowCallInfo(update.CompletedCall, update.CompletedCallStyle = ClassAudioDecoderTranscript.TranscriptStyle.ScpCall _
                         OrElse update.CompletedCallStyle = ClassAudioDecoderTranscript.TranscriptStyle.RepairedCall)
        End If

        ' The fade-repair log and the info strip run even for a batch with no text ops.
        If update.Ops.Count = 0 Then Return

        Dim rtb = txtDecoded
        Dim hasHandle = rtb.IsHandleCreated
        Dim handle As IntPtr = IntPtr.Zero
        Dim selStart = rtb.SelectionStart
        Dim selLen = rtb.SelectionLength
        Dim hadSelection = selLen > 0
        '' View pinning: stay at the bottom with the newest text in view; a scroll-up is honoured.
        Dim atBottom = True
        Dim pos As NativePoint = Nothing
        If hasHandle Then
            handle = rtb.Handle
            atBottom = IsTranscriptAtBottom(handle)
            ' The scroll position is taken before any edit, so a scrolled-up view can be put back
            ' exactly.
            SendMessagePoint(handle, EM_GETSCROLLPOS, IntPtr.Zero, pos)
            '' Suppress painting while the text is changed; redraw is resumed at the end.
            SendMessage(handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
        End If

        ' The box stays read-only for the user, and is opened only around the programmatic edits.
        ' Finally restores read-only even if an op throws.
        rtb.ReadOnly = False
        Try
            ' The lock covers the model and mirror together, so the text, the style list and the
            ' stamp list change as one.
            SyncLock DecodedLock
                For Each op In update.Ops
                    ApplyTranscriptOp(rtb, op)
                Next
                '' The front trim runs only while the view is pinned to the bottom and nothing is
                '' selected, so a scrolled-up view or a selection never shifts.
                If atBottom AndAlso Not hadSelection Then
                    TrimTranscriptFront(rtb)
                End If
            End SyncLock
            If hadSelection Then
                rtb.Select(selStart, selLen)
            Else
                rtb.Select(rtb.TextLength, 0)
            End If
            If hasHandle AndAlso Not atBottom Then SendMessagePoint(handle, EM_SETSCROLLPOS, IntPtr.Zero, pos)
        Finally
            rtb.ReadOnly = True
            If hasHandle Then
                SendMessage(handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
                If atBottom Then
                    SendMessage(handle, WM_VSCROLL, New IntPtr(SB_BOTTOM), IntPtr.Zero)
                Else
                    ' Set again after redraw resumes. This also covers an op that threw before the
                    ' restore inside Try.
                    SendMessagePoint(handle, EM_SETSCROLLPOS, IntPtr.Zero, pos)
                End If
                rtb.Refresh()
            Else
                rtb.SelectionStart = rtb.TextLength
                rtb.ScrollToCaret()
            End If
        End Try

    End Sub

    '' --------------------------------------------------------------------------------------------
    '' RichTextBox mirror maintenance - one op at a time, serialized through the transcript model.

    ''' <summary>Applies one styled edit from <paramref name="op"/> to the mirror
    ''' <paramref name="rtb"/>. This covers the text, colour and font, and the line-stamp hiding
    ''' geometry, which shifts every mirror position after a removed stamp.</summary>
    Private Sub ApplyTranscriptOp(ByVal rtb As RichTextBox, ByVal op As ClassAudioDecoderTranscript.TranscriptOp)

        Select Case op.Kind

            Case ClassAudioDecoderTranscript.OpKind.Append
                If Not String.IsNullOrEmpty(op.Text) Then
                    ' The stamp's start is the model index of its first character. Stamps are only
                    ' added at the end and only shifted down by the trim, so the list stays sorted
                    ' by start, which the early exits in HiddenStampCharsBefore and
                    ' MirrorPositionOf need.
                    If op.IsLineStamp Then _lineStamps.Add((decodedBuffer.Length, op.Text.Length))
                    decodedBuffer.Append(op.Text)
                    ' _decodedStyles holds one style per model character, kept parallel to
                    ' decodedBuffer.
                    For n As Integer = 1 To op.Text.Length : _decodedStyles.Add(op.Style) : Next
                    If Not op.IsLineStamp OrElse Not _lineStampsHidden Then
                        rtb.Select(rtb.TextLength, 0)
                        rtb.SelectionColor = TranscriptColor(op.Style)
                        rtb.SelectionFont = TranscriptFont(op.Style)
                        rtb.SelectedText = op.Text
                    End If
                End If

            Case Else '' Replace / Restyle - the edited tail region starts at model length minus TailOffset
                ' TailOffset counts back from the model end. For example, a length of 120,
                ' TailOffset 5 and Length 3 edits model characters 115 to 117.
                Dim modelIndex = decodedBuffer.Length - op.TailOffset
                ' An op that reaches outside the model is skipped whole, in both the model and the
                ' mirror.
                If op.Length > 0 AndAlso modelIndex >= 0 AndAlso modelIndex + op.Length <= decodedBuffer.Length Then
                    Dim mirrorStart As Integer
                    If op.Kind = ClassAudioDecoderTranscript.OpKind.Replace Then
                        decodedBuffer.Remove(modelIndex, op.Length).Insert(modelIndex, op.Text)
                        Dim covered = Math.Max(0, Math.Min(_decodedStyles.Count - modelIndex, op.Length))
                        _decodedStyles.RemoveRange(Math.Min(modelIndex, _decodedStyles.Count), covered)
                        _decodedStyles.InsertRange(Math.Min(modelIndex, _decodedStyles.Count), Enumerable.Repeat(op.Style, op.Text.Length))
                    Else '' Restyle
                        For i As Integer = modelIndex To Math.Min(_decodedStyles.Count, modelIndex + op.Length) - 1
                            _decodedStyles(i) = op.Style
                        Next
                    End If
                    If Not op.IsLineStamp OrElse Not _lineStampsHidden Then
                        '' Line the model index up with the mirror index.
                        mirrorStart = If(_lineStampsHidden,
                                        modelIndex - HiddenStampCharsBefore(modelIndex),
                                        rtb.TextLength - op.TailOffset)
                        If mirrorStart >= 0 AndAlso mirrorStart + op.Length <= rtb.TextLength Then
                            rtb.Select(mirrorStart, op.Length)
                            If op.Kind = ClassAudioDecoderTranscript.OpKind.Replace Then
                                rtb.SelectedText = op.Text
                                ' The replacement may differ in length from op.Length, so the new
                                ' text is selected again before it is styled.
                                rtb.Select(mirrorStart, op.Text.Length)
                            End If
                            rtb.SelectionColor = TranscriptColor(op.Style)
                            rtb.SelectionFont = TranscriptFont(op.Style)
                        End If
                    End If
                End If

        End Select

    End Sub

    ''' <summary>Bounds the transcript. Past a few thousand characters the oldest text is trimmed
    ''' from the model and the mirror together. This runs inside the locked apply: line stamps in
    ''' the cut region are forgotten and the rest shift down.</summary>
    Private Sub TrimTranscriptFront(ByVal rtb As RichTextBox)

        ' Trimming only above 8000 and keeping about 7000 leaves slack, so the trim does not run
        ' on every append.
        If decodedBuffer.Length <= 8000 Then Return

        Dim cut = decodedBuffer.Length - 7000
        '' Snap the cut to the next line break so no line is shown half-chopped.
        Dim breakIdx = decodedBuffer.ToString().IndexOf(ControlChars.Lf, cut)
        Dim cutLen As Integer
        ' A break at the last character would cut the whole buffer, so it doesn't count. For
        ' example, a length of 8500 gives cut 1500; an LF at 1540 gives cutLen 1541 and leaves
        ' 6959 characters.
        If breakIdx >= 0 AndAlso breakIdx < decodedBuffer.Length - 1 Then
            cutLen = breakIdx + 1
        ElseIf decodedBuffer.Length > 9000 Then
            cutLen = cut '' no break nearby - cut mid-line
        Else
            Return
        End If
        '' The cut region's mirror extent - its text less any hidden stamp inside it.
        Dim cutMirrorLen = cutLen - HiddenStampCharsBefore(cutLen)
        decodedBuffer.Remove(0, cutLen)
        _decodedStyles.RemoveRange(0, Math.Min(cutLen, _decodedStyles.Count))
        Dim dropped = 0
        ' Any stamp starting inside the cut is dropped, including one that runs past it. This
        ' relies on the list being sorted by start.
        While dropped < _lineStamps.Count AndAlso _lineStamps(dropped).start < cutLen
            dropped += 1
        End While
        If dropped > 0 Then _lineStamps.RemoveRange(0, dropped)
        For i = 0 To _lineStamps.Count - 1
            _lineStamps(i) = (_lineStamps(i).start - cutLen, _lineStamps(i).length)
        Next

        If rtb.TextLength >= cutMirrorLen Then
            rtb.Select(0, cutMirrorLen)
            rtb.SelectedText = ""
        End If

    End Sub

    ''' <summary>Switches line-stamp hiding. The model keeps the stamps; only the mirror shows or
    ''' hides them.</summary>
    Private Sub SetLineStampsHidden(ByVal hidden As Boolean)

        ' Unchanged visibility skips the full rebuild.
        If hidden = _lineStampsHidden Then Return
        SyncLock DecodedLock
            _lineStampsHidden = hidden
        End SyncLock
        '' Rebuild the box from the model.
        RedrawTranscript()

    End Sub

    ''' <summary>Rebuilds the whole mirror RichTextBox from the model, with all styles, fonts and
    ''' line-stamp visibility, in one redraw.</summary>
    Private Sub RedrawTranscript()

        Dim rtb = txtDecoded
        ' WM_SETREDRAW needs a handle, so without one the mirror is not rebuilt.
        If rtb Is Nothing OrElse rtb.IsDisposed OrElse Not rtb.IsHandleCreated Then Return
        Dim handle = rtb.Handle
        SendMessage(handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
        rtb.ReadOnly = False
        Try
            SyncLock DecodedLock
                rtb.Clear()
                Dim model = decodedBuffer.ToString()
                Dim i = 0
                Dim stampIdx = 0
                While i < model.Length
                    '' The next hidden stamp at or after the cursor (if hiding) bounds this run.
                    Dim runEnd = model.Length
                    If _lineStampsHidden AndAlso stampIdx < _lineStamps.Count Then
                        runEnd = _lineStamps(stampIdx).start
                    End If
                    ' The cursor has reached a hidden stamp. Max keeps i from moving backwards,
                    ' and stampIdx advances so each stamp is used once.
                    If i >= runEnd Then
                        '' Inside a hidden stamp - skip it.
                        i = Math.Max(i, runEnd + _lineStamps(stampIdx).length)
                        stampIdx += 1
                        Continue While
                    End If
                    '' A run of one style up to the next hidden stamp.
                    Dim style = StyleAt(i)
                    Dim j = i + 1
                    While j < runEnd AndAlso StyleAt(j) = style
                        j += 1
                    End While
                    rtb.Select(rtb.TextLength, 0)
                    rtb.SelectionColor = TranscriptColor(style)
                    rtb.SelectionFont = TranscriptFont(style)
                    rtb.SelectedText = model.Substring(i, j - i)
                    i = j
                End While
                rtb.Select(rtb.TextLength, 0)
            End SyncLock
        Finally
            rtb.ReadOnly = True
            SendMessage(handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
            rtb.Invalidate()
        End Try

    End Sub

    ''' <summary>Style of the character at the given model position. A position past the styled
    ''' buffer reads as received text.</summary>
    Private Function StyleAt(ByVal position As Integer) As ClassAudioDecoderTranscript.TranscriptStyle
        If position >= _decodedStyles.Count Then Return ClassAudioDecoderTranscript.TranscriptStyle.Received
        Return _decodedStyles(position)
    End Function

    ''' <summary>How many model characters before the given position are line-stamp text that
    ''' is currently hidden from the view. Returns 0 when not hiding.</summary>
    Private Function HiddenStampCharsBefore(ByVal position As Integer) As Integer
        If Not _lineStampsHidden Then Return 0
        Dim hidden = 0
        For Each stamp In _lineStamps
            If stamp.start >= position Then Exit For
            ' Min counts only the part of a stamp before the position. For example, a stamp at 10
            ' of length 8 and position 14 gives 4.
            hidden += Math.Min(stamp.length, position - stamp.start)
        Next
        Return hidden
    End Function

    ''' <summary>Maps a mirror (displayed) character index to its model index. Identity when not
    ''' hiding; otherwise skips over the hidden stamps before it.</summary>
    Private Function MirrorPositionOf(ByVal boxPosition As Integer) As Integer
        ' The result is a model index. For example, with a hidden 6-char stamp at 0, box index 3
        ' maps to model index 9.
        Dim modelPos = boxPosition
        If Not _lineStampsHidden Then Return modelPos
        For Each stamp In _lineStamps
            ' modelPos grows as stamps are passed, so a later stamp that now falls at or before it
            ' is skipped too.
            If stamp.start > modelPos Then Exit For
            modelPos += stamp.length
        Next
        Return modelPos
    End Function

    '' --------------------------------------------------------------------------------------------
    '' View pinning: the newest text stays in view while decoding runs; any user scroll-up is
    '' honoured.

    ''' <summary>Scrolls the transcript box to its newest text.</summary>
    Private Sub ScrollTranscriptToNewest()
        If txtDecoded Is Nothing OrElse txtDecoded.IsDisposed OrElse Not txtDecoded.IsHandleCreated Then Return

        '' Immediate scroll
        SendMessage(txtDecoded.Handle, WM_VSCROLL, New IntPtr(SB_BOTTOM), IntPtr.Zero)
        '' Delayed scroll: the layout can settle after the synchronous scroll, so post it again.
        txtDecoded.BeginInvoke(New Action(Sub()
                                              If txtDecoded.IsDisposed Then Return
                                              SendMessage(txtDecoded.Handle, WM_VSCROLL, New IntPtr(SB_BOTTOM), IntPtr.Zero)
                                          End Sub))
    End Sub


    ''' <summary>True while the transcript view shows the newest text (or there is no view yet).</summary>
    Private Function TranscriptShowsNewest() As Boolean
        If txtDecoded Is Nothing OrElse Not txtDecoded.IsHandleCreated Then Return True
        Return IsTranscriptAtBottom(txtDecoded.Handle)
    End Function

    ''' <summary>Reads whether the view shows the newest text, meaning the scroll thumb reaches
    ''' its bottom. With the whole transcript visible the thumb fills the bar and this is
    ''' trivially true.</summary>
    Private Shared Function IsTranscriptAtBottom(ByVal handle As IntPtr) As Boolean
        Dim si As New NativeScrollInfo
        ' GetScrollInfo needs cbSize set to the structure size.
        si.cbSize = Marshal.SizeOf(GetType(NativeScrollInfo))
        si.fMask = NativeConstants.SIF_POS Or NativeConstants.SIF_PAGE Or NativeConstants.SIF_RANGE
        ' If the scroll info can't be read, the view is treated as pinned, so it keeps following
        ' new text.
        If Not GetScrollInfo(handle, NativeConstants.SB_VERT, si) Then Return True
        '' Nothing to scroll - the page shows it all.
        If si.nPage <= 0 OrElse (si.nMax - si.nMin + 1) <= si.nPage Then Return True
        ' A slack of 2 scroll units still counts as the bottom. For example, nMax 999 and nPage
        ' 200 are at the bottom from nPos 797.
        Return si.nPos + si.nPage >= si.nMax - 2
    End Function

    '' --------------------------------------------------------------------------------------------
    '' Transcript -> info strip handoff, double-click call lookup, and the copy UI.

    ''' <summary>Hands a completed callsign to the info strip, with the same name / CTY
    ''' description the strip's double-click lookup shows.</summary>
    Private Sub ShowCallInfo(ByVal callsign As String, ByVal isScpCall As Boolean)
        If String.IsNullOrEmpty(callsign) OrElse infoStrip Is Nothing Then Return
        infoStrip.SetCall(callsign, DescribeCallsign(callsign), isScpCall)
    End Sub

    ''' <summary>A friendly description of a callsign: the known name and the CTY/DXCC
    ''' fields. Empty when unknown.</summary>
    Private Shared Function DescribeCallsign(ByVal callsign As String) As String
        Dim parts As New List(Of String)
        Try
            Dim body = ClassCwMorseCode.ExtractCallsignBody(callsign)
            If body Is Nothing Then body = callsign
            Dim personName = "", location = ""
            If ClassCallsignNameService.TryGet(body, personName, location) AndAlso personName.Length > 0 Then
                parts.Add(If(location.Length > 0, $"{personName} ({location})", personName))
            End If
            ' The name lookup uses the body, while the CTY lookup gets the full call.
            Dim match = ClassCtyDat.Instance.Resolve(callsign)
            If match IsNot Nothing AndAlso match.Resolved Then
                If match.DxccName.Length > 0 Then parts.Add(match.DxccName)
                If match.Continent.Length > 0 Then parts.Add(match.Continent)
                If match.CqZone > 0 Then parts.Add($"CQ {match.CqZone}")
            End If
        Catch ex As Exception

        End Try
        Return String.Join(" · ", parts)
    End Function

    ''' <summary>A double-click on the decode log copies the callsign under the click, selects
    ''' it, and shows its info in the strip. A double-click off a call copies the whole
    ''' word.</summary>
    Private Sub TxtDecoded_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim selStart = 0, spanStart = 0, spanLength = 0

        If e.Button <> MouseButtons.Left Then Return

        '' Locate the word the double-click actually landed on.
        Dim charIndex = txtDecoded.GetCharIndexFromPosition(e.Location)

        Dim buffer As String
        Dim modelIndex As Integer
        SyncLock DecodedLock
            buffer = decodedBuffer.ToString()

            '' The click index is a mirror position - map it to the model to read the word off.
            modelIndex = MirrorPositionOf(charIndex)
        End SyncLock

        If modelIndex < 0 OrElse modelIndex >= buffer.Length Then Exit Sub

        Dim cs = modelIndex
        Dim ce = modelIndex

        ' The word grows only over uppercase letters, digits and "/", so lowercase text, spaces
        ' and punctuation bound it.
        While cs > 0 AndAlso IsCallChar(buffer(cs - 1)) : cs -= 1 : End While
        While ce < buffer.Length AndAlso IsCallChar(buffer(ce)) : ce += 1 : End While

        If ce <= cs Then Exit Sub

        Dim wordAtClick = buffer.Substring(cs, ce - cs)
        Dim call_ = _transcript.ExtractCallsign(wordAtClick, selStart)
        Dim selectionLength = If(call_ Is Nothing, 0, call_.Length)
        If call_ Is Nothing OrElse Not _transcript.IsTreatedAsCall(call_) Then
            ' lineStart is the index after the previous LF, or 0. The search starts one before the
            ' click so an LF under the click isn't taken as the line's start.
            Dim lineStart = buffer.LastIndexOf(ControlChars.Lf, Math.Max(0, modelIndex - 1)) + 1
            If lineStart > modelIndex Then lineStart = 0
            Dim lineEnd = buffer.IndexOf(ControlChars.Lf, modelIndex)
            If lineEnd < 0 Then lineEnd = buffer.Length

            Dim aLineCall = _transcript.ExtractCallsignAcrossSpaces(buffer.Substring(lineStart, lineEnd - lineStart), modelIndex - lineStart, spanStart, spanLength)
            If aLineCall IsNot Nothing Then
                call_ = aLineCall
                ' The span is line-relative and already starts at the call, so cs moves to it and
                ' selStart drops to 0.
                cs = lineStart + spanStart '' Recalculate the copy start
                selStart = 0
                selectionLength = spanLength '' Recalculate the copy length
            End If
        End If

        Dim foundCall = call_ IsNot Nothing
        If call_ Is Nothing Then
            call_ = wordAtClick
            selStart = 0
            selectionLength = wordAtClick.Length
        End If
        ''Copy to clipboard
        Try
            Clipboard.SetText(call_)
        Catch ex As Exception
            ' If the clipboard fails, nothing is selected and no status is shown.
            Exit Sub
        End Try
        Dim selectionPoint As Integer
        SyncLock DecodedLock
            ' The selection is computed in model indices, and the box needs mirror indices.
            selectionPoint = cs + selStart - HiddenStampCharsBefore(cs + selStart)
        End SyncLock

        txtDecoded.Select(selectionPoint, selectionLength)

        If foundCall Then
            Dim body = If(ClassCwMorseCode.ExtractCallsignBody(call_), call_)
            ' The call counts as an SCP call if either the full call or its body is in the master
            ' list.
            ShowCallInfo(call_, ClassMasterScpList.ContainsFull(call_) OrElse ClassMasterScpList.ContainsFull(body))
        End If
        FlashStatus($"{call_} copied")
    End Sub

    ''' <summary>Copies on the info strip's callsign double-click.</summary>
    Private Sub InfoStrip_CallsignDoubleClicked(ByVal callsign As String)
        If Not String.IsNullOrEmpty(callsign) Then _
            SetClipboardText(callsign, $"{callsign} copied")
    End Sub

    ''' <summary>Whether a character can be part of a callsign's text - letters, digits, and the
    ''' "/" of portable calls.</summary>
    Private Shared Function IsCallChar(ByVal c As Char) As Boolean
        Return (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "/"c
    End Function

    '' The decoder log's context menu and its copy / save actions.

    ''' <summary>Adds a context menu (Copy / Copy all / Save transcript) to the decoder log.</summary>
    Private Sub BuildTranscriptMenu()
        _transcriptMenu = New ContextMenuStrip
        _menuCopy = New ToolStripMenuItem("Copy", Nothing, Sub() CopyTranscriptSelection())
        Dim menuCopyAll = New ToolStripMenuItem("Copy all", Nothing, Sub() CopyWholeTranscript())
        Dim menuSave = New ToolStripMenuItem("Save transcript…", Nothing, Sub() SaveTranscript())
        _transcriptMenu.Items.AddRange(New ToolStripItem() {_menuCopy, menuCopyAll, New ToolStripSeparator(), menuSave})
        '' Copy is live only with a selection in the log.
        AddHandler _transcriptMenu.Opening, Sub(s, a) _menuCopy.Enabled = txtDecoded.SelectionLength > 0
        ClassRemoteControlV2MenuRenderer.Apply(_transcriptMenu)
        txtDecoded.ContextMenuStrip = _transcriptMenu
    End Sub

    ''' <summary>The decode buffer is plain LF text; Windows applications expect CRLF line
    ''' breaks.</summary>
    Private Shared Function ToWindowsLineBreaks(ByVal text As String) As String
        ' Normalising to LF first keeps existing CRLF pairs from doubling. For example,
        ' "A\r\nB\rC\n" becomes "A\r\nB\r\nC\r\n".
        Return text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
    End Function

    ''' <summary>Copies the log's selected mirror text to the clipboard.</summary>
    Private Sub CopyTranscriptSelection()
        If txtDecoded.SelectionLength > 0 Then _
            SetClipboardText(ToWindowsLineBreaks(txtDecoded.SelectedText), "Selection copied")
    End Sub

    ''' <summary>Copies the whole transcript to the clipboard.</summary>
    Private Sub CopyWholeTranscript()
        Dim text As String
        SyncLock DecodedLock
            text = decodedBuffer.ToString()
        End SyncLock
        If text.Length = 0 Then Return
        SetClipboardText(ToWindowsLineBreaks(text), "Transcript copied")
    End Sub

    ''' <summary>Puts text on the system clipboard, with a status flash for confirmation.</summary>
    Private Sub SetClipboardText(ByVal text As String, ByVal confirmation As String)
        Try
            Clipboard.SetText(text)
            FlashStatus(confirmation)
        Catch ex As Exception
            '' The clipboard can be held by another app - losing one copy is harmless.
        End Try
    End Sub

    ''' <summary>Saves the whole transcript to a text file the user picks, UTC-named by default.</summary>
    Private Sub SaveTranscript()
        Dim text As String
        SyncLock DecodedLock
            text = decodedBuffer.ToString()
        End SyncLock
        ' Taken once, so the file name and the header carry the same time.
        Dim nowUtc = DateTime.UtcNow
        Using dlg As New SaveFileDialog
            dlg.Title = "Save transcript"
            dlg.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
            dlg.FileName = "AudioDecoder-" & nowUtc.ToString("yyyyMMdd-HHmm", Globalization.CultureInfo.InvariantCulture) & "z.txt"
            dlg.OverwritePrompt = True
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim header = "OpenShack Audio Decoder transcript, saved " &
                             nowUtc.ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture) & " UTC" & vbCrLf & vbCrLf
                ' UTF-8 without a byte-order mark, with a final CRLF.
                File.WriteAllText(dlg.FileName, header & ToWindowsLineBreaks(text) & vbCrLf, New System.Text.UTF8Encoding(False))
                FlashStatus("Transcript saved")
            Catch ex As Exception
                MessageBox.Show(Me, "The transcript could not be saved: " & ex.Message, "Save transcript",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    '' Short status flashes on the chrome bar ("Transcript copied", "Transcript saved"...).

    ''' <summary>Flashes a short confirmation in the chrome bar, reverting to the decoder's
    ''' throughput (text-only) or the view mode afterwards.</summary>
    Private Sub FlashStatus(ByVal text As String)
        _statusFlashText = text
        _statusFlashUntilUtc = DateTime.UtcNow.AddMilliseconds(2400)
        ' Stopping before starting restarts the interval, so each new flash gets its full time.
        _statusFlashTimer.Stop()
        _statusFlashTimer.Start()
        UpdateChromeStatus()
    End Sub

    Private Sub StatusFlashTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        _statusFlashTimer.Stop()
        _statusFlashText = ""
        UpdateChromeStatus()
    End Sub

    ''' <summary>Puts the status on the chrome bar: a live flash first, else the WPM readout while
    ''' decoding in text-only view, else the view mode. Only a change goes to the bar.</summary>
    Private Sub UpdateChromeStatus()
        If _chromeBar Is Nothing OrElse Not _layoutReady Then Return
        Dim status As String
        ' The expiry time is also checked here, so an old flash is not shown if the tick comes
        ' late.
        If _statusFlashText.Length > 0 AndAlso DateTime.UtcNow < _statusFlashUntilUtc Then
            status = _statusFlashText
        ElseIf _viewMode = DecoderViewMode.TextOnly AndAlso _decodingTimer.Enabled Then
            Dim speedWpm = DisplayedWpm(DateTime.UtcNow)
            status = $"{If(speedWpm > 0, speedWpm.ToString(), "—")} WPM"
        Else
            status = ViewModeLabel(_viewMode)
        End If
        ' Only a changed status is pushed to the bar.
        If status <> _lastChromeStatus Then
            _lastChromeStatus = status
            _chromeBar.StatusText = status
        End If
    End Sub

    ''' <summary>Whether a fresh speed reading has been rejected by the Min/Max WPM filter,
    ''' held for five seconds.</summary>
    Private Function IsSpeedRejected(ByVal nowUtc As DateTime) As Boolean
        Return _rejectedWpm > 0 AndAlso (nowUtc - _rejectedWpmUtc).TotalSeconds < 5
    End Function

    ''' <summary>The speed shown to the user: the rejected reading while it is held, otherwise
    ''' the received WPM.</summary>
    Private Function DisplayedWpm(ByVal nowUtc As DateTime) As Integer
        If IsSpeedRejected(nowUtc) Then Return CInt(_rejectedWpm)
        Return ReceivedWpm()
    End Function

    ''' <summary>Refreshes the info strip's readouts, at most every 100 ms unless forced.</summary>
    Private Sub UpdateReadouts(Optional ByVal force As Boolean = False)
        If infoStrip Is Nothing OrElse infoStrip.IsDisposed Then Return
        Dim nowUtc = DateTime.UtcNow
        ' Unless forced, calls within 100 ms of the last refresh are skipped. _lastReadoutUtc
        ' moves only when a refresh runs.
        If Not force AndAlso (nowUtc - _lastReadoutUtc).TotalMilliseconds < 100 Then Return
        _lastReadoutUtc = nowUtc
        Dim decoding = _decodingTimer.Enabled
        Dim rejected = decoding AndAlso IsSpeedRejected(nowUtc)
        Dim wpm = If(decoding, DisplayedWpm(nowUtc), 0)
        Dim rejectedTip = If(rejected,
                             $"Measured {wpm} WPM lies outside the Min/Max WPM filter ({_filterMinWpm}–{_filterMaxWpm}), " &
                             "so the speed model ignores it. Widen the filter to decode this station.",
                             "")
        Dim recentMark = (nowUtc - _lastMarkUtc).TotalSeconds < 10
        ' NaN means no reading. A signal level is shown only while decoding, with a mark in the
        ' last 10 seconds.
        Dim signalDb = If(decoding AndAlso recentMark AndAlso _adaptiveSignalEma > 1, PowerRatioDb(_adaptiveSignalEma), Double.NaN)
        Dim levelHint = If(decoding, InputLevelHint(nowUtc, recentMark), "")
        ' The peak is an amplitude, so it takes 20·log10. The 1e-5 floor is -100 dB.
        Dim peakDb = If(decoding AndAlso _inputPeakDisplay > 1.0E-5F, 20 * Math.Log10(CDbl(_inputPeakDisplay)), Double.NaN)
        infoStrip.SetReadings(decoding, wpm, rejected, rejectedTip, CInt(_cachedFrequency),
                              If(decoding, PowerRatioDb(_metricEma), 0.0),
                              PowerRatioDb(_adaptiveOnThreshold), PowerRatioDb(_adaptiveOffThreshold),
                              signalDb, levelHint, InputLevelToolTip(levelHint), peakDb)
        UpdateChromeStatus()
        UpdateSettingsSummary()
    End Sub

    ''' <summary>A power ratio in decibels, floored at 0 dB.</summary>
    Private Shared Function PowerRatioDb(ByVal ratio As Double) As Double
        ' Ratios below 1 read as 0 dB. For example, a ratio of 100 is 20 dB.
        Return 10 * Math.Log10(Math.Max(1, ratio))
    End Function

    ''' <summary>Whether the speed model is stale enough to read the measured dots as dashes.</summary>
    Friend Shared Function StaleModelReadsDotsAsDashes(ByVal modelDotUs As Double, ByVal modelDashUs As Double,
                                                       ByVal dotMeanUs As Double, ByVal dashMeanUs As Double,
                                                       ByVal minWpm As Double) As Boolean
        If dotMeanUs <= 0 OrElse minWpm <= 0 Then Return False
        If dashMeanUs < 2 * dotMeanUs Then Return False
        ' If the model's dot/dash midpoint is at or above the measured dot mean, the model still
        ' splits them, so it isn't stale.
        If modelDotUs > 0 AndAlso modelDashUs > 0 AndAlso (modelDotUs + modelDashUs) / 2 >= dotMeanUs Then Return False
        ' The unit implied by the dash-dot gap. For example, 60000 µs dots and 180000 µs dashes
        ' give 60000 µs, and 1200000 / 60000 = 20 WPM.
        Dim impliedDotUs = (dashMeanUs - dotMeanUs) / 2
        Return 1200000.0 / impliedDotUs >= minWpm
    End Function

    ''' <summary>The stretch bias for elements slower than the minimum WPM; 0 when none.</summary>
    Friend Shared Function StretchBiasUs(ByVal dotUs As Double, ByVal dashUs As Double, ByVal minWpm As Double) As Double
        ' Zero unless dashes are at least twice the dots and the dot speed is under the minimum.
        If minWpm <= 0 OrElse dotUs <= 0 OrElse dashUs < 2 * dotUs Then Return 0
        If 1200000.0 / dotUs >= minWpm Then Return 0
        ' Half the dash's shortfall from three dots. For example, 200000 µs dots (6 WPM) and
        ' 500000 µs dashes at a 10 WPM minimum give 50000.
        Return Math.Max(0, (3 * dotUs - dashUs) / 2)
    End Function

    Private Function CharBiasUs() As Double
        Dim stretchBias = StretchBiasUs(LastDotLength, LastDashLength, _filterMinWpm)
        ' A stretch bias takes precedence over _charGapBiasUs.
        If stretchBias > 0 Then Return stretchBias
        Return _charGapBiasUs
    End Function

    Private Function CharBiasShare() As Double
        If StretchBiasUs(LastDotLength, LastDashLength, _filterMinWpm) > 0 Then Return RHYTHM_BIAS_MAX_DOT_SHARE
        Return 0.3
    End Function

    ''' <summary>Records the Min/Max WPM filter's verdict once per new signal stamp.</summary>
    Private Sub NoteSpeedFilterVerdict(ByVal measuredWpm As Double, ByVal accepted As Boolean, ByVal newestSignalStamp As TimeSpan)
        ' Each signal stamp gives one verdict. An accept clears the held rejection at once, and a
        ' reject restarts its 5-second hold.
        If newestSignalStamp = _rejectedLastSignalStamp Then Return
        _rejectedLastSignalStamp = newestSignalStamp
        If accepted Then
            _rejectedWpm = 0
            Return
        End If
        _rejectedWpm = measuredWpm
        _rejectedWpmUtc = DateTime.UtcNow
    End Sub

    ''' <summary>Shows a frequency in the combo box without raising the cache update.</summary>
    Private Sub SetFrequencyGui(ByVal freqHz As Integer)
        ' Detached so the programmatic change doesn't feed back into UpdateFrequencyCache. Finally
        ' reattaches them even on the early Return.
        RemoveHandler cmbFrequency.SelectedIndexChanged, AddressOf UpdateFrequencyCache
        RemoveHandler cmbFrequency.TextChanged, AddressOf UpdateFrequencyCache
        Try
            Dim freqText = freqHz.ToString()
            If cmbFrequency.Items.Contains(freqText) Then
                cmbFrequency.SelectedItem = freqText
                Return
            End If
            cmbFrequency.Text = freqText
        Finally
            AddHandler cmbFrequency.SelectedIndexChanged, AddressOf UpdateFrequencyCache
            AddHandler cmbFrequency.TextChanged, AddressOf UpdateFrequencyCache
        End Try
    End Sub

#End Region

End Class
End Namespace
