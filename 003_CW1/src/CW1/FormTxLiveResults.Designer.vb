Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTxLiveResults
    Inherits ClassRemoteControlV2FormBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LiveHeader = New CW1.ClassTxLiveResultsHeader
        Me.LiveGrid = New CW1.ClassTxLiveResultsGrid
        Me.LblEvents = New System.Windows.Forms.Label
        Me.PnlEvents = New System.Windows.Forms.Panel
        Me.LstEvents = New System.Windows.Forms.ListBox
        Me.PnlLegend = New System.Windows.Forms.Panel
        Me.PnlEvents.SuspendLayout()
        Me.SuspendLayout()
        '
        'LiveHeader
        '
        Me.LiveHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.LiveHeader.Location = New System.Drawing.Point(3, 46)
        Me.LiveHeader.Name = "LiveHeader"
        Me.LiveHeader.Size = New System.Drawing.Size(934, 132)
        Me.LiveHeader.TabIndex = 0
        '
        'LiveGrid
        '
        Me.LiveGrid.Dock = System.Windows.Forms.DockStyle.Top
        Me.LiveGrid.Location = New System.Drawing.Point(3, 178)
        Me.LiveGrid.Name = "LiveGrid"
        Me.LiveGrid.Size = New System.Drawing.Size(934, 292)
        Me.LiveGrid.TabIndex = 1
        '
        'LblEvents
        '
        Me.LblEvents.Dock = System.Windows.Forms.DockStyle.Top
        Me.LblEvents.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LblEvents.Location = New System.Drawing.Point(3, 470)
        Me.LblEvents.Name = "LblEvents"
        Me.LblEvents.Padding = New System.Windows.Forms.Padding(12, 6, 0, 0)
        Me.LblEvents.Size = New System.Drawing.Size(934, 26)
        Me.LblEvents.TabIndex = 2
        Me.LblEvents.Text = "Events"
        '
        'LstEvents
        '
        Me.LstEvents.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.LstEvents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstEvents.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.LstEvents.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.LstEvents.IntegralHeight = False
        Me.LstEvents.ItemHeight = 24
        Me.LstEvents.Location = New System.Drawing.Point(12, 0)
        Me.LstEvents.Name = "LstEvents"
        Me.LstEvents.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.LstEvents.Size = New System.Drawing.Size(910, 157)
        Me.LstEvents.TabIndex = 0
        '
        'PnlEvents
        '
        Me.PnlEvents.Controls.Add(Me.LstEvents)
        Me.PnlEvents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlEvents.Location = New System.Drawing.Point(3, 496)
        Me.PnlEvents.Name = "PnlEvents"
        Me.PnlEvents.Padding = New System.Windows.Forms.Padding(12, 0, 12, 4)
        Me.PnlEvents.Size = New System.Drawing.Size(934, 161)
        Me.PnlEvents.TabIndex = 3
        '
        'PnlLegend
        '
        Me.PnlLegend.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PnlLegend.Location = New System.Drawing.Point(3, 657)
        Me.PnlLegend.Name = "PnlLegend"
        Me.PnlLegend.Size = New System.Drawing.Size(934, 40)
        Me.PnlLegend.TabIndex = 4
        '
        'FormTxLiveResults
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(940, 700)
        Me.Controls.Add(Me.PnlEvents)
        Me.Controls.Add(Me.LblEvents)
        Me.Controls.Add(Me.LiveGrid)
        Me.Controls.Add(Me.LiveHeader)
        Me.Controls.Add(Me.PnlLegend)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.Name = "FormTxLiveResults"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Training"
        Me.PnlEvents.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LiveHeader As CW1.ClassTxLiveResultsHeader
    Friend WithEvents LiveGrid As CW1.ClassTxLiveResultsGrid
    Friend WithEvents LblEvents As System.Windows.Forms.Label
    Friend WithEvents PnlEvents As System.Windows.Forms.Panel
    Friend WithEvents LstEvents As System.Windows.Forms.ListBox
    Friend WithEvents PnlLegend As System.Windows.Forms.Panel

End Class
End Namespace
