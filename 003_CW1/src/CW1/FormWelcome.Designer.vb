Namespace CW1

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormWelcome
    Inherits ClassRemoteControlV2FormBase

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblTitle = New System.Windows.Forms.Label()
        Me.LblIntro = New System.Windows.Forms.Label()
        Me.PnlBox = New CW1.ClassRemoteControlV2CardPanel()
        Me.LblBoxTitle = New System.Windows.Forms.Label()
        Me.LblBoxBody = New System.Windows.Forms.Label()
        Me.BtnBox = New CW1.ClassRemoteControlV2RigButton()
        Me.PnlLicense = New CW1.ClassRemoteControlV2CardPanel()
        Me.LblLicenseTitle = New System.Windows.Forms.Label()
        Me.LblLicenseBody = New System.Windows.Forms.Label()
        Me.BtnLicense = New CW1.ClassRemoteControlV2RigButton()
        Me.PnlArena = New CW1.ClassRemoteControlV2CardPanel()
        Me.LblArenaTitle = New System.Windows.Forms.Label()
        Me.LblArenaBody = New System.Windows.Forms.Label()
        Me.BtnArena = New CW1.ClassRemoteControlV2RigButton()
        Me.PnlRemote = New CW1.ClassRemoteControlV2CardPanel()
        Me.LblRemoteTitle = New System.Windows.Forms.Label()
        Me.LblRemoteBody = New System.Windows.Forms.Label()
        Me.BtnRemote = New CW1.ClassRemoteControlV2RigButton()
        Me.LblStatus = New System.Windows.Forms.Label()
        Me.ChkDontShow = New CW1.ClassRemoteControlV2CheckBox()
        Me.BtnHome = New CW1.ClassRemoteControlV2RigButton()
        Me.PnlBox.SuspendLayout()
        Me.PnlLicense.SuspendLayout()
        Me.PnlArena.SuspendLayout()
        Me.PnlRemote.SuspendLayout()
        Me.SuspendLayout()
        '
        'LblTitle
        '
        Me.LblTitle.AutoSize = True
        Me.LblTitle.BackColor = System.Drawing.Color.Transparent
        Me.LblTitle.Font = New System.Drawing.Font("Segoe UI", 22.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblTitle.Location = New System.Drawing.Point(24, 62)
        Me.LblTitle.Name = "LblTitle"
        Me.LblTitle.TabIndex = 0
        Me.LblTitle.Text = "WELCOME TO OPENSHACK"
        '
        'LblIntro
        '
        Me.LblIntro.AutoSize = True
        Me.LblIntro.BackColor = System.Drawing.Color.Transparent
        Me.LblIntro.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblIntro.Location = New System.Drawing.Point(26, 98)
        Me.LblIntro.Name = "LblIntro"
        Me.LblIntro.TabIndex = 1
        Me.LblIntro.Text = "What would you like to do first?"
        '
        'PnlBox
        '
        Me.PnlBox.Controls.Add(Me.BtnBox)
        Me.PnlBox.Controls.Add(Me.LblBoxBody)
        Me.PnlBox.Controls.Add(Me.LblBoxTitle)
        Me.PnlBox.Location = New System.Drawing.Point(24, 136)
        Me.PnlBox.Name = "PnlBox"
        Me.PnlBox.Size = New System.Drawing.Size(354, 148)
        Me.PnlBox.TabIndex = 2
        '
        'LblBoxTitle
        '
        Me.LblBoxTitle.BackColor = System.Drawing.Color.Transparent
        Me.LblBoxTitle.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblBoxTitle.Location = New System.Drawing.Point(14, 14)
        Me.LblBoxTitle.Name = "LblBoxTitle"
        Me.LblBoxTitle.Size = New System.Drawing.Size(326, 22)
        Me.LblBoxTitle.TabIndex = 0
        Me.LblBoxTitle.Text = "I HAVE AN OPENSHACK BOX"
        '
        'LblBoxBody
        '
        Me.LblBoxBody.BackColor = System.Drawing.Color.Transparent
        Me.LblBoxBody.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblBoxBody.Location = New System.Drawing.Point(14, 40)
        Me.LblBoxBody.Name = "LblBoxBody"
        Me.LblBoxBody.Size = New System.Drawing.Size(326, 48)
        Me.LblBoxBody.TabIndex = 1
        Me.LblBoxBody.Text = "Connect it by USB, then let OpenShack find it. A license that came with the Box a" & _
    "ctivates by itself."
        '
        'BtnBox
        '
        Me.BtnBox.Caption = "FIND MY BOX  ›"
        Me.BtnBox.Location = New System.Drawing.Point(14, 96)
        Me.BtnBox.Name = "BtnBox"
        Me.BtnBox.Size = New System.Drawing.Size(326, 40)
        Me.BtnBox.TabIndex = 2
        '
        'PnlLicense
        '
        Me.PnlLicense.Controls.Add(Me.BtnLicense)
        Me.PnlLicense.Controls.Add(Me.LblLicenseBody)
        Me.PnlLicense.Controls.Add(Me.LblLicenseTitle)
        Me.PnlLicense.Location = New System.Drawing.Point(390, 136)
        Me.PnlLicense.Name = "PnlLicense"
        Me.PnlLicense.Size = New System.Drawing.Size(354, 148)
        Me.PnlLicense.TabIndex = 3
        '
        'LblLicenseTitle
        '
        Me.LblLicenseTitle.BackColor = System.Drawing.Color.Transparent
        Me.LblLicenseTitle.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblLicenseTitle.Location = New System.Drawing.Point(14, 14)
        Me.LblLicenseTitle.Name = "LblLicenseTitle"
        Me.LblLicenseTitle.Size = New System.Drawing.Size(326, 22)
        Me.LblLicenseTitle.TabIndex = 0
        Me.LblLicenseTitle.Text = "I HAVE A LICENSE CODE"
        '
        'LblLicenseBody
        '
        Me.LblLicenseBody.BackColor = System.Drawing.Color.Transparent
        Me.LblLicenseBody.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblLicenseBody.Location = New System.Drawing.Point(14, 40)
        Me.LblLicenseBody.Name = "LblLicenseBody"
        Me.LblLicenseBody.Size = New System.Drawing.Size(326, 48)
        Me.LblLicenseBody.TabIndex = 1
        Me.LblLicenseBody.Text = "Enter your license code in Settings."
        '
        'BtnLicense
        '
        Me.BtnLicense.Caption = "ENTER CODE  ›"
        Me.BtnLicense.Location = New System.Drawing.Point(14, 96)
        Me.BtnLicense.Name = "BtnLicense"
        Me.BtnLicense.Size = New System.Drawing.Size(326, 40)
        Me.BtnLicense.TabIndex = 2
        '
        'PnlArena
        '
        Me.PnlArena.Controls.Add(Me.BtnArena)
        Me.PnlArena.Controls.Add(Me.LblArenaBody)
        Me.PnlArena.Controls.Add(Me.LblArenaTitle)
        Me.PnlArena.Location = New System.Drawing.Point(24, 296)
        Me.PnlArena.Name = "PnlArena"
        Me.PnlArena.Size = New System.Drawing.Size(354, 148)
        Me.PnlArena.TabIndex = 4
        '
        'LblArenaTitle
        '
        Me.LblArenaTitle.BackColor = System.Drawing.Color.Transparent
        Me.LblArenaTitle.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblArenaTitle.Location = New System.Drawing.Point(14, 14)
        Me.LblArenaTitle.Name = "LblArenaTitle"
        Me.LblArenaTitle.Size = New System.Drawing.Size(326, 22)
        Me.LblArenaTitle.TabIndex = 0
        Me.LblArenaTitle.Text = "PRACTICE CW"
        '
        'LblArenaBody
        '
        Me.LblArenaBody.BackColor = System.Drawing.Color.Transparent
        Me.LblArenaBody.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblArenaBody.Location = New System.Drawing.Point(14, 40)
        Me.LblArenaBody.Name = "LblArenaBody"
        Me.LblArenaBody.Size = New System.Drawing.Size(326, 48)
        Me.LblArenaBody.TabIndex = 1
        Me.LblArenaBody.Text = "DX Arena: QSOs, contests and pile-ups with simulated stations."
        '
        'BtnArena
        '
        Me.BtnArena.Caption = "OPEN DX ARENA  ›"
        Me.BtnArena.Location = New System.Drawing.Point(14, 96)
        Me.BtnArena.Name = "BtnArena"
        Me.BtnArena.Size = New System.Drawing.Size(326, 40)
        Me.BtnArena.TabIndex = 2
        '
        'PnlRemote
        '
        Me.PnlRemote.Controls.Add(Me.BtnRemote)
        Me.PnlRemote.Controls.Add(Me.LblRemoteBody)
        Me.PnlRemote.Controls.Add(Me.LblRemoteTitle)
        Me.PnlRemote.Location = New System.Drawing.Point(390, 296)
        Me.PnlRemote.Name = "PnlRemote"
        Me.PnlRemote.Size = New System.Drawing.Size(354, 148)
        Me.PnlRemote.TabIndex = 5
        '
        'LblRemoteTitle
        '
        Me.LblRemoteTitle.BackColor = System.Drawing.Color.Transparent
        Me.LblRemoteTitle.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblRemoteTitle.Location = New System.Drawing.Point(14, 14)
        Me.LblRemoteTitle.Name = "LblRemoteTitle"
        Me.LblRemoteTitle.Size = New System.Drawing.Size(326, 22)
        Me.LblRemoteTitle.TabIndex = 0
        Me.LblRemoteTitle.Text = "TRY A REMOTE STATION"
        '
        'LblRemoteBody
        '
        Me.LblRemoteBody.BackColor = System.Drawing.Color.Transparent
        Me.LblRemoteBody.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblRemoteBody.Location = New System.Drawing.Point(14, 40)
        Me.LblRemoteBody.Name = "LblRemoteBody"
        Me.LblRemoteBody.Size = New System.Drawing.Size(326, 48)
        Me.LblRemoteBody.TabIndex = 1
        Me.LblRemoteBody.Text = "Operate a demo station over the Internet. No radio needed."
        '
        'BtnRemote
        '
        Me.BtnRemote.Caption = "OPEN REMOTE STATION  ›"
        Me.BtnRemote.Location = New System.Drawing.Point(14, 96)
        Me.BtnRemote.Name = "BtnRemote"
        Me.BtnRemote.Size = New System.Drawing.Size(326, 40)
        Me.BtnRemote.TabIndex = 2
        '
        'LblStatus
        '
        Me.LblStatus.BackColor = System.Drawing.Color.Transparent
        Me.LblStatus.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblStatus.Location = New System.Drawing.Point(24, 454)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(720, 38)
        Me.LblStatus.TabIndex = 6
        Me.LblStatus.Text = "You find all of this again on the home screen."
        Me.LblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ChkDontShow
        '
        Me.ChkDontShow.AutoSize = True
        Me.ChkDontShow.Location = New System.Drawing.Point(26, 512)
        Me.ChkDontShow.Name = "ChkDontShow"
        Me.ChkDontShow.TabIndex = 7
        Me.ChkDontShow.Text = "Don't show this again"
        '
        'BtnHome
        '
        Me.BtnHome.Caption = "HOME SCREEN"
        Me.BtnHome.Location = New System.Drawing.Point(604, 500)
        Me.BtnHome.Name = "BtnHome"
        Me.BtnHome.Size = New System.Drawing.Size(140, 40)
        Me.BtnHome.TabIndex = 8
        '
        'FormWelcome
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(768, 562)
        Me.Controls.Add(Me.BtnHome)
        Me.Controls.Add(Me.ChkDontShow)
        Me.Controls.Add(Me.LblStatus)
        Me.Controls.Add(Me.PnlRemote)
        Me.Controls.Add(Me.PnlArena)
        Me.Controls.Add(Me.PnlLicense)
        Me.Controls.Add(Me.PnlBox)
        Me.Controls.Add(Me.LblIntro)
        Me.Controls.Add(Me.LblTitle)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormWelcome"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Welcome"
        Me.PnlBox.ResumeLayout(False)
        Me.PnlLicense.ResumeLayout(False)
        Me.PnlArena.ResumeLayout(False)
        Me.PnlRemote.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblTitle As System.Windows.Forms.Label
    Friend WithEvents LblIntro As System.Windows.Forms.Label
    Friend WithEvents PnlBox As CW1.ClassRemoteControlV2CardPanel
    Friend WithEvents LblBoxTitle As System.Windows.Forms.Label
    Friend WithEvents LblBoxBody As System.Windows.Forms.Label
    Friend WithEvents BtnBox As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents PnlLicense As CW1.ClassRemoteControlV2CardPanel
    Friend WithEvents LblLicenseTitle As System.Windows.Forms.Label
    Friend WithEvents LblLicenseBody As System.Windows.Forms.Label
    Friend WithEvents BtnLicense As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents PnlArena As CW1.ClassRemoteControlV2CardPanel
    Friend WithEvents LblArenaTitle As System.Windows.Forms.Label
    Friend WithEvents LblArenaBody As System.Windows.Forms.Label
    Friend WithEvents BtnArena As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents PnlRemote As CW1.ClassRemoteControlV2CardPanel
    Friend WithEvents LblRemoteTitle As System.Windows.Forms.Label
    Friend WithEvents LblRemoteBody As System.Windows.Forms.Label
    Friend WithEvents BtnRemote As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents LblStatus As System.Windows.Forms.Label
    Friend WithEvents ChkDontShow As CW1.ClassRemoteControlV2CheckBox
    Friend WithEvents BtnHome As CW1.ClassRemoteControlV2RigButton
End Class
End Namespace
