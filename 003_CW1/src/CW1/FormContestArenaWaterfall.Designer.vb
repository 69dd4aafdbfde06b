Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormContestArenaWaterfall
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents PanelTools As Panel
    Friend WithEvents BtnZoom As ClassTrainerConsoleKeycapButton
    Friend WithEvents SegFreq As ClassRemoteControlV2SegmentDisplay
    Friend WithEvents LblView As Label
    Friend WithEvents Waterfall As ClassRemoteControlV2BandWaterfall

    Private Sub InitializeComponent()
        PanelTools = New Panel() With {.Dock = DockStyle.Top, .Height = 50, .Padding = New Padding(8, 4, 8, 4)}
        BtnZoom = New ClassTrainerConsoleKeycapButton() With {.Location = New Point(8, 10), .Size = New Size(82, 30), .Text = "ZOOM", .TabStop = False}
        SegFreq = New ClassRemoteControlV2SegmentDisplay() With {.Location = New Point(100, 4), .Size = New Size(180, 42), .DisplayText = "14.025.00", .TabStop = False}
        LblView = New Label() With {.Location = New Point(292, 17), .Size = New Size(400, 18), .Text = "14.000 – 14.060 MHz", .TextAlign = ContentAlignment.MiddleLeft}
        Waterfall = New ClassRemoteControlV2BandWaterfall() With {.Dock = DockStyle.Fill}
        PanelTools.Controls.AddRange(New Control() {BtnZoom, SegFreq, LblView})
        SuspendLayout()
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(900, 340)
        MinimumSize = New Size(420, 200)
        Padding = New Padding(3, 46, 3, 3)
        Controls.Add(Waterfall)
        Controls.Add(PanelTools)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(28, 31, 38)
        DoubleBuffered = True
        Name = "FormContestArenaWaterfall"
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = True
        StartPosition = FormStartPosition.Manual
        Text = "CW DX ARENA — WATERFALL"
        ResumeLayout(False)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If _timer IsNot Nothing Then
                _timer.Stop()
                _timer.Dispose()
                _timer = Nothing
            End If
            If _handBack IsNot Nothing Then
                _handBack.Stop()
                _handBack.Dispose()
                _handBack = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
