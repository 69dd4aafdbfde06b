Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormRemoteConnectUrlAdvanced
    Inherits ClassRemoteControlV2FormBase

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblPrompt = New System.Windows.Forms.Label()
        Me.lblUrlCap = New System.Windows.Forms.Label()
        Me.txtUrl = New System.Windows.Forms.TextBox()
        Me.cbUsePost = New CW1.ClassRemoteControlV2CheckBox()
        Me.lblBodyCap = New System.Windows.Forms.Label()
        Me.txtBody = New System.Windows.Forms.TextBox()
        Me.lblHint = New System.Windows.Forms.Label()
        Me.btnOk = New CW1.ClassRemoteControlV2RigButton()
        Me.btnCancel = New CW1.ClassRemoteControlV2RigButton()
        Me.SuspendLayout()
        '
        'lblPrompt
        '
        Me.lblPrompt.AutoSize = True
        Me.lblPrompt.BackColor = System.Drawing.Color.Transparent
        Me.lblPrompt.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblPrompt.ForeColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(226, Byte), Integer), CType(CType(232, Byte), Integer))
        Me.lblPrompt.Location = New System.Drawing.Point(16, 56)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(96, 19)
        Me.lblPrompt.TabIndex = 0
        Me.lblPrompt.Text = "Request details"
        '
        'lblUrlCap
        '
        Me.lblUrlCap.AutoSize = True
        Me.lblUrlCap.BackColor = System.Drawing.Color.Transparent
        Me.lblUrlCap.Font = New System.Drawing.Font("Segoe UI Semibold", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.lblUrlCap.ForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        Me.lblUrlCap.Location = New System.Drawing.Point(16, 86)
        Me.lblUrlCap.Name = "lblUrlCap"
        Me.lblUrlCap.Size = New System.Drawing.Size(26, 14)
        Me.lblUrlCap.TabIndex = 1
        Me.lblUrlCap.Text = "URL"
        '
        'txtUrl
        '
        Me.txtUrl.BackColor = System.Drawing.Color.FromArgb(CType(CType(10, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(18, Byte), Integer))
        Me.txtUrl.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtUrl.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.txtUrl.Font = New System.Drawing.Font("Consolas", 11.0!, System.Drawing.FontStyle.Bold)
        Me.txtUrl.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(178, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.txtUrl.HideSelection = True
        Me.txtUrl.Location = New System.Drawing.Point(16, 111)
        Me.txtUrl.MaxLength = 32767
        Me.txtUrl.Name = "txtUrl"
        Me.txtUrl.Size = New System.Drawing.Size(580, 25)
        Me.txtUrl.TabIndex = 2
        Me.txtUrl.Text = ""
        Me.txtUrl.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'cbUsePost
        '
        Me.cbUsePost.BackColor = System.Drawing.Color.Transparent
        Me.cbUsePost.ForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        Me.cbUsePost.Location = New System.Drawing.Point(14, 152)
        Me.cbUsePost.Margin = New System.Windows.Forms.Padding(0)
        Me.cbUsePost.Name = "cbUsePost"
        Me.cbUsePost.Size = New System.Drawing.Size(320, 30)
        Me.cbUsePost.TabIndex = 3
        Me.cbUsePost.Text = "Use POST with a JSON body"
        '
        'lblBodyCap
        '
        Me.lblBodyCap.AutoSize = True
        Me.lblBodyCap.BackColor = System.Drawing.Color.Transparent
        Me.lblBodyCap.Font = New System.Drawing.Font("Segoe UI Semibold", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.lblBodyCap.ForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        Me.lblBodyCap.Location = New System.Drawing.Point(16, 188)
        Me.lblBodyCap.Name = "lblBodyCap"
        Me.lblBodyCap.Size = New System.Drawing.Size(120, 14)
        Me.lblBodyCap.TabIndex = 4
        Me.lblBodyCap.Text = "Request body (JSON)"
        '
        'txtBody
        '
        Me.txtBody.BackColor = System.Drawing.Color.FromArgb(CType(CType(10, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(18, Byte), Integer))
        Me.txtBody.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBody.Font = New System.Drawing.Font("Consolas", 11.0!, System.Drawing.FontStyle.Bold)
        Me.txtBody.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(178, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.txtBody.Location = New System.Drawing.Point(16, 208)
        Me.txtBody.Multiline = True
        Me.txtBody.Name = "txtBody"
        Me.txtBody.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtBody.Size = New System.Drawing.Size(580, 108)
        Me.txtBody.TabIndex = 5
        Me.txtBody.Text = ""
        '
        'lblHint
        '
        Me.lblHint.AutoSize = True
        Me.lblHint.BackColor = System.Drawing.Color.Transparent
        Me.lblHint.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblHint.ForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        Me.lblHint.Location = New System.Drawing.Point(16, 322)
        Me.lblHint.Name = "lblHint"
        Me.lblHint.Size = New System.Drawing.Size(400, 17)
        Me.lblHint.TabIndex = 6
        Me.lblHint.Text = "For POST, the body is sent with Content-Type: application/json."
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(512, 366)
        Me.btnOk.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(84, 36)
        Me.btnOk.TabIndex = 7
        Me.btnOk.Caption = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(416, 366)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 36)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Caption = "Cancel"
        '
        'FormRemoteConnectUrlAdvanced
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(612, 418)
        Me.Controls.Add(Me.lblPrompt)
        Me.Controls.Add(Me.lblUrlCap)
        Me.Controls.Add(Me.txtUrl)
        Me.Controls.Add(Me.cbUsePost)
        Me.Controls.Add(Me.lblBodyCap)
        Me.Controls.Add(Me.txtBody)
        Me.Controls.Add(Me.lblHint)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.DoubleBuffered = True
        Me.MaximizeBox = False
        Me.Name = "FormRemoteConnectUrlAdvanced"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.Text = "Request details"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblPrompt As System.Windows.Forms.Label
    Friend WithEvents lblUrlCap As System.Windows.Forms.Label
    Friend WithEvents txtUrl As System.Windows.Forms.TextBox
    Friend WithEvents cbUsePost As CW1.ClassRemoteControlV2CheckBox
    Friend WithEvents lblBodyCap As System.Windows.Forms.Label
    Friend WithEvents txtBody As System.Windows.Forms.TextBox
    Friend WithEvents lblHint As System.Windows.Forms.Label
    Friend WithEvents btnOk As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnCancel As CW1.ClassRemoteControlV2RigButton
End Class
End Namespace
