Imports System.ComponentModel

Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormTxImportAttempt
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents DgvAttempts As DataGridView
    Friend WithEvents BtnOpenFile As ClassRemoteControlV2RigButton
    Friend WithEvents LblStatus As Label
    Friend WithEvents BtnCancel As ClassRemoteControlV2RigButton
    Friend WithEvents BtnImport As ClassRemoteControlV2RigButton

    Private Sub InitializeComponent()
        DgvAttempts = New DataGridView()
        BtnOpenFile = New ClassRemoteControlV2RigButton()
        LblStatus = New Label()
        BtnCancel = New ClassRemoteControlV2RigButton()
        BtnImport = New ClassRemoteControlV2RigButton()
        CType(DgvAttempts, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' DgvAttempts
        ' 
        DgvAttempts.AllowUserToAddRows = False
        DgvAttempts.AllowUserToDeleteRows = False
        DgvAttempts.AllowUserToResizeRows = False
        DgvAttempts.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        DgvAttempts.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DgvAttempts.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvAttempts.Font = New Font("Segoe UI", 10F)
        DgvAttempts.Location = New Point(8, 52)
        DgvAttempts.MultiSelect = False
        DgvAttempts.Name = "DgvAttempts"
        DgvAttempts.ReadOnly = True
        DgvAttempts.RowHeadersVisible = False
        DgvAttempts.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DgvAttempts.Size = New Size(884, 412)
        DgvAttempts.TabIndex = 0
        DgvAttempts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColDate", .HeaderText = "Date", .FillWeight = 90})
        DgvAttempts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColTime", .HeaderText = "Time", .FillWeight = 70})
        DgvAttempts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColCallsign", .HeaderText = "Callsign", .FillWeight = 85})
        DgvAttempts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColAttempt", .HeaderText = "Att.", .FillWeight = 40})
        DgvAttempts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColCategory", .HeaderText = "Category", .FillWeight = 75})
        DgvAttempts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColRules", .HeaderText = "Rules", .FillWeight = 80})
        DgvAttempts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColResult", .HeaderText = "Result", .FillWeight = 85})
        DgvAttempts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColErrors", .HeaderText = "Errors", .FillWeight = 50})
        DgvAttempts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColWpm", .HeaderText = "WPM", .FillWeight = 45})
        DgvAttempts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ColComment", .HeaderText = "Comment", .FillWeight = 170})
        ' 
        ' BtnOpenFile
        ' 
        BtnOpenFile.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        BtnOpenFile.Location = New Point(8, 476)
        BtnOpenFile.Name = "BtnOpenFile"
        BtnOpenFile.Size = New Size(118, 36)
        BtnOpenFile.TabIndex = 1
        BtnOpenFile.Caption = "Open File..."
        ' 
        ' LblStatus
        ' 
        LblStatus.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        LblStatus.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblStatus.Location = New Point(134, 483)
        LblStatus.Name = "LblStatus"
        LblStatus.Size = New Size(574, 22)
        LblStatus.TabIndex = 2
        LblStatus.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' BtnCancel
        ' 
        BtnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        BtnCancel.Location = New Point(716, 476)
        BtnCancel.Name = "BtnCancel"
        BtnCancel.Size = New Size(80, 36)
        BtnCancel.TabIndex = 3
        BtnCancel.Caption = "Cancel"
        ' 
        ' BtnImport
        ' 
        BtnImport.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        BtnImport.Enabled = False
        BtnImport.Location = New Point(804, 476)
        BtnImport.Name = "BtnImport"
        BtnImport.Size = New Size(88, 36)
        BtnImport.TabIndex = 4
        BtnImport.Caption = "Import"
        ' 
        ' FormTxImportAttempt
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(900, 520)
        Controls.Add(DgvAttempts)
        Controls.Add(BtnOpenFile)
        Controls.Add(LblStatus)
        Controls.Add(BtnCancel)
        Controls.Add(BtnImport)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        KeyPreview = True
        MaximizeBox = False
        Name = "FormTxImportAttempt"
        Padding = New Padding(3, 46, 3, 3)
        StartPosition = FormStartPosition.CenterParent
        Text = "Saved TX attempts"
        CType(DgvAttempts, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

End Class
End Namespace
