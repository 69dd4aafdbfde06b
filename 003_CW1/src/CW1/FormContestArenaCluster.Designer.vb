Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormContestArenaCluster
    Inherits ClassRemoteControlV2FormBase

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing Then
                ' The single-shot hand-back was created at runtime and is
                ' not held by `components` -- stop and dispose it here.
                _handBack?.Stop()
                _handBack?.Dispose()

                If components IsNot Nothing Then
                    components.Dispose()
                End If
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
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        TlpMain = New TableLayoutPanel()
        FlpFilters = New FlowLayoutPanel()
        ChkMaxAge = New ClassRemoteControlV2CheckBox()
        NumMaxAge = New NumericUpDown()
        LblMaxAgeUnit = New Label()
        LblVfo = New Label()
        ChkBandFilter = New ClassRemoteControlV2CheckBox()
        TlpFilter = New TableLayoutPanel()
        TxtFilterFreq = New TextBox()
        TxtFilterDXCall = New TextBox()
        TxtFilterSpotter = New TextBox()
        TxtFilterComment = New TextBox()
        LvSpots = New ListView()
        ColFreq = New ColumnHeader()
        ColDXCall = New ColumnHeader()
        ColSpotter = New ColumnHeader()
        ColComment = New ColumnHeader()
        ColTime = New ColumnHeader()
        ColQSY = New ColumnHeader()
        LblLog = New Label()
        TxtLog = New TextBox()
        FilterTimer = New Timer(components)
        TlpMain.SuspendLayout()
        FlpFilters.SuspendLayout()
        CType(NumMaxAge, ComponentModel.ISupportInitialize).BeginInit()
        TlpFilter.SuspendLayout()
        SuspendLayout()
        ' 
        ' TlpMain
        ' 
        TlpMain.ColumnCount = 1
        TlpMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TlpMain.Controls.Add(FlpFilters, 0, 0)
        TlpMain.Controls.Add(TlpFilter, 0, 1)
        TlpMain.Controls.Add(LvSpots, 0, 2)
        TlpMain.Controls.Add(LblLog, 0, 3)
        TlpMain.Controls.Add(TxtLog, 0, 4)
        TlpMain.Dock = DockStyle.Fill
        TlpMain.Location = New Point(3, 46)
        TlpMain.Name = "TlpMain"
        TlpMain.RowCount = 5
        TlpMain.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        TlpMain.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        TlpMain.RowStyles.Add(New RowStyle(SizeType.Percent, 72F))
        TlpMain.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        TlpMain.RowStyles.Add(New RowStyle(SizeType.Percent, 28F))
        TlpMain.Size = New Size(754, 471)
        TlpMain.TabIndex = 0
        ' 
        ' FlpFilters
        ' 
        FlpFilters.AutoSize = True
        FlpFilters.Controls.Add(ChkMaxAge)
        FlpFilters.Controls.Add(NumMaxAge)
        FlpFilters.Controls.Add(LblMaxAgeUnit)
        FlpFilters.Controls.Add(LblVfo)
        FlpFilters.Controls.Add(ChkBandFilter)
        FlpFilters.Dock = DockStyle.Fill
        FlpFilters.Margin = New Padding(3, 1, 3, 1)
        FlpFilters.Name = "FlpFilters"
        FlpFilters.Size = New Size(748, 29)
        FlpFilters.TabIndex = 0
        FlpFilters.WrapContents = False
        ' 
        ' ChkMaxAge
        ' 
        ChkMaxAge.Anchor = AnchorStyles.Left
        ChkMaxAge.AutoSize = True
        ChkMaxAge.Location = New Point(3, 5)
        ChkMaxAge.Margin = New Padding(3)
        ChkMaxAge.Name = "ChkMaxAge"
        ChkMaxAge.Size = New Size(104, 19)
        ChkMaxAge.TabIndex = 0
        ChkMaxAge.Text = "Only spots last"
        ' 
        ' NumMaxAge
        ' 
        NumMaxAge.Anchor = AnchorStyles.Left
        NumMaxAge.Enabled = False
        NumMaxAge.Location = New Point(113, 3)
        NumMaxAge.Margin = New Padding(3)
        NumMaxAge.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        NumMaxAge.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        NumMaxAge.Name = "NumMaxAge"
        NumMaxAge.Size = New Size(55, 23)
        NumMaxAge.TabIndex = 1
        NumMaxAge.Value = New Decimal(New Integer() {15, 0, 0, 0})
        ' 
        ' LblMaxAgeUnit
        ' 
        LblMaxAgeUnit.Anchor = AnchorStyles.Left
        LblMaxAgeUnit.AutoSize = True
        LblMaxAgeUnit.Location = New Point(174, 7)
        LblMaxAgeUnit.Margin = New Padding(3)
        LblMaxAgeUnit.Name = "LblMaxAgeUnit"
        LblMaxAgeUnit.Size = New Size(50, 15)
        LblMaxAgeUnit.TabIndex = 2
        LblMaxAgeUnit.Text = "minutes"
        ' 
        ' LblVfo
        ' 
        LblVfo.Anchor = AnchorStyles.Left
        LblVfo.AutoSize = True
        LblVfo.Font = New Font("Segoe UI", 9F, FontStyle.Regular)
        LblVfo.ForeColor = Color.FromArgb(CByte(110), CByte(110), CByte(118))
        LblVfo.Location = New Point(243, 7)
        LblVfo.Margin = New Padding(16, 3, 10, 3)
        LblVfo.Name = "LblVfo"
        LblVfo.Size = New Size(42, 15)
        LblVfo.TabIndex = 3
        LblVfo.Text = "VFO: —"
        ' 
        ' ChkBandFilter
        ' 
        ChkBandFilter.Anchor = AnchorStyles.Left
        ChkBandFilter.AutoSize = True
        ChkBandFilter.Location = New Point(298, 5)
        ChkBandFilter.Margin = New Padding(3, 4, 10, 3)
        ChkBandFilter.Name = "ChkBandFilter"
        ChkBandFilter.Size = New Size(81, 19)
        ChkBandFilter.TabIndex = 4
        ChkBandFilter.Text = "Band filter"
        ' 
        ' TlpFilter
        ' 
        TlpFilter.AutoSize = True
        TlpFilter.ColumnCount = 6
        TlpFilter.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 15F))
        TlpFilter.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        TlpFilter.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        TlpFilter.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30F))
        TlpFilter.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 8F))
        TlpFilter.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 7F))
        TlpFilter.Controls.Add(TxtFilterFreq, 0, 0)
        TlpFilter.Controls.Add(TxtFilterDXCall, 1, 0)
        TlpFilter.Controls.Add(TxtFilterSpotter, 2, 0)
        TlpFilter.Controls.Add(TxtFilterComment, 3, 0)
        TlpFilter.Dock = DockStyle.Fill
        TlpFilter.Name = "TlpFilter"
        TlpFilter.RowCount = 1
        TlpFilter.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        TlpFilter.Size = New Size(748, 25)
        TlpFilter.TabIndex = 1
        ' 
        ' TxtFilterFreq
        ' 
        TxtFilterFreq.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        TxtFilterFreq.Margin = New Padding(1)
        TxtFilterFreq.Name = "TxtFilterFreq"
        SetPlaceholderText(TxtFilterFreq, "Filter Freq...")
        TxtFilterFreq.Size = New Size(110, 23)
        TxtFilterFreq.TabIndex = 0
        ' 
        ' TxtFilterDXCall
        ' 
        TxtFilterDXCall.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        TxtFilterDXCall.Margin = New Padding(1)
        TxtFilterDXCall.Name = "TxtFilterDXCall"
        SetPlaceholderText(TxtFilterDXCall, "Filter DX Call...")
        TxtFilterDXCall.Size = New Size(147, 23)
        TxtFilterDXCall.TabIndex = 1
        ' 
        ' TxtFilterSpotter
        ' 
        TxtFilterSpotter.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        TxtFilterSpotter.Margin = New Padding(1)
        TxtFilterSpotter.Name = "TxtFilterSpotter"
        SetPlaceholderText(TxtFilterSpotter, "Filter Spotter...")
        TxtFilterSpotter.Size = New Size(147, 23)
        TxtFilterSpotter.TabIndex = 2
        ' 
        ' TxtFilterComment
        ' 
        TxtFilterComment.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        TxtFilterComment.Margin = New Padding(1)
        TxtFilterComment.Name = "TxtFilterComment"
        SetPlaceholderText(TxtFilterComment, "Filter Comment...")
        TxtFilterComment.Size = New Size(222, 23)
        TxtFilterComment.TabIndex = 3
        ' 
        ' LvSpots
        ' 
        LvSpots.Columns.AddRange(New ColumnHeader() {ColFreq, ColDXCall, ColSpotter, ColComment, ColTime, ColQSY})
        LvSpots.Dock = DockStyle.Fill
        LvSpots.FullRowSelect = True
        LvSpots.GridLines = True
        LvSpots.Location = New Point(3, 59)
        LvSpots.Margin = New Padding(3)
        LvSpots.MultiSelect = False
        LvSpots.Name = "LvSpots"
        LvSpots.Size = New Size(748, 285)
        LvSpots.TabIndex = 2
        LvSpots.UseCompatibleStateImageBehavior = False
        LvSpots.View = View.Details
        ' 
        ' ColFreq
        ' 
        ColFreq.Text = "Freq (kHz)"
        ColFreq.Width = 100
        ' 
        ' ColDXCall
        ' 
        ColDXCall.Text = "DX Call"
        ColDXCall.Width = 120
        ' 
        ' ColSpotter
        ' 
        ColSpotter.Text = "Spotter"
        ColSpotter.Width = 120
        ' 
        ' ColComment
        ' 
        ColComment.Text = "Comment"
        ColComment.Width = 240
        ' 
        ' ColTime
        ' 
        ColTime.Text = "Time"
        ColTime.Width = 60
        ' 
        ' ColQSY
        ' 
        ColQSY.Text = "QSY"
        ColQSY.Width = 50
        ' 
        ' LblLog
        ' 
        LblLog.AutoSize = True
        LblLog.Font = New Font("Segoe UI", 8.25F, FontStyle.Bold)
        LblLog.ForeColor = Color.FromArgb(CByte(110), CByte(110), CByte(118))
        LblLog.Location = New Point(3, 350)
        LblLog.Margin = New Padding(3, 3, 3, 1)
        LblLog.Name = "LblLog"
        LblLog.Size = New Size(72, 13)
        LblLog.TabIndex = 3
        LblLog.Text = "Cluster Log:"
        ' 
        ' TxtLog
        ' 
        TxtLog.BackColor = Color.Black
        TxtLog.Dock = DockStyle.Fill
        TxtLog.Font = New Font("Consolas", 9F, FontStyle.Regular, GraphicsUnit.Point)
        TxtLog.ForeColor = Color.Lime
        TxtLog.Location = New Point(3, 367)
        TxtLog.Margin = New Padding(3)
        TxtLog.Multiline = True
        TxtLog.Name = "TxtLog"
        TxtLog.ReadOnly = True
        TxtLog.ScrollBars = ScrollBars.Vertical
        TxtLog.Size = New Size(748, 101)
        TxtLog.TabIndex = 4
        TxtLog.TabStop = False
        TxtLog.WordWrap = False
        ' 
        ' FilterTimer
        ' 
        FilterTimer.Interval = 300
        ' 
        ' FormContestArenaCluster
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        ClientSize = New Size(760, 520)
        Controls.Add(TlpMain)
        DoubleBuffered = True
        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = False
        MinimizeBox = False
        MinimumSize = New Size(520, 300)
        Name = "FormContestArenaCluster"
        Padding = New Padding(3, 46, 3, 3)
        ShowInTaskbar = True
        StartPosition = FormStartPosition.Manual
        Text = "CW DX ARENA — CLUSTER"
        TlpMain.ResumeLayout(False)
        TlpMain.PerformLayout()
        FlpFilters.ResumeLayout(False)
        FlpFilters.PerformLayout()
        CType(NumMaxAge, ComponentModel.ISupportInitialize).EndInit()
        TlpFilter.ResumeLayout(False)
        TlpFilter.PerformLayout()
        ResumeLayout(False)
    End Sub
    Friend WithEvents TlpMain As TableLayoutPanel
    Friend WithEvents FlpFilters As FlowLayoutPanel
    Friend WithEvents ChkMaxAge As ClassRemoteControlV2CheckBox
    Friend WithEvents NumMaxAge As NumericUpDown
    Friend WithEvents LblMaxAgeUnit As Label
    Friend WithEvents LblVfo As Label
    Friend WithEvents ChkBandFilter As ClassRemoteControlV2CheckBox
    Friend WithEvents TlpFilter As TableLayoutPanel
    Friend WithEvents TxtFilterFreq As TextBox
    Friend WithEvents TxtFilterDXCall As TextBox
    Friend WithEvents TxtFilterSpotter As TextBox
    Friend WithEvents TxtFilterComment As TextBox
    Friend WithEvents LvSpots As ListView
    Friend WithEvents ColFreq As ColumnHeader
    Friend WithEvents ColDXCall As ColumnHeader
    Friend WithEvents ColSpotter As ColumnHeader
    Friend WithEvents ColComment As ColumnHeader
    Friend WithEvents ColTime As ColumnHeader
    Friend WithEvents ColQSY As ColumnHeader
    Friend WithEvents LblLog As Label
    Friend WithEvents TxtLog As TextBox
    Friend WithEvents FilterTimer As Timer
End Class
End Namespace
