' Shows a listener URL as text and a QR code, with buttons to copy it, open it through the shell,
' or ask the owner for a replacement link. The constructor stores the URL, adds the chrome bar and
' renders the QR image, and SetUrl later swaps the URL and re-renders it. A new-link click raises
' RecycleRequested and sets a pending flag, which keeps the button disabled until SetUrl delivers
' a non-empty URL. The form owns the QR bitmap and disposes of it on each re-render and on close.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Namespace CW1
''' <summary>
''' Dialog that displays the live listener URL and its QR code so the user
''' can copy it, open it in their default browser or request a new link.
''' </summary>
Public Class FormListenLink
    Inherits ClassRemoteControlV2FormBase

    Private _url As String
    Private _qrBitmap As Bitmap
    Public Event RecycleRequested As EventHandler
    ''' <summary>
    ''' Set from a new-link click until SetUrl receives a non-empty URL; while it is set, further
    ''' clicks are ignored and SetUrl skips its equality check.
    ''' </summary>
    Private _recyclePending As Boolean
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    Public Sub New(url As String, Optional allowRecycle As Boolean = False)
        InitializeComponent()
        ' In the designer host only the generated controls are built, so the chrome bar, URL and
        ' QR code are left unset.
        If ClassDesignerHelper.IsInDesignerHost() Then Return

        InitializeV2Shell()
        ' A Nothing URL becomes an empty string, which ShowQrCode treats as no link and hides the
        ' QR card.
        _url = If(url, "")
        txtUrl.Text = _url
        btnNewLink.Visible = allowRecycle
        ShowQrCode()
    End Sub

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "LISTEN  LINK",
            .ShowMinimize = False
        }
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
        _chromeBar.StatusText = Text
        StyleControlsRecursive(Me)
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' The null check covers Text being set before InitializeV2Shell has created the chrome
        ' bar.
        If _chromeBar IsNot Nothing Then _chromeBar.StatusText = Text
    End Sub

    Private Sub StyleControlsRecursive(parent As Control)
        For Each ctrl As Control In parent.Controls
            If TypeOf ctrl Is Label Then
                Dim lbl = CType(ctrl, Label)
                lbl.BackColor = Color.Transparent
                ' Only labels still on a default text colour are recoloured, so a colour set
                ' explicitly in the designer is kept.
                If lbl.ForeColor = SystemColors.ControlText OrElse
                   lbl.ForeColor = Control.DefaultForeColor Then
                    lbl.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                End If
            End If
            If ctrl.HasChildren Then StyleControlsRecursive(ctrl)
        Next
    End Sub


    Private Sub ShowQrCode()
        ' The picture box is cleared before the old bitmap is disposed, so it never holds a
        ' disposed image.
        picQr.Image = Nothing
        If _qrBitmap IsNot Nothing Then
            _qrBitmap.Dispose()
            _qrBitmap = Nothing
        End If
        If String.IsNullOrEmpty(_url) Then
            pnlQrCard.Visible = False
            lblScan.Visible = False
            Return
        End If
        pnlQrCard.Visible = True
        lblScan.Visible = True
        Try
            _qrBitmap = ClassShareQrCode.Render(_url, picQr.Width)
            picQr.Image = _qrBitmap
        Catch ex As Exception
            pnlQrCard.Visible = False
            lblScan.Visible = False
        End Try
    End Sub

    Private Sub FormListenLink_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Me.Sizable = False
        txtUrl.BackColor = ClassRemoteControlV2Theme.PanelBase
        txtUrl.ForeColor = ClassRemoteControlV2Theme.DigitActive
    End Sub

    Private Sub btnCopy_Click(sender As Object, e As EventArgs) Handles btnCopy.Click
        If Not String.IsNullOrEmpty(_url) Then
            Try
                Clipboard.SetText(_url)
                lblStatus.ForeColor = ClassRemoteControlV2Theme.LedGreenOn
                lblStatus.Text = "Copied to clipboard"
            Catch ex As Exception
                lblStatus.ForeColor = ClassRemoteControlV2Theme.LedRedOn
                lblStatus.Text = "Copy failed: " & ex.Message
            End Try
        End If
    End Sub

    Private Sub btnOpenBrowser_Click(sender As Object, e As EventArgs) Handles btnOpenBrowser.Click
        If Not String.IsNullOrEmpty(_url) Then
            Try
                System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(_url) With {.UseShellExecute = True})
                lblStatus.ForeColor = ClassRemoteControlV2Theme.LedGreenOn
                lblStatus.Text = "Opened in your browser"
            Catch ex As Exception
                lblStatus.ForeColor = ClassRemoteControlV2Theme.LedRedOn
                lblStatus.Text = "Open failed: " & ex.Message
            End Try
        End If
    End Sub

    Private Sub btnNewLink_Click(sender As Object, e As EventArgs) Handles btnNewLink.Click
        ' A second click before SetUrl answers raises no second event.
        If _recyclePending Then Return
        _recyclePending = True
        btnNewLink.Enabled = False
        lblStatus.ForeColor = ClassRemoteControlV2Theme.LedGreenOn
        lblStatus.Text = "Generating a new link…"
        RaiseEvent RecycleRequested(Me, EventArgs.Empty)
    End Sub

    Public Sub SetUrl(newUrl As String)
        Dim candidate = If(newUrl, "")
        ' While a link is pending, an empty URL is ignored and the button stays disabled; any
        ' non-empty URL ends the pending state, even one equal to the current link.
        If _recyclePending Then
            If Not String.IsNullOrEmpty(candidate) Then
                _url = candidate
                txtUrl.Text = _url
                ShowQrCode()
                _recyclePending = False
                btnNewLink.Enabled = True
                lblStatus.ForeColor = ClassRemoteControlV2Theme.LedGreenOn
                lblStatus.Text = "New link ready"
            End If
            Return
        End If
        ' Outside a recycle, an exact ordinal match skips re-rendering, while a different value,
        ' even an empty one, replaces the link.
        If String.Equals(candidate, _url, StringComparison.Ordinal) Then Return
        _url = candidate
        txtUrl.Text = _url
        ShowQrCode()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub FormListenLink_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        picQr.Image = Nothing
        ' The bitmap belongs to this form rather than the picture box, so it is disposed here as
        ' well as in ShowQrCode.
        _qrBitmap?.Dispose()
        _qrBitmap = Nothing
    End Sub

End Class
End Namespace
