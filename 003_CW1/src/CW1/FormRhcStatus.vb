' A modal dialog that shows the current RHC subscription state read from the license service
' singleton. The constructor builds a themed chrome bar and stores the trimmed context message.
' Load restores saved window geometry, then fills the labels, the coloured state panel and the
' renew button, and closing saves the geometry again. ShowStatus creates the dialog, shows it
' modally and disposes it afterwards.
Namespace CW1
Partial Public Class FormRhcStatus
    Inherits ClassRemoteControlV2FormBase

    Private ReadOnly _contextMessage As String
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ''' <summary>
    ''' Inside the designer host the constructor stops after InitializeComponent, so no chrome bar
    ''' is created and _contextMessage keeps its default.
    ''' </summary>
    Public Sub New(Optional contextMessage As String = "")
        InitializeComponent()

        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If

        InitializeV2Shell()
        ' If(...) turns a null argument into an empty string before Trim is called.
        _contextMessage = If(contextMessage, "").Trim()
    End Sub

    Private Sub InitializeV2Shell()
        ' The bar spans the client width at 40 pixels high, and its left and right anchors stretch
        ' it when the form is resized.
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "RHC  STATUS",
            .ShowMinimize = False
        }
        Controls.Add(_chromeBar)
        ' BringToFront keeps the bar above any designer controls placed in the top strip.
        _chromeBar.BringToFront()

        _chromeBar.StatusText = Text
        BackColor = ClassRemoteControlV2Theme.PanelBase
        LblTitle.ForeColor = ClassRemoteControlV2Theme.TextStrong
        LblStatus.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        LblAvailability.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        LblExplanation.ForeColor = ClassRemoteControlV2Theme.EngravedLight
        LblContext.ForeColor = ClassRemoteControlV2Theme.EngravedLight
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' OnTextChanged can run before InitializeV2Shell has created the bar, for example while
        ' InitializeComponent sets Text, so the null check is required.
        If _chromeBar IsNot Nothing Then
            _chromeBar.StatusText = Text
        End If
    End Sub

    Private Sub FormRhcStatus_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If

        ClassWindowStateManager.RestoreWindowState(Me, Nothing, False)
        ApplyCurrentStatus()
    End Sub

    Public Shared Sub ShowStatus(owner As IWin32Window, Optional contextMessage As String = "")
        Using dialog As New FormRhcStatus(contextMessage)
            If owner Is Nothing Then
                dialog.ShowDialog()
            Else
                dialog.ShowDialog(owner)
            End If
        End Using
    End Sub

    Private Sub ApplyCurrentStatus()
        Dim licenseService = ClassLicenseService.Instance
        Dim state = licenseService.RhcState
        Dim stateText = licenseService.GetRhcStatusText()

        LblStatus.Text = stateText
        LblAvailability.Text = If(licenseService.HasCurrentRHC,
                                  "Hosting is available.",
                                  "Hosting is unavailable until RHC is activated or renewed.")
        LblExplanation.Text = "Remote Host Connect keeps a host station reachable through the managed online service. Clients connecting to a station do not need their own RHC subscription."
        LblContext.Text = _contextMessage
        ' A message that is empty or only whitespace hides the label, so no blank row is left
        ' behind.
        LblContext.Visible = Not String.IsNullOrWhiteSpace(_contextMessage)

        ' None and Expired give red, ExpiringSoon gives amber, and every other state gives green.
        Select Case state
            Case ClassLicenseService.RemoteHostConnectState.None, ClassLicenseService.RemoteHostConnectState.Expired
                PnlState.BackColor = Color.FromArgb(180, 50, 50)
            Case ClassLicenseService.RemoteHostConnectState.ExpiringSoon
                PnlState.BackColor = Color.FromArgb(198, 132, 0)
            Case Else
                PnlState.BackColor = Color.FromArgb(56, 142, 60)
        End Select

        ' The button also appears whenever the state is None. Its caption is "Get RHC" only for
        ' None, so an Expired state shows "Renew now".
        BtnRenew.Visible = licenseService.ShouldOfferRhcRenewal OrElse state = ClassLicenseService.RemoteHostConnectState.None
        BtnRenew.Text = If(state = ClassLicenseService.RemoteHostConnectState.None, "Get RHC", "Renew now")
    End Sub

    Private Sub BtnRenew_Click(sender As Object, e As EventArgs) Handles BtnRenew.Click
        Try
            Process.Start(New ProcessStartInfo("https://shop.example/product/remote-host-connect-renewal/") With {
                .UseShellExecute = True
            })
        Catch ex As Exception
            MessageBox.Show(Me,
                            "The renewal page could not be opened." &
                                Environment.NewLine &
                                "https://shop.example/product/remote-host-connect-renewal/",
                            "Remote Host Connect",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' This handler runs on every close path, including the Close button and the title bar, so
    ''' geometry is saved each time.
    ''' </summary>
    Private Sub FormRhcStatus_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ClassWindowStateManager.SaveWindowState(Me, Nothing)
    End Sub
End Class
End Namespace
