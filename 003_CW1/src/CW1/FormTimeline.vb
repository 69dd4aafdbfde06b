' Hosts the timing picture box in a window that, outside the designer, gets a 40-pixel chrome bar
' across its top showing the form's caption. Window state is restored on load and saved on
' closing.
Namespace CW1
Public Class FormTimeline
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    Public Sub New()
        InitializeComponent()

        If Not ClassDesignerHelper.IsInDesignerHost() Then
            InitializeV2Shell()
            Sizable = True
        End If
    End Sub

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "TIMELINE"
        }
        Controls.Add(_chromeBar)
        ' Brings the bar above any controls from InitializeComponent that overlap its top strip.
        _chromeBar.BringToFront()
        _chromeBar.StatusText = Text
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)

        ' Text can change before the bar exists, such as while InitializeComponent sets the
        ' caption or inside the designer, so the bar is only updated once created.
        If _chromeBar IsNot Nothing Then
            _chromeBar.StatusText = Text
        End If
    End Sub

    'Expose the picturebox to other forms, used by FormRadioStopwatch
    Public ReadOnly Property TimelinePictureBox As PictureBox
        Get
            Return PictureBoxTimingGraphics
        End Get
    End Property

    Private Sub FormTimeline_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ' Uses the size at load as the smallest allowed size unless a minimum was already set.
            If Me.MinimumSize.IsEmpty Then Me.MinimumSize = Me.Size
            ClassWindowStateManager.RestoreWindowState(Me, Nothing, True)
        End If
    End Sub

    Private Sub FormTimeline_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ClassWindowStateManager.SaveWindowState(Me, Nothing)
    End Sub
End Class
End Namespace
