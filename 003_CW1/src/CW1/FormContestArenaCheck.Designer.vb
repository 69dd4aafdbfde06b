Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormContestArenaCheck
    Inherits ClassRemoteControlV2FormBase

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _handBack?.Stop()
            _handBack?.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents CheckView As ClassArenaCheckPartialView

    Private Sub InitializeComponent()
        Me.CheckView = New CW1.ClassArenaCheckPartialView() With {
            .Dock = DockStyle.Fill
        }
        Me.SuspendLayout()
        '
        'FormContestArenaCheck
        '
        Me.AutoScaleDimensions = New SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(760, 230)
        Me.MinimumSize = New Size(420, 120)
        Me.Padding = New Padding(3, 46, 3, 3)
        Me.Controls.Add(Me.CheckView)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Color.FromArgb(28, 31, 38)
        Me.DoubleBuffered = True
        Me.Name = "FormContestArenaCheck"
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = True
        Me.StartPosition = FormStartPosition.Manual
        Me.Text = "CW DX ARENA — CHECK PARTIAL"
        Me.ResumeLayout(False)
    End Sub

End Class
End Namespace
