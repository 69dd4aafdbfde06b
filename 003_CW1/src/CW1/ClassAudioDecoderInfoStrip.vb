Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace CW1

''' <summary>
''' At-a-glance readings under the CW window: the progress
''' callsign and the decoder's live speed (WPM), pitch (Hz) and
''' confidence (SNR) — and, as LED-meter bars, the input level
''' (flagging clipping or a too-quiet input) and the signal
''' strength against the ON/OFF thresholds (green while the
''' decoder hears key down). Painted flat in the console theme
''' and repainted from the decoder timer — live readings are
''' transient state, not designer-placed controls. Divider lines
''' separate the cells.
''' </summary>
Public Class ClassAudioDecoderInfoStrip
    Inherits Control

    Private Const PadX As Integer = 10
    Private Const SpeedWidth As Integer = 60
    Private Const PitchWidth As Integer = 60
    Private Const BarWidth As Integer = 88
    Private Const SnrWidth As Integer = 52
    Private Const DividerRoom As Integer = 20   ' width before each divider line
    Private Const CaptionTop As Integer = 5
    Private Const CaptionHeight As Integer = 12
    Private Const BarHeight As Integer = 10
    ' Both meter scales (input, signal) span 40 dB.
    Private Const MeterMaxDb As Double = 40
    ''' <summary>
    ''' -40 plus the 40 dB span puts full scale at 0 dBFS.
    ''' </summary>
    Private Const LevelMinDb As Double = -40
    ' The input "good" band: signal resting here plays and decodes
    ' well — above the radios' noise, below clipping. Outside it the
    ' bar goes grey (too quiet) or red (too loud).
    Private Const LevelGoodLowDb As Double = -20
    Private Const LevelGoodHighDb As Double = -6
    Private Const TextFlags As TextFormatFlags =
        TextFormatFlags.NoPadding Or TextFormatFlags.VerticalCenter Or
        TextFormatFlags.SingleLine

    Private Enum Cell
        Callsign
        Speed
        Pitch
        Input
        Signal
        Snr
    End Enum

    ' One tooltip for the whole strip; its text follows the cell
    ' under the mouse.
    Private ReadOnly _tip As New ToolTip With {.InitialDelay = 400, .ReshowDelay = 200,
                                               .AutoPopDelay = 12000}
    ''' <summary>
    ''' The last text handed to the tooltip, compared on each mouse move.
    ''' </summary>
    Private _tipText As String = ""

    Private _callsign As String = ""
    Private _callDetail As String = ""
    Private _callIsScp As Boolean = True
    Private _active As Boolean = False
    Private _wpm As Integer = 0
    Private _wpmWarning As Boolean = False
    Private _wpmToolTip As String = ""
    Private _pitchHz As Integer = 0
    Private _meterDb As Double = 0
    Private _onDb As Double = 0
    Private _offDb As Double = 0
    ''' <summary>
    ''' NaN means no SNR is available and paints as "—".
    ''' </summary>
    Private _snrDb As Double = Double.NaN
    Private _signalOn As Boolean = False
    Private _inputHint As String = ""
    Private _inputToolTip As String = ""
    ''' <summary>
    ''' NaN means no input level; the bar then shows only the shaded band.
    ''' </summary>
    Private _inputDb As Double = Double.NaN
    Private _captionFont As Font
    Private _valueFont As Font
    Private _unitFont As Font

    Private Shared ReadOnly ScpCallColor As Color = Color.Orange
    Private Shared ReadOnly RepeatCallColor As Color = Color.FromArgb(255, 224, 130)

    ''' <summary>
    ''' Raised when the user double-clicks the callsign cell, with
    ''' that callsign — the hosting window copies it to the
    ''' clipboard so it can be pasted into the logbook.
    ''' </summary>
    Public Event CallsignDoubleClicked(ByVal callsign As String)

    Public Sub New()
        ' Double buffering keeps the timer-driven repaints flicker-free. ResizeRedraw is needed
        ' because every cell position depends on the right edge.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint, True)
        Size = New Size(400, 46)
        _captionFont = New Font("Segoe UI", 7.0!, FontStyle.Regular, GraphicsUnit.Point)
        _valueFont = New Font("Consolas", 11.0!, FontStyle.Bold, GraphicsUnit.Point)
        _unitFont = New Font("Segoe UI", 8.0!, FontStyle.Regular, GraphicsUnit.Point)
        ' Design-time instances never subscribe to the shared theme event.
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            AddHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
        End If
    End Sub

    ''' <summary>
    ''' Sets the progress callsign and its detail line; SCP calls
    ''' and repeats paint in their recognition colours.
    ''' </summary>
    Public Sub SetCall(ByVal callsign As String, ByVal detail As String, ByVal isScpCall As Boolean)
        ' Null becomes "", so the Length checks in paint and double-click never meet Nothing.
        _callsign = If(callsign, "")
        _callDetail = If(detail, "")
        _callIsScp = isScpCall
        Invalidate()
    End Sub

    Public Sub ClearCall()
        ' With an empty call the paint shows the placeholder, so the SCP flag here has no visible
        ' effect.
        SetCall("", "", True)
    End Sub

    ''' <summary>
    ''' Updates the live readings and repaints if anything changed;
    ''' when inactive they show the same "—" placeholders.
    ''' </summary>
    Public Sub SetReadings(ByVal active As Boolean, ByVal wpm As Integer, ByVal wpmWarning As Boolean,
                           ByVal wpmToolTip As String, ByVal pitchHz As Integer, ByVal meterDb As Double,
                           ByVal onDb As Double, ByVal offDb As Double, ByVal snrDb As Double,
                           Optional ByVal inputHint As String = "", Optional ByVal inputToolTip As String = "",
                           Optional ByVal inputDb As Double = Double.NaN)
        Dim hint As String = If(inputHint, "")
        ' Only visible changes trigger a repaint: the SIGNAL bar moving 0.5 dB, a threshold moving
        ' 0.2 dB, or SNR or input changing after rounding. The tooltip texts are left out because
        ' they are read only on hover.
        Dim changed As Boolean = active <> _active OrElse wpm <> _wpm OrElse
                                 wpmWarning <> _wpmWarning OrElse pitchHz <> _pitchHz OrElse
                                 Math.Abs(meterDb - _meterDb) >= 0.5 OrElse
                                 Math.Abs(onDb - _onDb) >= 0.2 OrElse
                                 Math.Abs(offDb - _offDb) >= 0.2 OrElse
                                 Not SameRounded(snrDb, _snrDb) OrElse
                                 hint <> _inputHint OrElse
                                 Not SameRounded(inputDb, _inputDb)
        ' Every value is stored whether or not it changed, so tooltips and the next paint always
        ' see the latest readings.
        _inputHint = hint
        _inputToolTip = If(inputToolTip, "")
        _inputDb = inputDb
        _active = active
        _wpm = wpm
        _wpmWarning = wpmWarning
        _wpmToolTip = If(wpmToolTip, "")
        _pitchHz = pitchHz
        _meterDb = meterDb
        _onDb = onDb
        _offDb = offDb
        _snrDb = snrDb
        If changed Then
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Updates the SIGNAL bar against the ON/OFF thresholds passed
    ''' to the last SetReadings: green while the decoder hears
    ''' key-down, and only that bar repaints.
    ''' </summary>
    Public Sub SetSignalOn(ByVal isOn As Boolean)
        If _signalOn <> isOn Then
            _signalOn = isOn
            ' Only the SIGNAL cell is invalidated, so a key-down flip does not repaint the whole
            ' strip.
            Invalidate(CellBounds(Cell.Signal))
        End If
    End Sub

    Private Shared Function SameRounded(ByVal a As Double, ByVal b As Double) As Boolean
        ' NaN means "no value". Two NaNs count as the same and NaN against a number counts as
        ' different. Otherwise values compare as the paint rounds them, e.g. 11.6 and 12.4 both
        ' show 12.
        If Double.IsNaN(a) OrElse Double.IsNaN(b) Then Return Double.IsNaN(a) = Double.IsNaN(b)
        Return Math.Round(a) = Math.Round(b)
    End Function

    ' Cells left to right: callsign, then speed, pitch, input,
    ' signal and snr columns on the right.
    ' Every right-hand boundary takes DividerRoom of width before
    ' the cell's fixed width goes to the value, barring the
    ' callsign cell (which takes whatever is left).
    Private Function CellBounds(ByVal cell As Cell) As Rectangle
        Dim h As Integer = ClientSize.Height
        ' Layout runs right to left from the right edge, so the callsign cell absorbs any width
        ' change. At width 600: snr 538, signal 430, input 322, pitch 242, speed 162, callsign 10
        ' with width 132. The callsign cell gets W - 468 pixels, so it only paints when W exceeds
        ' 508.
        Dim snrLeft As Integer = ClientSize.Width - PadX - SnrWidth
        Dim signalLeft As Integer = snrLeft - DividerRoom - BarWidth
        Dim inputLeft As Integer = signalLeft - DividerRoom - BarWidth
        Dim pitchLeft As Integer = inputLeft - DividerRoom - PitchWidth
        Dim speedLeft As Integer = pitchLeft - DividerRoom - SpeedWidth
        Select Case cell
            Case Cell.Snr
                Return New Rectangle(snrLeft, 0, SnrWidth, h)
            Case Cell.Signal
                Return New Rectangle(signalLeft, 0, BarWidth, h)
            Case Cell.Input
                Return New Rectangle(inputLeft, 0, BarWidth, h)
            Case Cell.Pitch
                Return New Rectangle(pitchLeft, 0, PitchWidth, h)
            Case Cell.Speed
                Return New Rectangle(speedLeft, 0, SpeedWidth, h)
            Case Else
                ' Clamped to zero so a narrow strip gives an empty callsign cell rather than a
                ' negative width.
                Return New Rectangle(PadX, 0, Math.Max(0, speedLeft - DividerRoom - PadX), h)
        End Select
    End Function

    Private Shared Function CaptionRect(ByVal cell As Rectangle) As Rectangle
        Return New Rectangle(cell.X, CaptionTop, cell.Width, CaptionHeight)
    End Function

    ' The value area below the caption.
    Private Function ValueRect(ByVal cell As Rectangle) As Rectangle
        Dim top As Integer = CaptionTop + CaptionHeight + 1
        ' The value area keeps at least CaptionHeight in a short strip. At height 46 it starts at
        ' 18 and is 24 tall.
        Return New Rectangle(cell.X, top, cell.Width, Math.Max(CaptionHeight, ClientSize.Height - top - 4))
    End Function

    Private Function BarRect(ByVal cell As Rectangle) As Rectangle
        Dim v As Rectangle = ValueRect(cell)
        ' The bar is centred in the value area: (24 - 10) \ 2 = 7 px down at height 46.
        Return New Rectangle(v.X, v.Y + (v.Height - BarHeight) \ 2, v.Width, BarHeight)
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Using backing As SolidBrush = New SolidBrush(ClassRemoteControlV2Theme.ReadoutWell)
            g.FillRectangle(backing, ClientRectangle)
        End Using
        Using edgePen As Pen = New Pen(ClassRemoteControlV2Theme.ReadoutWellEdge)
            g.DrawRectangle(edgePen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        End Using

        Dim captionColor As Color = ClassRemoteControlV2Theme.WellMutedText
        Dim valueColor As Color = ClassRemoteControlV2Theme.ButtonText
        ' Readings turn muted when the decoder is inactive but still show their last values.
        Dim live As Color = If(_active, valueColor, captionColor)

        Dim cs As Rectangle = CellBounds(Cell.Callsign)
        Dim sp As Rectangle = CellBounds(Cell.Speed)
        Dim pi As Rectangle = CellBounds(Cell.Pitch)
        Dim inp As Rectangle = CellBounds(Cell.Input)
        Dim sig As Rectangle = CellBounds(Cell.Signal)
        Dim sn As Rectangle = CellBounds(Cell.Snr)
        For Each divider As Rectangle In {sp, pi, inp, sig, sn}
            ' Each divider sits halfway into the DividerRoom before its cell, 10 px left of the
            ' cell's edge.
            DrawDivider(g, divider.X - PadX)
        Next

        ' Callsign + detail line
        If cs.Width > 40 Then
            DrawCaption(g, cs, "CALLSIGN", captionColor)
            Dim v As Rectangle = ValueRect(cs)
            If _callsign.Length = 0 Then
                TextRenderer.DrawText(g, "No callsign yet", _unitFont, v, captionColor, TextFlags)
            Else
                Dim callColor As Color = If(_callIsScp, ScpCallColor, RepeatCallColor)
                Dim callWidth As Integer = TextRenderer.MeasureText(g, _callsign, _valueFont,
                                                v.Size, TextFlags).Width
                ' The call rect is cut to the text width so the detail starts one CaptionHeight
                ' (12 px) after the call.
                Dim callRect As New Rectangle(v.X, v.Y, Math.Min(v.Width, callWidth), v.Height)
                TextRenderer.DrawText(g, _callsign, _valueFont, callRect, callColor, TextFlags)
                Dim detailRect As New Rectangle(callRect.Right + CaptionHeight, v.Y,
                                                Math.Max(0, v.Right - callRect.Right - CaptionHeight), v.Height)
                ' Detail is dropped when under 10 px are left; otherwise it ellipsises at the end.
                If detailRect.Width > 10 AndAlso _callDetail.Length > 0 Then
                    TextRenderer.DrawText(g, _callDetail, _unitFont, detailRect,
                                          valueColor, TextFormatFlags.NoPadding Or TextFormatFlags.VerticalCenter Or
                                                       TextFormatFlags.SingleLine Or
                                                       TextFormatFlags.EndEllipsis)
                End If
            End If
        End If

        DrawCaption(g, sp, "SPEED", captionColor)
        ' Speed and pitch show whenever they are above zero, even when inactive. An amber WPM
        ' warning overrides the live/muted colour.
        DrawReading(g, sp, If(_wpm > 0, _wpm.ToString(), "—"), "WPM", 3,
                    If(_wpmWarning, ClassRemoteControlV2Theme.LedAmberOn, live), captionColor)
        DrawCaption(g, pi, "PITCH", captionColor)
        DrawReading(g, pi, If(_pitchHz > 0, _pitchHz.ToString(), "—"), "Hz", 4, live, captionColor)

        ' The captions flag level trouble: amber when the input
        ' reads too quietly to play or decode well, red when it
        ' clips.
        Dim inputCaption As String = "INPUT"
        Dim inputCaptionColor As Color = captionColor
        ' These hint strings must match the caller's text exactly; any other hint leaves the
        ' caption as INPUT.
        If _inputHint = "input clipping" Then
            inputCaption = "CLIPPING"
            inputCaptionColor = ClassRemoteControlV2Theme.LedRedOn
        ElseIf _inputHint = "input too quiet" Then
            inputCaption = "TOO QUIET"
            inputCaptionColor = ClassRemoteControlV2Theme.LedAmberOn
        End If
        DrawCaption(g, inp, inputCaption, inputCaptionColor)
        DrawInputBar(g, BarRect(inp))

        DrawCaption(g, sig, "SIGNAL", captionColor)
        DrawSignalBar(g, BarRect(sig))

        DrawCaption(g, sn, "SNR", captionColor)
        ' SNR shows "—" whenever inactive or NaN, unlike speed and pitch. It uses the same
        ' rounding as SameRounded.
        DrawReading(g, sn, If(_active AndAlso Not Double.IsNaN(_snrDb),
                              String.Format("{0:0}", Math.Round(_snrDb)), "—"), "dB", 3, live, captionColor)
    End Sub

    ' Caption across the top of a cell.
    Private Sub DrawCaption(ByVal g As Graphics, ByVal cell As Rectangle, ByVal caption As String, ByVal color As Color)
        TextRenderer.DrawText(g, caption, _captionFont, CaptionRect(cell), color,
                              TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine)
    End Sub

    ' Number (bold, in a right-anchored rect as wide as that
    ' many of its digits will ever be, so the unit lands at a
    ' fixed spot) followed by the unit.
    Private Sub DrawReading(ByVal g As Graphics, ByVal cell As Rectangle, ByVal number As String,
                            ByVal unit As String, ByVal numberChars As Integer,
                            ByVal numberColor As Color, ByVal unitColor As Color)
        Dim v As Rectangle = ValueRect(cell)
        ' Sizing for a run of zeros gives a fixed slot because Consolas is monospaced. A
        ' right-aligned "—" or a negative SNR such as "-12" fits the same 3-char slot.
        Dim numberWidth As Integer = TextRenderer.MeasureText(g, New String("0"c, numberChars),
                                                              _valueFont, v.Size, TextFlags).Width
        Dim numberRect As New Rectangle(v.X, v.Y, Math.Min(v.Width, numberWidth), v.Height)
        TextRenderer.DrawText(g, number, _valueFont, numberRect, numberColor,
                              TextFormatFlags.NoPadding Or TextFormatFlags.Right Or
                              TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
        ' The unit sits 4 px after the number slot and 1 px lower. It is dropped when 4 px or less
        ' remain.
        Dim unitRect As New Rectangle(numberRect.Right + 4, v.Y + 1, Math.Max(0, v.Right - numberRect.Right - 4), v.Height)
        If unitRect.Width > 4 Then
            TextRenderer.DrawText(g, unit, _unitFont, unitRect, unitColor, TextFlags)
        End If
    End Sub

    ' Divider line at the boundary before a cell.
    Private Sub DrawDivider(ByVal g As Graphics, ByVal x As Integer)
        Using shadow As Pen = New Pen(Color.FromArgb(160, 0, 0, 0))
            Using edge As Pen = New Pen(ClassRemoteControlV2Theme.ReadoutWellEdge)
                g.DrawLine(shadow, x, 6, x, ClientSize.Height - 7)
                g.DrawLine(edge, x + 1, 6, x + 1, ClientSize.Height - 7)
            End Using
        End Using
    End Sub

    ' Black meter track and a flat border line around it.
    Private Shared Sub DrawTrack(ByVal g As Graphics, ByVal r As Rectangle)
        Using fill As SolidBrush = New SolidBrush(Color.Black)
            g.FillRectangle(fill, r)
        End Using
    End Sub

    Private Shared Sub DrawTrackBorder(ByVal g As Graphics, ByVal r As Rectangle)
        Using border As Pen = New Pen(ClassRemoteControlV2Theme.WellMutedText)
            g.DrawRectangle(border, r.X, r.Y, r.Width - 1, r.Height - 1)
        End Using
    End Sub

    ' The input-level meter: from -40 dBFS at the left end up to
    ' full scale, with the good band (-20 to -6 dBFS) shaded faint
    ' green behind and the level bar red when it clips (above
    ' -6 dBFS), green when it sits in the band and grey below it.
    Private Sub DrawInputBar(ByVal g As Graphics, ByVal r As Rectangle)
        DrawTrack(g, r)
        Dim span As Integer = r.Width - 2
        ' With the 88-px bar the span is 86: -20 dBFS maps to 43 px and -6 dBFS to CInt(73.1) =
        ' 73, so the band is 30 px wide.
        Dim goodLeft As Integer = r.X + 1 + CInt(LevelFraction(LevelGoodLowDb) * span)
        Dim goodRight As Integer = r.X + 1 + CInt(LevelFraction(LevelGoodHighDb) * span)
        Using good As SolidBrush = New SolidBrush(Color.FromArgb(70, ClassRemoteControlV2Theme.LedGreenCalm))
            g.FillRectangle(good, goodLeft, r.Y + 1, Math.Max(1, goodRight - goodLeft), r.Height - 2)
        End Using
        If _active AndAlso Not Double.IsNaN(_inputDb) Then
            Dim w As Integer = CInt(LevelFraction(_inputDb) * span)
            ' Levels at or near -40 dBFS round to zero width and draw no bar; the track and band
            ' still show.
            If w > 0 Then
                Dim barColor As Color
                ' Both band edges count as in band; -6 dBFS exactly stays green.
                If _inputDb > LevelGoodHighDb Then       ' Clipping
                    barColor = ClassRemoteControlV2Theme.LedRedOn
                ElseIf _inputDb < LevelGoodLowDb Then    ' Too quiet
                    barColor = ClassRemoteControlV2Theme.WellMutedText
                Else                                     ' In band
                    barColor = ClassRemoteControlV2Theme.LedGreenCalm
                End If
                Using fill As SolidBrush = New SolidBrush(barColor)
                    g.FillRectangle(fill, r.X + 1, r.Y + 1, w, r.Height - 2)
                End Using
            End If
        End If
        DrawTrackBorder(g, r)
    End Sub

    Private Shared Function LevelFraction(ByVal db As Double) As Double
        ' Maps -40 dBFS to 0 and 0 dBFS to 1, clamped, e.g. -20 gives 0.5.
        Return Math.Max(0, Math.Min(1, (db - LevelMinDb) / MeterMaxDb))
    End Function

    ' The signal meter: bar from the left end to full scale,
    ' plus OFF (amber) and ON (red) threshold tick marks.
    Private Sub DrawSignalBar(ByVal g As Graphics, ByVal r As Rectangle)
        DrawTrack(g, r)
        ' When inactive the track stays empty, with no bar and no threshold ticks.
        If Not _active Then
            DrawTrackBorder(g, r)
            Return
        End If
        ' Unlike the input meter, this scale starts at 0 dB on the left: 20 dB fills half, 43 of
        ' 86 px.
        Dim w As Integer = CInt(Math.Max(0, Math.Min(1, _meterDb / MeterMaxDb)) * (r.Width - 2))
        If w > 0 Then
            Dim barColor As Color = If(_signalOn, ClassRemoteControlV2Theme.LedGreenOn, ClassRemoteControlV2Theme.LedGreenCalm)
            Using fill As SolidBrush = New SolidBrush(barColor)
                g.FillRectangle(fill, r.X + 1, r.Y + 1, w, r.Height - 2)
            End Using
        End If
        ' Ticks go after the bar so they stay visible. ON is drawn last, so red covers amber when
        ' the thresholds coincide.
        DrawTick(g, r, _offDb / MeterMaxDb, ClassRemoteControlV2Theme.LedAmberOn)
        DrawTick(g, r, _onDb / MeterMaxDb, ClassRemoteControlV2Theme.LedRedOn)
        DrawTrackBorder(g, r)
    End Sub

    Private Shared Sub DrawTick(ByVal g As Graphics, ByVal r As Rectangle,
                                ByVal fraction As Double, ByVal color As Color)
        ' A threshold at or below zero draws no tick; one above full scale is pinned to the right
        ' end.
        If fraction <= 0 Then Return
        Dim x As Integer = r.X + 1 + CInt(Math.Min(1, fraction) * (r.Width - 2))
        Using tickPen As Pen = New Pen(color, 2.0!)
            ' The tick overhangs the track by 2 px above and 1 px below. That stays inside the
            ' cell, so the cell-only invalidate in SetSignalOn still covers it.
            g.DrawLine(tickPen, x, r.Y - 2, x, r.Bottom + 1)
        End Using
    End Sub

    ' A double-click on the callsign copies it (the hosting
    ' window does the clipboard work).
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        ' The whole callsign cell counts, not just the painted text, and only the left button with
        ' a call present.
        If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso _callsign.Length <> 0 AndAlso
           CellBounds(Cell.Callsign).Contains(e.Location) Then
            RaiseEvent CallsignDoubleClicked(_callsign)
        End If
    End Sub

    ' The tooltip explains the reading under the mouse.
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim tip As String
        If CellBounds(Cell.Speed).Contains(e.Location) Then
            tip = If(_wpmToolTip.Length > 0, _wpmToolTip, "Decoder speed estimate.")
        ElseIf CellBounds(Cell.Pitch).Contains(e.Location) Then
            tip = "Decoder pitch (the frequency marker in the spectrum)."
        ElseIf e.X >= CellBounds(Cell.Input).Left - PadX AndAlso
               e.X < CellBounds(Cell.Signal).Left - PadX Then
            tip = "INPUT: the audio level before the input gain, -40 to 0 dBFS; the shaded zone is the good range (-20 to -6 dBFS): grey below it, green inside, red above."
            If _inputToolTip.Length > 0 Then tip = _inputToolTip & " " & tip
        ElseIf e.X >= CellBounds(Cell.Signal).Left - PadX Then
            tip = "SIGNAL: the detector level against the ON threshold (red tick) and the OFF threshold (amber tick); green while the decoder hears key-down. SNR: the signal-to-noise ratio of the marks."
        Else
            tip = "Last callsign recognised in the text — orange: in MASTER.SCP, pale yellow: a call heard twice. Name from the CW club rosters, country from cty.dat. Double-click the call here or in the text to copy it."
        End If
        ' SetToolTip is called only when the text changes, not on every mouse move.
        If tip <> _tipText Then
            _tipText = tip
            _tip.SetToolTip(Me, tip)
        End If
    End Sub

    Private Sub OnThemeChanged()
        If Not IsDisposed Then
            ' ThemeChanged may arrive off the UI thread. Without a handle there is nothing on
            ' screen to repaint, so the call is skipped.
            If InvokeRequired Then
                If IsHandleCreated Then BeginInvoke(New Action(Sub() Invalidate()))
            Else
                Invalidate()
            End If
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The handler is on a shared event, which would otherwise keep the strip referenced
            ' after disposal.
            RemoveHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
            _tip.Dispose()
            If _captionFont IsNot Nothing Then _captionFont.Dispose()
            If _valueFont IsNot Nothing Then _valueFont.Dispose()
            If _unitFont IsNot Nothing Then _unitFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class

End Namespace
