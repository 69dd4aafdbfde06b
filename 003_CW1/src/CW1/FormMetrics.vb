Namespace CW1
''' <summary>
''' The metrics of the keying, opened from the decoder window: for each measurement (dots,
''' dashes, element, character and word gaps) its count, mean length and spread. A free window
''' that can be kept on top with its title-bar toggle, remembered for the next one.
''' </summary>
Public Class FormMetrics
    Inherits ClassRemoteControlV2FormBase

    Friend ReadOnly TxtMetrics As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill,
                                                   .Font = New Font(FontFamily.GenericMonospace, 10.0F)}
    Private ReadOnly _chromeBar As ClassRemoteControlV2ChromeBar

    Public Sub New()
        Text = "Metrics"
        ClientSize = New Size(460, 300)
        Padding = New Padding(3, 46, 3, 3)
        BackColor = ClassRemoteControlV2Theme.Surface
        TxtMetrics.BackColor = ClassRemoteControlV2Theme.ReadoutWell
        TxtMetrics.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        TxtMetrics.Text = "No keying measured yet."
        Controls.Add(TxtMetrics)
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "METRICS", .ShowActionButton = True}
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
        AddHandler _chromeBar.ActionButtonClicked, AddressOf ToggleKeepOnTop
        AddHandler Load, Sub()
                             ClassWindowStateManager.RestoreWindowState(Me)
                             TopMost = ClassGeneralSettingsStore.MetricsOnTop
                             _chromeBar.ShowKeepOnTopState(TopMost)
                         End Sub
        AddHandler FormClosing, Sub() ClassWindowStateManager.SaveWindowState(Me)
    End Sub

    ''' <summary>Shows the measurements of the keyed timings.</summary>
    Friend Sub ShowTimings(timings As List(Of ClassTiming))
        Dim decoded = String.Concat(If(timings, New List(Of ClassTiming)).Where(Function(t) t.TimingType = TimingType.Pause).Select(Function(t) t.DecodedSign))
        Dim marks = decoded.Where(Function(c) Not Char.IsWhiteSpace(c)).Count()
        Dim measured = ClassTxQuality.Measure(decoded, Enumerable.Range(0, marks), timings)
        If Not measured.TimingAvailable Then
            TxtMetrics.Text = "No keying measured yet."
            Return
        End If
        TxtMetrics.Text = String.Join(Environment.NewLine, measured.Statistics.Select(
            Function(s) $"{s.Name,-22}{s.SampleCount,5}  {s.MeanMicroseconds / 1000.0,8:0.0} ms  ± {s.RelativeDeviation * 100.0:0}%"))
    End Sub

    ''' <summary>Toggles keep-on-top, shows it on the title bar and remembers it.</summary>
    Friend Sub ToggleKeepOnTop()
        TopMost = Not TopMost
        _chromeBar?.ShowKeepOnTopState(TopMost)
        ClassGeneralSettingsStore.MetricsOnTop = TopMost
    End Sub

End Class
End Namespace
