Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormRemoteStationEdit
    Inherits ClassRemoteControlV2FormBase

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblStation = New System.Windows.Forms.Label()
        Me.lblSecret = New System.Windows.Forms.Label()
        Me.txtSecret = New System.Windows.Forms.TextBox()
        Me.cbShowSecret = New ClassRemoteControlV2CheckBox()
        Me.btnGenerate = New ClassRemoteControlV2RigButton()
        Me.btnDelete = New ClassRemoteControlV2RigButton()
        Me.btnCancel = New ClassRemoteControlV2RigButton()
        Me.btnOk = New ClassRemoteControlV2RigButton()
        Me.SuspendLayout()
        '
        'lblStation
        '
        Me.lblStation.AutoSize = True
        Me.lblStation.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblStation.Location = New System.Drawing.Point(16, 54)
        Me.lblStation.Name = "lblStation"
        Me.lblStation.Size = New System.Drawing.Size(60, 19)
        Me.lblStation.TabIndex = 0
        Me.lblStation.Text = "Station"
        '
        'lblSecret
        '
        Me.lblSecret.AutoSize = True
        Me.lblSecret.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblSecret.Location = New System.Drawing.Point(16, 88)
        Me.lblSecret.Name = "lblSecret"
        Me.lblSecret.Size = New System.Drawing.Size(50, 19)
        Me.lblSecret.TabIndex = 1
        Me.lblSecret.Text = "Secret"
        '
        'txtSecret
        '
        Me.txtSecret.Location = New System.Drawing.Point(16, 112)
        Me.txtSecret.MaxLength = 64
        Me.txtSecret.Name = "txtSecret"
        Me.txtSecret.Size = New System.Drawing.Size(300, 23)
        Me.txtSecret.TabIndex = 2
        Me.txtSecret.UseSystemPasswordChar = True
        '
        'cbShowSecret
        '
        Me.cbShowSecret.AutoSize = True
        Me.cbShowSecret.Location = New System.Drawing.Point(330, 114)
        Me.cbShowSecret.Name = "cbShowSecret"
        Me.cbShowSecret.Size = New System.Drawing.Size(60, 19)
        Me.cbShowSecret.TabIndex = 3
        Me.cbShowSecret.Text = "Show"
        '
        'btnGenerate
        '
        Me.btnGenerate.Location = New System.Drawing.Point(16, 156)
        Me.btnGenerate.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnGenerate.Name = "btnGenerate"
        Me.btnGenerate.Size = New System.Drawing.Size(130, 36)
        Me.btnGenerate.TabIndex = 4
        Me.btnGenerate.Caption = "Generate"
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(16, 222)
        Me.btnDelete.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(150, 36)
        Me.btnDelete.TabIndex = 5
        Me.btnDelete.Caption = "Delete station"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(244, 222)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(100, 36)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Caption = "Cancel"
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(352, 222)
        Me.btnOk.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(100, 36)
        Me.btnOk.TabIndex = 7
        Me.btnOk.Caption = "OK"
        '
        'FormRemoteStationEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(470, 278)
        Me.Controls.Add(Me.lblStation)
        Me.Controls.Add(Me.lblSecret)
        Me.Controls.Add(Me.txtSecret)
        Me.Controls.Add(Me.cbShowSecret)
        Me.Controls.Add(Me.btnGenerate)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.DoubleBuffered = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormRemoteStationEdit"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Edit station"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblStation As Label
    Friend WithEvents lblSecret As Label
    Friend WithEvents txtSecret As TextBox
    Friend WithEvents cbShowSecret As ClassRemoteControlV2CheckBox
    Friend WithEvents btnGenerate As ClassRemoteControlV2RigButton
    Friend WithEvents btnDelete As ClassRemoteControlV2RigButton
    Friend WithEvents btnCancel As ClassRemoteControlV2RigButton
    Friend WithEvents btnOk As ClassRemoteControlV2RigButton
End Class
End Namespace
