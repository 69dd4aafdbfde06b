' Shows a modal dialog for editing one row's HTTP request (URL, GET or POST, and body) and returns
' the edited values through three result properties. The constructor fills the fields, and
' ApplyMethodState enables the body box only while the POST checkbox is checked. The OK handler
' copies the normalized values into the results and then closes with DialogResult.OK. Cancel
' closes without touching the results, so they keep their defaults.
Imports System.ComponentModel

Namespace CW1
Public Class FormRemoteConnectUrlAdvanced
    Inherits ClassRemoteControlV2FormBase

    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ''' <summary>
    ''' Hidden stops the designer from writing these runtime-only results into generated code.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ResultUrl As String = ""

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ResultMethod As String = "GET"

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ResultBody As String = ""

    Public Sub New(rowCaption As String, method As String, url As String, body As String)
        InitializeComponent()
        ' Inside the designer host, stop after InitializeComponent so the chrome bar and prefilled
        ' values are not built at design time.
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If
        InitializeV2Shell()
        ' A null or blank caption falls back to "this button", and "  Lamp " shows "HTTP request
        ' for: Lamp".
        Dim target As String = If(String.IsNullOrWhiteSpace(rowCaption), "this button", rowCaption.Trim())
        lblPrompt.Text = $"HTTP request for: {target}"
        txtUrl.Text = If(url, "")
        txtBody.Text = If(body, "")
        ' The method is trimmed and compared case-insensitively, so " post " checks the box, while
        ' null or anything else leaves GET.
        cbUsePost.Checked = String.Equals((If(method, "")).Trim(), "POST", StringComparison.OrdinalIgnoreCase)
        ' This call is needed because CheckedChanged fires only on a change, and leaving Checked
        ' false raises no event.
        ApplyMethodState()
    End Sub

    Public Sub New()
        InitializeComponent()
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If
        InitializeV2Shell()
        ApplyMethodState()
    End Sub

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "SWITCH  SETUP"
        }
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
        _chromeBar.StatusText = Text
    End Sub

    Private Sub ApplyMethodState()
        Dim usePost = cbUsePost.Checked
        txtBody.Enabled = usePost
        lblBodyCap.Enabled = usePost
    End Sub

    Private Sub cbUsePost_CheckedChanged(sender As Object, e As EventArgs) Handles cbUsePost.CheckedChanged
        ApplyMethodState()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ResultUrl = (If(txtUrl.Text, "")).Trim()
        If cbUsePost.Checked Then
            ResultMethod = "POST"
            ' A POST body is kept untrimmed, while a GET always returns an empty body, even if
            ' text was typed earlier.
            ResultBody = If(txtBody.Text, "")
        Else
            ResultMethod = "GET"
            ResultBody = ""
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
End Namespace
