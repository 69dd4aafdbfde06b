Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTimeline
    Inherits ClassRemoteControlV2FormBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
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
    Friend WithEvents PictureBoxTimingGraphics As System.Windows.Forms.PictureBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        PictureBoxTimingGraphics = New PictureBox()
        CType(PictureBoxTimingGraphics, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' PictureBoxTimingGraphics
        ' 
        PictureBoxTimingGraphics.Dock = DockStyle.Fill
        PictureBoxTimingGraphics.Location = New Point(3, 24)
        PictureBoxTimingGraphics.Margin = New Padding(2)
        PictureBoxTimingGraphics.Name = "PictureBoxTimingGraphics"
        PictureBoxTimingGraphics.Size = New Size(573, 91)
        PictureBoxTimingGraphics.TabIndex = 0
        PictureBoxTimingGraphics.TabStop = False
        ' 
        ' FormTimeline
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(578, 139)
        Controls.Add(PictureBoxTimingGraphics)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        Margin = New Padding(2)
        MaximizeBox = False
        Name = "FormTimeline"
        Padding = New Padding(3, 46, 3, 3)
        StartPosition = FormStartPosition.CenterScreen
        Text = "Graph"
        CType(PictureBoxTimingGraphics, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub
End Class
End Namespace
