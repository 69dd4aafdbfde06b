Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormRhcStatus
    Inherits ClassRemoteControlV2FormBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PnlState = New System.Windows.Forms.Panel()
        Me.LblTitle = New System.Windows.Forms.Label()
        Me.LblStatus = New System.Windows.Forms.Label()
        Me.LblAvailability = New System.Windows.Forms.Label()
        Me.LblExplanation = New System.Windows.Forms.Label()
        Me.LblContext = New System.Windows.Forms.Label()
        Me.BtnRenew = New ClassRemoteControlV2RigButton()
        Me.BtnClose = New ClassRemoteControlV2RigButton()
        Me.SuspendLayout()
        '
        'PnlState
        '
        Me.PnlState.Location = New System.Drawing.Point(24, 94)
        Me.PnlState.Name = "PnlState"
        Me.PnlState.Size = New System.Drawing.Size(8, 118)
        Me.PnlState.TabIndex = 0
        '
        'LblTitle
        '
        Me.LblTitle.AutoSize = True
        Me.LblTitle.Font = New System.Drawing.Font("Segoe UI", 17.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblTitle.Location = New System.Drawing.Point(24, 46)
        Me.LblTitle.Name = "LblTitle"
        Me.LblTitle.Size = New System.Drawing.Size(190, 24)
        Me.LblTitle.TabIndex = 1
        Me.LblTitle.Text = "Remote Host Connect"
        '
        'LblStatus
        '
        Me.LblStatus.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblStatus.Location = New System.Drawing.Point(48, 92)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(484, 44)
        Me.LblStatus.TabIndex = 2
        Me.LblStatus.Text = "Remote Host Connect status"
        '
        'LblAvailability
        '
        Me.LblAvailability.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblAvailability.Location = New System.Drawing.Point(48, 142)
        Me.LblAvailability.Name = "LblAvailability"
        Me.LblAvailability.Size = New System.Drawing.Size(484, 26)
        Me.LblAvailability.TabIndex = 3
        Me.LblAvailability.Text = "Hosting availability"
        '
        'LblExplanation
        '
        Me.LblExplanation.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblExplanation.Location = New System.Drawing.Point(48, 173)
        Me.LblExplanation.Name = "LblExplanation"
        Me.LblExplanation.Size = New System.Drawing.Size(484, 62)
        Me.LblExplanation.TabIndex = 4
        Me.LblExplanation.Text = "Remote Host Connect keeps a host station reachable through the managed online serv" & 
    "ice."
        '
        'LblContext
        '
        Me.LblContext.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblContext.Location = New System.Drawing.Point(24, 246)
        Me.LblContext.Name = "LblContext"
        Me.LblContext.Size = New System.Drawing.Size(508, 52)
        Me.LblContext.TabIndex = 5
        Me.LblContext.Text = "Context"
        Me.LblContext.Visible = False
        '
        'BtnRenew
        '
        Me.BtnRenew.Caption = "Renew now"
        Me.BtnRenew.Location = New System.Drawing.Point(316, 308)
        Me.BtnRenew.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnRenew.Name = "BtnRenew"
        Me.BtnRenew.Size = New System.Drawing.Size(104, 36)
        Me.BtnRenew.TabIndex = 6
        '
        'BtnClose
        '
        Me.BtnClose.Caption = "Close"
        Me.BtnClose.Location = New System.Drawing.Point(436, 308)
        Me.BtnClose.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(96, 36)
        Me.BtnClose.TabIndex = 7
        '
        'FormRhcStatus
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(560, 366)
        Me.Controls.Add(Me.BtnClose)
        Me.Controls.Add(Me.BtnRenew)
        Me.Controls.Add(Me.LblContext)
        Me.Controls.Add(Me.LblExplanation)
        Me.Controls.Add(Me.LblAvailability)
        Me.Controls.Add(Me.LblStatus)
        Me.Controls.Add(Me.LblTitle)
        Me.Controls.Add(Me.PnlState)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormRhcStatus"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Remote Host Connect"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents PnlState As System.Windows.Forms.Panel
    Friend WithEvents LblTitle As System.Windows.Forms.Label
    Friend WithEvents LblStatus As System.Windows.Forms.Label
    Friend WithEvents LblAvailability As System.Windows.Forms.Label
    Friend WithEvents LblExplanation As System.Windows.Forms.Label
    Friend WithEvents LblContext As System.Windows.Forms.Label
    Friend WithEvents BtnRenew As ClassRemoteControlV2RigButton
    Friend WithEvents BtnClose As ClassRemoteControlV2RigButton
End Class
End Namespace
