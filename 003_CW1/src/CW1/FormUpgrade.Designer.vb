Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormUpgrade
    Inherits CW1.ClassRemoteControlV2FormBase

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
        PicBox = New PictureBox()
        LblTitle = New Label()
        LblBody = New Label()
        BtnOffer1 = New ClassRemoteControlV2RigButton()
        BtnOffer2 = New ClassRemoteControlV2RigButton()
        BtnContinue = New ClassRemoteControlV2RigButton()
        LblFootnote = New Label()
        CType(PicBox, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' PicBox
        ' 
        PicBox.BackColor = Color.Transparent
        PicBox.Location = New Point(24, 64)
        PicBox.Name = "PicBox"
        PicBox.Size = New Size(296, 168)
        PicBox.SizeMode = PictureBoxSizeMode.Zoom
        PicBox.TabStop = False
        ' 
        ' LblTitle
        ' 
        LblTitle.AutoSize = True
        LblTitle.Font = New Font("Segoe UI", 22F, FontStyle.Bold, GraphicsUnit.Pixel)
        LblTitle.Location = New Point(344, 64)
        LblTitle.Name = "LblTitle"
        LblTitle.TabIndex = 0
        LblTitle.Text = "DX ARENA IS FREE"
        ' 
        ' LblBody
        ' 
        LblBody.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblBody.Location = New Point(344, 98)
        LblBody.Name = "LblBody"
        LblBody.Size = New Size(314, 140)
        LblBody.TabIndex = 1
        LblBody.Text = ""
        ' 
        ' BtnOffer1
        ' 
        BtnOffer1.Location = New Point(24, 260)
        BtnOffer1.Margin = New Padding(4, 6, 4, 6)
        BtnOffer1.Name = "BtnOffer1"
        BtnOffer1.Size = New Size(264, 46)
        BtnOffer1.TabIndex = 2
        BtnOffer1.Caption = "BOX + CW SUITE"
        ' 
        ' BtnOffer2
        ' 
        BtnOffer2.Location = New Point(344, 260)
        BtnOffer2.Margin = New Padding(4, 6, 4, 6)
        BtnOffer2.Name = "BtnOffer2"
        BtnOffer2.Size = New Size(264, 46)
        BtnOffer2.TabIndex = 3
        BtnOffer2.Caption = "CW SUITE LICENSE"
        ' 
        ' BtnContinue
        ' 
        BtnContinue.Location = New Point(538, 336)
        BtnContinue.Margin = New Padding(4, 6, 4, 6)
        BtnContinue.Name = "BtnContinue"
        BtnContinue.Size = New Size(120, 40)
        BtnContinue.TabIndex = 4
        BtnContinue.Caption = "CONTINUE"
        ' 
        ' LblFootnote
        ' 
        LblFootnote.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblFootnote.Location = New Point(24, 338)
        LblFootnote.Name = "LblFootnote"
        LblFootnote.Size = New Size(490, 36)
        LblFootnote.TextAlign = ContentAlignment.MiddleLeft
        LblFootnote.TabIndex = 5
        LblFootnote.Text = "Prices and details are in the shop. A license key unlocks everything in this installation — no reinstall needed."
        ' 
        ' FormUpgrade
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(682, 416)
        Controls.Add(LblFootnote)
        Controls.Add(BtnContinue)
        Controls.Add(BtnOffer2)
        Controls.Add(BtnOffer1)
        Controls.Add(LblBody)
        Controls.Add(LblTitle)
        Controls.Add(PicBox)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        KeyPreview = True
        MaximizeBox = False
        MinimizeBox = False
        Name = "FormUpgrade"
        Padding = New Padding(3, 46, 3, 3)
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "BrateNia"
        CType(PicBox, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents PicBox As PictureBox
    Friend WithEvents LblTitle As Label
    Friend WithEvents LblBody As Label
    Friend WithEvents BtnOffer1 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnOffer2 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnContinue As ClassRemoteControlV2RigButton
    Friend WithEvents LblFootnote As Label
End Class
End Namespace
