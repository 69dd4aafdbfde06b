Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormListenLink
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
        Me.lblPrompt = New System.Windows.Forms.Label()
        Me.txtUrl = New System.Windows.Forms.TextBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnCopy = New CW1.ClassRemoteControlV2RigButton()
        Me.btnOpenBrowser = New CW1.ClassRemoteControlV2RigButton()
        Me.btnNewLink = New CW1.ClassRemoteControlV2RigButton()
        Me.btnClose = New CW1.ClassRemoteControlV2RigButton()
        Me.pnlQrCard = New System.Windows.Forms.Panel()
        Me.picQr = New System.Windows.Forms.PictureBox()
        Me.lblScan = New System.Windows.Forms.Label()
        Me.pnlQrCard.SuspendLayout()
        CType(Me.picQr, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblPrompt
        '
        Me.lblPrompt.AutoSize = True
        Me.lblPrompt.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblPrompt.Location = New System.Drawing.Point(20, 52)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(60, 19)
        Me.lblPrompt.TabIndex = 0
        Me.lblPrompt.Text = "Share this link — anyone who opens it can listen:"
        '
        'txtUrl
        '
        Me.txtUrl.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.txtUrl.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUrl.Font = New System.Drawing.Font("Consolas", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.txtUrl.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(178, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.txtUrl.Location = New System.Drawing.Point(20, 88)
        Me.txtUrl.Multiline = True
        Me.txtUrl.Name = "txtUrl"
        Me.txtUrl.ReadOnly = True
        Me.txtUrl.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txtUrl.Size = New System.Drawing.Size(360, 44)
        Me.txtUrl.TabIndex = 1
        Me.txtUrl.TabStop = False
        Me.txtUrl.WordWrap = True
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(130, Byte), Integer))
        Me.lblStatus.Location = New System.Drawing.Point(20, 148)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 19)
        Me.lblStatus.TabIndex = 2
        Me.lblStatus.Text = ""
        '
        'btnCopy
        '
        Me.btnCopy.Location = New System.Drawing.Point(20, 184)
        Me.btnCopy.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(86, 36)
        Me.btnCopy.TabIndex = 3
        Me.btnCopy.Caption = "Copy"
        '
        'btnOpenBrowser
        '
        Me.btnOpenBrowser.Location = New System.Drawing.Point(112, 184)
        Me.btnOpenBrowser.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnOpenBrowser.Name = "btnOpenBrowser"
        Me.btnOpenBrowser.Size = New System.Drawing.Size(150, 36)
        Me.btnOpenBrowser.TabIndex = 4
        Me.btnOpenBrowser.Caption = "Open in browser"
        '
        'btnNewLink
        '
        Me.btnNewLink.Location = New System.Drawing.Point(20, 308)
        Me.btnNewLink.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnNewLink.Name = "btnNewLink"
        Me.btnNewLink.Size = New System.Drawing.Size(96, 36)
        Me.btnNewLink.TabIndex = 5
        Me.btnNewLink.Caption = "New link"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(528, 308)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(80, 36)
        Me.btnClose.TabIndex = 6
        Me.btnClose.Caption = "Close"
        '
        'pnlQrCard
        '
        Me.pnlQrCard.BackColor = System.Drawing.Color.White
        Me.pnlQrCard.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlQrCard.Controls.Add(Me.picQr)
        Me.pnlQrCard.Location = New System.Drawing.Point(408, 58)
        Me.pnlQrCard.Name = "pnlQrCard"
        Me.pnlQrCard.Size = New System.Drawing.Size(200, 200)
        Me.pnlQrCard.TabIndex = 7
        '
        'picQr
        '
        Me.picQr.BackColor = System.Drawing.Color.White
        Me.picQr.Location = New System.Drawing.Point(8, 8)
        Me.picQr.Name = "picQr"
        Me.picQr.Size = New System.Drawing.Size(184, 184)
        Me.picQr.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picQr.TabIndex = 0
        Me.picQr.TabStop = False
        '
        'lblScan
        '
        Me.lblScan.AutoSize = False
        Me.lblScan.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblScan.ForeColor = System.Drawing.Color.FromArgb(CType(CType(110, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(118, Byte), Integer))
        Me.lblScan.Location = New System.Drawing.Point(398, 264)
        Me.lblScan.Name = "lblScan"
        Me.lblScan.Size = New System.Drawing.Size(220, 20)
        Me.lblScan.TabIndex = 8
        Me.lblScan.Text = "Scan with your phone to listen"
        Me.lblScan.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FormListenLink
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(628, 358)
        Me.Controls.Add(Me.lblPrompt)
        Me.Controls.Add(Me.txtUrl)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnCopy)
        Me.Controls.Add(Me.btnOpenBrowser)
        Me.Controls.Add(Me.btnNewLink)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.pnlQrCard)
        Me.Controls.Add(Me.lblScan)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.DoubleBuffered = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormListenLink"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Listen link"
        Me.pnlQrCard.ResumeLayout(False)
        CType(Me.picQr, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblPrompt As Label
    Friend WithEvents txtUrl As TextBox
    Friend WithEvents lblStatus As Label
    Friend WithEvents btnCopy As ClassRemoteControlV2RigButton
    Friend WithEvents btnOpenBrowser As ClassRemoteControlV2RigButton
    Friend WithEvents btnNewLink As ClassRemoteControlV2RigButton
    Friend WithEvents btnClose As ClassRemoteControlV2RigButton
    Friend WithEvents pnlQrCard As Panel
    Friend WithEvents picQr As PictureBox
    Friend WithEvents lblScan As Label
End Class
End Namespace
