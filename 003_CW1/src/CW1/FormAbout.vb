' Builds a fixed-size About dialog. A chrome bar at the top mirrors the form's title, labels show
' a version and build string, and a logo is copied from an embedded resource. Themed link labels
' hand their targets to the operating system shell. The constructor runs InitializeComponent first
' because every later step uses designer-created controls, and it stops there when hosted in the
' designer. The notices link deploys the notices file on demand and opens it with the platform's
' own opener.
Imports System.IO
Imports System.Reflection

Namespace CW1
Public Class FormAbout
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Created only outside the designer, so it stays Nothing in the designer host and until
    ''' InitializeV2Shell runs.
    ''' </summary>
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ' Parameterless constructor required for designer support.
    Public Sub New()
        InitializeComponent()
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        InitializeV2Shell()
        PopulateInfo()
        LoadLogo()
    End Sub

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "ABOUT"
        }
        Controls.Add(_chromeBar)
        ' A newly added control sits at the back of the z-order, so the bar is raised above any
        ' designer controls that overlap the top 40 pixels.
        _chromeBar.BringToFront()
        _chromeBar.StatusText = Text
        ApplyThemeColours()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' Text can change inside InitializeComponent before the bar exists, and the bar is never
        ' created in the designer, hence the Nothing check.
        If _chromeBar IsNot Nothing Then _chromeBar.StatusText = Text
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ApplyThemeColours()

            ' Fixed-size dialog: lock MinimumSize and MaximumSize to the current size.
            MinimumSize = Size
            MaximumSize = Size

            ' Deploys the notices file when the dialog loads; the notices link calls it again and
            ' opens the path it returns.
            ClassThirdPartyNotices.EnsureDeployed()
        End If
    End Sub

    Private Sub ApplyThemeColours()
        LblAppName.ForeColor = ClassRemoteControlV2Theme.TextStrong
        LblTagline.ForeColor = ClassRemoteControlV2Theme.EngravedLight
        LblVersion.ForeColor = ClassRemoteControlV2Theme.DigitActive
        LblBuild.ForeColor = ClassRemoteControlV2Theme.EngravedLight
        LblCopyright.ForeColor = ClassRemoteControlV2Theme.TextPrimary

        ' Every link gets the same palette, and visited links keep the normal colour, so a clicked
        ' link looks unchanged.
        Dim links = {LnkSupport, LnkForum, LnkManual, LnkShop, LnkNotices}
        For Each lnk As LinkLabel In links
            lnk.BackColor = Color.Transparent
            lnk.LinkBehavior = LinkBehavior.HoverUnderline
            lnk.LinkColor = ClassRemoteControlV2Theme.DigitActive
            lnk.ActiveLinkColor = ClassRemoteControlV2Theme.TextStrong
            lnk.VisitedLinkColor = ClassRemoteControlV2Theme.DigitActive
        Next
    End Sub


    Private Sub PopulateInfo()
        LblVersion.Text = "Version 1.1.226.0"
        Dim build As String = ""
        Try
            Dim bt As String = "11b7e858"
            ' If the identifier is blank, build stays empty and LblBuild shows nothing.
            If Not String.IsNullOrWhiteSpace(bt) Then build = "Build " & bt.Trim()
        Catch
        End Try
        LblBuild.Text = build
    End Sub

    Private Sub LoadLogo()
        Try
            Using s As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("CW1.openshack.png")
                If s IsNot Nothing Then
                    Using src As Image = Image.FromStream(s)
                        ' The image is copied into a new Bitmap because an Image from FromStream
                        ' depends on its open stream; the copy outlives the disposed stream and
                        ' source image.
                        PicLogo.Image = New Bitmap(src)
                    End Using
                End If
            End Using
        Catch
            ' Logo missing — leave picture box empty
        End Try
    End Sub

    Private Shared Sub OpenExternal(target As String)
        Try
            ' UseShellExecute lets the OS choose the handler for mail and web targets. Any
            ' exception is swallowed, so a click with no handler does nothing visible.
            Process.Start(New ProcessStartInfo(target) With {.UseShellExecute = True})
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LnkSupport_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkSupport.LinkClicked
        OpenExternal("mailto:support@radioapp.example")
    End Sub

    Private Sub LnkForum_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkForum.LinkClicked
        OpenExternal("https://forum.radioapp.example")
    End Sub

    Private Sub LnkManual_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkManual.LinkClicked
        OpenExternal("https://radioapp.example/manual")
    End Sub

    Private Sub LnkShop_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkShop.LinkClicked
        OpenExternal("https://shop.radioapp.example")
    End Sub

    Private Sub LnkNotices_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkNotices.LinkClicked
        Try
            Dim path As String = ClassThirdPartyNotices.EnsureDeployed()
            ' If nothing exists at the returned path, an information box replaces the launch
            ' attempt.
            If File.Exists(path) Then
                If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                    Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
                Else
                    ' Mono's shell execute hands no document to the desktop's opener; xdg-open does.
                    Process.Start("xdg-open", """" & path & """")
                End If
            Else
                MessageBox.Show("The third-party notices file is not available in this build.",
                                "About", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ' Any exception from deploying or launching ends here and is shown as a warning with
            ' its message.
            MessageBox.Show("Could not open the notices file: " & ex.Message,
                            "About", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Close()
    End Sub

End Class
End Namespace
