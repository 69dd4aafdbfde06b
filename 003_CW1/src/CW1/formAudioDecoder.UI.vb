Imports NAudio.CoreAudioApi

Namespace CW1
Partial Public Class FormAudioDecoder
    Inherits ClassRemoteControlV2FormBase

    ' Tooltips for the widgets on the settings row.
    Private Const BandwidthWidth As Integer = 60

    Private Const MyCallFieldWidth As Integer = 110

    ' CW filter speed bounds.

    ' Current dial frequency and bandwidth.

    ' Remote-audio mode: frames are injected via InjectRemotePcmAudio instead of
    ' being captured locally.

    ' AFC state.
    Private _afcHomeHz As Double                    ' "home" tuned frequency
    Private _afcHomeMag As Double                   ' power at home (0 = not yet captured)
    ' The decoder's own diagnostic session log.
    Private _scpOwnUpdate As Boolean
    Private decodedBuffer As System.Text.StringBuilder
    Private _transcriptMenu As ContextMenuStrip

    ' My Call field on the settings row: the station's own callsign.

    ''' <summary>
    ''' True while this decoder is driven with remote audio rather than a local capture.
    ''' </summary>
    Public ReadOnly Property IsRemoteAudioMode As Boolean
        Get
            Return _isRemoteAudioMode
        End Get
    End Property

    Private Sub FormAudioDecoder_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        _sentFlushTimer.Stop()
        _statusFlashTimer.Stop()
        _retuneDebounceTimer.Stop()
        ClassWindowStateManager.SaveWindowState(Me, Nothing)
    End Sub

    Private Sub FormAudioDecoder_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        ' The menu is detached before it is disposed so the text box never holds a disposed menu.
        If txtDecoded IsNot Nothing Then txtDecoded.ContextMenuStrip = Nothing
        _transcriptMenu?.Dispose()
        _transcriptMenu = Nothing
        _statusFlashTimer.Dispose()
        _retuneDebounceTimer.Dispose()
        _transcriptBoldFont?.Dispose()
        _transcriptBoldFont = Nothing
        _transcriptRepairedFont?.Dispose()
        _transcriptRepairedFont = Nothing
        _settingsToolTip?.Dispose()
        _settingsToolTip = Nothing
        ' ListChanged is a Shared event, so without this the closed form stays referenced and
        ' keeps receiving notifications.
        RemoveHandler ClassMasterScpList.ListChanged, AddressOf OnScpListChanged
    End Sub

    ''' <summary>
    ''' Lays out the My Call settings row: the My Call edit beside the status badge
    ''' and Download button.  Mirrors formCW.PlaceScpRow.
    ''' </summary>
    Private Sub PlaceScpRow(ByVal rowLeft As Integer, ByVal rowRight As Integer, ByVal y As Integer)
        ' The aligned column is used only if at least BandwidthWidth (60 px) remains to the row's
        ' right edge. With rowRight 500, field 420 gives an 80 px edit; field 450 falls back to a
        ' 110 px edit right-aligned at 390.
        If _settingsField3 > 0 AndAlso _settingsField3 < rowRight - BandwidthWidth Then
            PlaceInRow(lblMyCall, _settingsCol3, y, 30)
            txtMyCall.Width = rowRight - _settingsField3
            PlaceInRow(txtMyCall, _settingsField3, y, 30)
        Else
            txtMyCall.Width = MyCallFieldWidth
            PlaceInRow(txtMyCall, rowRight - txtMyCall.Width, y, 30)
            PlaceInRow(lblMyCall, txtMyCall.Left - 6 - lblMyCall.Width, y, 30)
        End If
        ' The status label gets its text width plus 6 px, capped by the space left of the button,
        ' never below zero. With My Call at 300, an 80 px button and rowLeft 10, the cap is
        ' 300-14-80-14-10 = 182.
        Dim statusWidth = Math.Min(Math.Max(0, lblMyCall.Left - 14 - btnScpUpdate.Width - 14 - rowLeft),
                                   TextRenderer.MeasureText(lblScpStatus.Text, lblScpStatus.Font).Width + 6)
        lblScpStatus.SetBounds(rowLeft, y, statusWidth, 30)
        PlaceInRow(btnScpUpdate, lblScpStatus.Right + 14, y, 30)
    End Sub

    Private Sub OnScpListChanged(sender As Object, e As EventArgs)
        ' BeginInvoke needs a window handle, and the event can fire from any thread before the
        ' handle exists or after the form is gone.
        If IsDisposed OrElse Not IsHandleCreated Then Return
        BeginInvoke(New MethodInvoker(Sub()
                                          ' The flag is read when the posted callback runs, not
                                          ' when the event fires, so the deferred clear in
                                          ' btnScpUpdate_Click can still suppress it.
                                          If Not _scpOwnUpdate Then ShowScpStatusAsync()
                                      End Sub))
    End Sub

    ''' <summary>
    ''' Applies a Replay open: configures the decoder for a paced log replay instead
    ''' of a live radio session.
    ''' </summary>
    Friend Sub ReplayConfigure(ByVal afcEnabled As Boolean, ByVal frequencyHz As Double,
                               ByVal bandwidthHz As Double, ByVal gainChoice As String,
                               ByVal minWpm As Integer, ByVal maxWpm As Integer,
                               ByVal sampleRate As Integer, Optional ByVal source As String = "Replay")
        _afcEnabled = afcEnabled
        _cachedFrequency = frequencyHz
        _afcHomeHz = frequencyHz
        ' Zero makes AFC capture a fresh home power at the new frequency.
        _afcHomeMag = 0.0
        _cachedBandwidth = bandwidthHz
        ApplyInputGainChoice(gainChoice)
        ' The minimum is clamped to the maximum, so 40 and 20 become 20 and 20.
        _filterMinWpm = Math.Min(minWpm, maxWpm)
        _filterMaxWpm = maxWpm
        ' Replay frames come through InjectRemotePcmAudio rather than a local capture.
        _isRemoteAudioMode = True
        InitTranscript()
        ResetSignalDetector()
        ' The session starts only after the transcript and detector are reset, so it opens on a
        ' clean state.
        _diagLog.StartSession(source, sampleRate, frequencyHz, bandwidthHz)
    End Sub

    ''' <summary>The feed path, run by the Replay form on its paced timer:
    ''' inject one pcm frame then run one decode tick.</summary>
    Friend Sub ReplayFeed(ByVal pcm16 As Byte(), ByVal sampleRate As Integer)
        InjectRemotePcmAudio(pcm16, sampleRate, 1)
        ' The tick handler is called directly with no sender, once per injected frame.
        _decodingTimer_Tick(Nothing, EventArgs.Empty)
    End Sub

    Friend Function ReplayDecodedText() As String
        Return decodedBuffer.ToString()
    End Function

    Friend Function ReplayLogPath() As String
        Return _diagLog.CurrentLogFilePath
    End Function

    ''' <summary>Wrap up: run a last decode tick, then end the diagnostic session.</summary>
    Friend Sub ReplayEnd()
        _decodingTimer_Tick(Nothing, EventArgs.Empty)
        _diagLog.EndSession()
    End Sub

    ''' <summary>Combo-box entry pairing an audio device with its loopback flag
    ''' and display name.</summary>
    Private Class DeviceInfo
        Public Property Device As MMDevice
        Public Property IsLoopback As Boolean
        Public Property DisplayName As String

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

    ''' <summary>Transient per-window readout for the detector diagnostic caption.</summary>
    Private NotInheritable Class MarkInfo
        Public Level As Double
        Public BodyLevel As Double = 0
        Public OffsetHz As Double = Double.NaN
        Public OffBand As Double = -1
        Public CenterHz As Double = 0
    End Class

    ''' <summary>
    ''' A mark or space length for the fit scatter and diagnostic plots.
    ''' LengthUs carries a mark's on-time or a space's off-time alike.
    ''' </summary>
    Friend Structure FitElement
        Public ReadOnly IsMark As Boolean
        Public ReadOnly LengthUs As Double

        Public Sub New(ByVal markValue As Boolean, ByVal lengthValue As Double)
            Me.IsMark = markValue
            Me.LengthUs = lengthValue
        End Sub
    End Structure

    ''' <summary>
    ''' Refreshes the SCP status line and tooltips.  The descriptions are gathered off
    ''' the UI thread.
    ''' </summary>
    Private Async Sub ShowScpStatusAsync(Optional ByVal resultMessage As String = "", Optional ByVal failed As Boolean = False)
        Dim desc, shortDesc As String
        Try
            Dim descriptions = Await Task.Run(Function()
                                                  Return (ClassMasterScpList.DescribeActive(),
                                                          ClassMasterScpList.DescribeActiveShort())
                                              End Function)
            desc = descriptions.Item1
            shortDesc = descriptions.Item2
        Catch ex As Exception
            desc = "Callsign list unavailable: " & ex.Message
            shortDesc = desc
        End Try
        ' The form may have closed while the descriptions were being gathered.
        If IsDisposed Then Exit Sub
        lblScpStatus.Text = If(String.IsNullOrEmpty(resultMessage), shortDesc, resultMessage)
        lblScpStatus.ForeColor = If(failed, Color.Firebrick, ClassRemoteControlV2Theme.EngravedLight)
        ' The row is only re-laid out while the settings area is expanded.
        If Not _settingsCollapsed Then PlaceScpRow(EdgeMargin, ClientSize.Width - EdgeMargin, lblScpStatus.Top)
        ' Created on first use; FormClosed disposes it.
        If _settingsToolTip Is Nothing Then _settingsToolTip = New ToolTip()
        Dim statusTip = "Super Check Partial database that colours known calls orange: the full SCP.DB (MASTER.SCP while it is missing)." & Environment.NewLine & desc
        If Not String.IsNullOrEmpty(resultMessage) Then statusTip &= Environment.NewLine & resultMessage
        _settingsToolTip.SetToolTip(lblScpStatus, statusTip)
        _settingsToolTip.SetToolTip(btnScpUpdate, "Download the current full database (SCP.DB) from supercheckpartial.com." & Environment.NewLine & desc)
    End Sub

    Private Async Sub btnScpUpdate_Click(sender As Object, e As EventArgs)
        _scpOwnUpdate = True
        btnScpUpdate.Enabled = False
        lblScpStatus.ForeColor = ClassRemoteControlV2Theme.EngravedLight
        lblScpStatus.Text = "Downloading from supercheckpartial.com…"
        Dim outcome = Await ClassMasterScpList.DownloadUpdateAsync(Nothing, Nothing)
        ' The download can finish after the window has closed, so the controls are left alone
        ' then.
        If Not IsDisposed Then
            btnScpUpdate.Enabled = True
            ShowScpStatusAsync(outcome.Message, Not outcome.Success)
            ' Clearing the flag is posted rather than done here, so any list-change callback
            ' already queued by the download runs first, still sees the flag set, and does not
            ' start a second status refresh on top of the one above.
            BeginInvoke(New MethodInvoker(Sub() _scpOwnUpdate = False))
        End If
    End Sub

    Private Enum DecoderViewMode
        FullPanel = 0
        Spectrum = 1
        TextOnly = 2
    End Enum

    Friend Structure DetectorWindowProbe
        Public AudioUtc As DateTime
        Public CenterHz As Double
        Public BandPower As Double
        Public OffPowerRaw As Double
        Public NoiseEma As Double
        Public OffPowerEffective As Double
        Public Ratio As Double
        Public Metric As Double
        Public OnThreshold As Double
        Public OffThreshold As Double
        Public SignalOn As Boolean
        Public InputGain As Single
        Public InBandFloor As Double
    End Structure

    Private Structure NativePoint
        Public X As Integer
        Public Y As Integer
    End Structure

    Private Structure NativeScrollInfo
        Public cbSize As Integer
        Public fMask As Integer
        Public nMin As Integer
        Public nMax As Integer
        Public nPage As Integer
        Public nPos As Integer
        Public nTrackPos As Integer
    End Structure

End Class
End Namespace
