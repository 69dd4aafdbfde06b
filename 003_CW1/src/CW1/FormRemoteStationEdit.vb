' Runs a modal dialog for editing one station's secret. The constructor fills the station label
' and the secret box, hides Delete when it is not allowed, and sets the title, which the chrome
' bar mirrors through OnTextChanged. After the dialog closes with OK, the caller reads SecretValue
' and DeleteRequested. OK runs the optional validator first and keeps the dialog open on an error,
' while Delete returns OK with DeleteRequested set; Cancel changes neither property.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace CW1
Public Class FormRemoteStationEdit
    Inherits ClassRemoteControlV2FormBase

    Private ReadOnly _channelHelper As New ClassRemoteAudioChannelHelper()

    ''' <summary>
    ''' Hidden keeps the designer from writing this runtime value into the form's generated
    ''' initialization code.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SecretValue As String = ""

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DeleteRequested As Boolean = False

    ''' <summary>
    ''' Returns error text for a proposed secret, or a blank result to accept it; Nothing skips
    ''' validation.
    ''' </summary>
    Private ReadOnly _validate As Func(Of String, String)

    Private _chromeBar As ClassRemoteControlV2ChromeBar

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "EDIT  STATION",
            .ShowMinimize = False
        }

        Controls.Add(_chromeBar)
        ' Raised above the controls from InitializeComponent so it draws over anything sharing the
        ' top 40 pixels.
        _chromeBar.BringToFront()

        ' Seeds the bar with the current title; later title changes reach it through
        ' OnTextChanged.
        _chromeBar.StatusText = Me.Text

        StyleControlsRecursive(Me)
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' Text can change during InitializeComponent, or in the designer host, before the bar
        ' exists.
        If _chromeBar IsNot Nothing Then
            _chromeBar.StatusText = Me.Text
        End If
    End Sub

    Private Sub StyleControlsRecursive(parent As Control)
        For Each ctrl As Control In parent.Controls
            Select Case True
                Case TypeOf ctrl Is Label
                    Dim lbl = DirectCast(ctrl, Label)
                    lbl.BackColor = Color.Transparent
                    ' Only labels still at a default color are recolored, so labels given an
                    ' explicit designer color keep it.
                    If (lbl.ForeColor = SystemColors.ControlText OrElse lbl.ForeColor = Windows.Forms.Control.DefaultForeColor) Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    End If
                Case TypeOf ctrl Is CheckBox
                    ctrl.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    ctrl.BackColor = Color.Transparent
                Case TypeOf ctrl Is TextBox
                    Dim box = DirectCast(ctrl, TextBox)
                    box.BorderStyle = BorderStyle.FixedSingle
                    box.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    box.ForeColor = ClassRemoteControlV2Theme.DigitActive
            End Select

            ' Recursion reaches controls nested in panels or group boxes, including the chrome
            ' bar's children.
            If ctrl.HasChildren Then StyleControlsRecursive(ctrl)
        Next
    End Sub
    Public Sub New(stationId As String, currentSecret As String,
               Optional allowDelete As Boolean = True,
               Optional dialogTitle As String = "",
               Optional validate As Func(Of String, String) = Nothing)
        InitializeComponent()

        ' In the designer host, the shell is never built and _validate stays Nothing.
        If ClassDesignerHelper.IsInDesignerHost() Then Return

        _validate = validate

        InitializeV2Shell()

        lblStation.Text = "Station: " & If(String.IsNullOrWhiteSpace(stationId), "(no Station-ID)", stationId)
        txtSecret.Text = If(currentSecret, "")
        SecretValue = If(currentSecret, "")

        If Not allowDelete Then
            btnDelete.Visible = False
            Me.Text = "Station secret"
        End If

        ' Checked after allowDelete, so a supplied title replaces "Station secret".
        If Not String.IsNullOrWhiteSpace(dialogTitle) Then
            Me.Text = dialogTitle
        End If
    End Sub

    Private Sub FormRemoteStationEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not ClassDesignerHelper.IsInDesignerHost() Then Me.Sizable = False
    End Sub

    Private Sub cbShowSecret_CheckedChanged(sender As Object, e As EventArgs) Handles cbShowSecret.CheckedChanged
        ' A checked box shows the secret as plain text.
        txtSecret.UseSystemPasswordChar = Not cbShowSecret.Checked
    End Sub

    Private Sub btnGenerate_Click(sender As Object, e As EventArgs) Handles btnGenerate.Click
        txtSecret.Text = _channelHelper.GenerateSecret(16)
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' If guards a null Text; leading and trailing spaces never reach the validator or
        ' SecretValue.
        Dim newSecret As String = If(txtSecret.Text, "").Trim()

        If _validate IsNot Nothing Then
            Dim err As String = Nothing
            ' A throwing validator leaves err as Nothing, so the secret is accepted as if valid.
            Try
                err = _validate(newSecret)
            Catch
            End Try

            If Not String.IsNullOrWhiteSpace(err) Then
                ClassThemedMessageBox.Show(Me, err, Text)
                txtSecret.Focus()
                ' Selecting the text lets the user retype the rejected secret directly.
                txtSecret.SelectAll()
                Return
            End If
        End If

        SecretValue = newSecret
        DeleteRequested = False
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        ' SecretValue keeps its constructor value here, so callers must check DeleteRequested
        ' before using it.
        DeleteRequested = True
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
End Namespace
