Namespace CW1
''' <summary>
''' The metrics of the keying, opened from the decoder window: for each measurement (dots,
''' dashes, element, character and word gaps) its count, mean length and spread. A free window
''' that can be kept on top with its title-bar toggle, remembered for the next one.
''' </summary>
Public Class FormMetrics
    Inherits ClassKeepOnTopWindowBase

    Friend ReadOnly TxtMetrics As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill,
                                                   .Font = New Font(FontFamily.GenericMonospace, 10.0F)}

    Public Sub New()
        MyBase.New("Metrics", New Size(460, 300), "METRICS")
        TxtMetrics.Text = "No keying measured yet."
        ShowContent(TxtMetrics)
    End Sub

    Protected Overrides Property KeepOnTopSetting As Boolean
        Get
            Return ClassGeneralSettingsStore.MetricsOnTop
        End Get
        Set(value As Boolean)
            ClassGeneralSettingsStore.MetricsOnTop = value
        End Set
    End Property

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

End Class
End Namespace
