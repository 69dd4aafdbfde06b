' Shows a fixed-size modal card that tells the user which license a feature needs and offers one
' or two shop products, each opening the default browser at a tagged shop URL. Callers go through
' ShowCard, which builds the form from an UpgradeContext and a boxDetected flag. The real
' constructor stores both, then builds the chrome bar, loads the photo and fills the content, in
' that order. ApplyContext writes the texts and, through SetCwOffers and SetOffers, stores the
' offer URLs in fields that the offer click handlers later read.
Imports System.Reflection

Namespace CW1
Partial Public Class FormUpgrade
    Inherits CW1.ClassRemoteControlV2FormBase

#Region " Records "

    ' Shop product pages behind the offer buttons.

    Public Const ShopBoxCwSuite As String = "https://shop.bratenia.example/product/box-cw-suite/"
    Public Const ShopCwSuiteLicense As String = "https://shop.bratenia.example/product/cw-suite-v1/"

#End Region

#Region " Constants "

    ' UTM campaign for the shop links. The medium is supplied by the caller
    ' ("arena-launch" or "world-tile").
    Private Const ShopBoxRemote As String = "https://shop.bratenia.example/product/box-remote/"
    Private Const UtmCampaign As String = "free-edition"

#End Region

#Region " Fields "

    Private _context As UpgradeContext
    Private _boxDetected As Boolean
    Private _offer1Url As String = ""
    Private _offer2Url As String = ""
    Private _chromeBar As ClassRemoteControlV2ChromeBar

#End Region

#Region " Construction "

    ' Parameterless constructor retained for the designer.
    Public Sub New()
        InitializeComponent()
        ' In the designer host only InitializeComponent runs, so the designer shows the plain
        ' layout with no chrome bar or theme.
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            InitializeV2Shell()
        End If
    End Sub

    ' Real constructor. Selects layout offers from the context.
    Public Sub New(context As UpgradeContext, boxDetected As Boolean)
        InitializeComponent()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ' Both fields are stored before ApplyContext runs, because ApplyContext reads _context
            ' and SetCwOffers reads _boxDetected.
            _context = context
            _boxDetected = boxDetected
            InitializeV2Shell()
            LoadBoxPhoto()
            ' ApplyContext comes after InitializeV2Shell because setting Me.Text raises
            ' OnTextChanged, which copies the title to the chrome bar only once the bar exists.
            ApplyContext()
        End If
    End Sub

    ''' <summary>
    ''' ArenaLaunch selects the "arena-launch" UTM medium, and every other value selects
    ''' "world-tile".
    ''' </summary>
    Public Enum UpgradeContext As Integer
        RemoteWorld = 0
        CwWorld = 1
        Operate = 2
        ArenaLaunch = 3
    End Enum

#End Region

#Region " Run-gate helper "

    ' Shows the upgrade card modally inside a Using. No return value -- the
    ' caller continues regardless of how the user dismisses the card.
    Public Shared Sub ShowCard(owner As IWin32Window, context As UpgradeContext, boxDetected As Boolean)
        ' Any exception from building or showing the card is caught and dropped, so the caller
        ' goes on as if the card had been dismissed.
        Try
            Using dlg As New FormUpgrade(context, boxDetected)
                If owner Is Nothing Then
                    dlg.ShowDialog()
                Else
                    dlg.ShowDialog(owner)
                End If
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ' Builds the shop URL for an offer: language and app UTM attribution.
    Public Shared Function BuildShopUrl(productUrl As String, utmMedium As String) As String
        ' For example, ShopCwSuiteLicense with medium "world-tile" gives the product URL followed
        ' by "?lang=en&utm_source=app&utm_medium=world-tile&utm_campaign=free-edition". The medium
        ' is inserted without encoding, so it must already be URL-safe, and the product URL must
        ' not carry its own query string.
        Dim url As String = String.Format("{0}?lang=en&utm_source=app&utm_medium={1}&utm_campaign={2}", productUrl, utmMedium, UtmCampaign)
        Return url
    End Function

#End Region

#Region " Standalone shell "

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar
        _chromeBar.Location = New Point(0, 0)
        ' The bar sits at the top, 40 px tall and as wide as the client area, and the anchor
        ' stretches it when the width changes.
        _chromeBar.Size = New Size(Me.ClientSize.Width, 40)
        _chromeBar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        _chromeBar.BrandText = "BRATENIA"
        Me.Controls.Add(_chromeBar)
        ' BringToFront keeps the bar above any designer controls that overlap the top 40 px.
        _chromeBar.BringToFront()
        _chromeBar.StatusText = Me.Text
        ClassBranding.ApplyApplicationIcon(Me)
        ApplyThemeColours()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' The null check is needed because Text can change during InitializeComponent, and in the
        ' designer, before the bar exists.
        If _chromeBar IsNot Nothing Then
            _chromeBar.StatusText = Me.Text
        End If
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ' The colours are applied again after MyBase.OnLoad, so the theme is the last thing
            ' set before the form is shown.
            ApplyThemeColours()
            ' Setting both the minimum and maximum size to the loaded size makes the card
            ' non-resizable.
            Me.MinimumSize = Me.Size
            Me.MaximumSize = Me.Size
        End If
    End Sub

    Private Sub ApplyThemeColours()
        Me.BackColor = ClassRemoteControlV2Theme.PanelBase
        LblTitle.ForeColor = ClassRemoteControlV2Theme.TextStrong
        LblBody.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        LblFootnote.ForeColor = ClassRemoteControlV2Theme.EngravedDim
        BtnOffer1.LedColor = ClassRemoteControlV2Theme.DigitActive
        BtnOffer2.LedColor = ClassRemoteControlV2Theme.DigitActiveB
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            Me.Close()
        End If
    End Sub

#End Region

#Region " Box photo "

    ' Load the BrateNia Box photo from the embedded resource into the PicBox
    Private Sub LoadBoxPhoto()
        Try
            ' The name must match the embedded resource exactly. A missing resource returns
            ' Nothing and leaves PicBox empty.
            Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("bratenia-box.jpg")
                If stream IsNot Nothing Then
                    Using original = Image.FromStream(stream)
                        ' The image is copied into a new Bitmap because an image read from a
                        ' stream needs that stream to stay open. The copy lets both Using blocks
                        ' dispose the stream and the original.
                        PicBox.Image = New Bitmap(original)
                    End Using
                End If
            End Using
        Catch
            ' Box photo failed; the layout still works without it
        End Try
    End Sub

#End Region

#Region " Context-aware content "

    Private Sub ApplyContext()
        Dim medium As String
        If _context = UpgradeContext.ArenaLaunch Then
            medium = "arena-launch"
        Else
            medium = "world-tile"
        End If

        Select Case _context
            Case UpgradeContext.RemoteWorld
                Me.Text = "Remote license"
                LblTitle.Text = "REMOTE WORLD"
                LblBody.Text = "REMOTE WORLD needs the Remote license. Operate your own station over the Internet with audio, radio control, CW and PTT, from Windows, a browser or your phone."
                ' This is the only context with one offer. Passing Nothing as offer2 hides the
                ' second button.
                Dim boxRemoteOffer = ("BOX + REMOTE", "Includes the first year of Remote Host Connect", ShopBoxRemote)
                SetOffers(boxRemoteOffer, Nothing, medium)

            Case UpgradeContext.CwWorld
                Me.Text = "CW Suite license"
                LblTitle.Text = "CW WORLD"
                LblBody.Text = "CW WORLD needs the CW Suite license: Morse lessons, Advanced Trainer, RufzXP, pile-up training, TX analysis, Paddle Analyzer, Morse Chat, Morse games and other cool stuff."
                SetCwOffers(medium)

            Case UpgradeContext.Operate
                Me.Text = "CW Suite or Remote license"
                LblTitle.Text = "OPERATE"
                LblBody.Text = "OPERATE needs a CW Suite or Remote license. It holds the standalone station tools: TX Decoder, Audio Decoder, Keyer and DX Cluster."
                SetCwOffers(medium)

            Case UpgradeContext.ArenaLaunch
                Me.Text = "DX Arena"
                LblTitle.Text = "DX ARENA IS FREE"
                LblBody.Text = "Every contest and every mode. DX Arena exists because people buy the BrateNia Box and the CW Suite. The Box brings your paddle into the Arena, with sidetone from the Box. The CW Suite adds TX analysis, the Paddle Analyzer, RufzXP, pile-up training, Morse Chat, Morse games and other cool stuff."
                SetCwOffers(medium)
                ' Only the arena context renames the continue button. This call must follow
                ' SetCwOffers, since it changes only the continue button and footnote layout.
                SetContinueCaption("CONTINUE TO DX ARENA")
        End Select

    End Sub

    ' Widens the CONTINUE button for its longer arena caption, keeping its right
    ' edge and shrinking the footnote so it keeps its current gap to the button.
    Private Sub SetContinueCaption(caption As String)
        ' The right edge and the gap are read before the width changes. Example: Left 400 and
        ' Width 120 give Right 520; with the footnote ending at 390 the gap is 10. If the caption
        ' needs 180, Left becomes 340 and the footnote's width becomes 330 minus its Left.
        Dim anchorRight As Integer = BtnContinue.Right
        Dim gap As Integer = BtnContinue.Left - LblFootnote.Right
        BtnContinue.Caption = caption
        Using f As New Font("Segoe UI", 9F, FontStyle.Bold, GraphicsUnit.Point)
            ' The 40 px pads the measured text. The button only grows and never shrinks below its
            ' designer width.
            Dim needed As Integer = TextRenderer.MeasureText(caption, f).Width + 40
            If needed > BtnContinue.Width Then BtnContinue.Width = needed
        End Using
        BtnContinue.Left = anchorRight - BtnContinue.Width
        ' Math.Max stops the width going negative when the widened button reaches past the
        ' footnote's left edge.
        LblFootnote.Width = Math.Max(0, BtnContinue.Left - gap - LblFootnote.Left)
    End Sub

    ' Sets the two CW offers: the license first when a Box is detected,
    ' otherwise the Box first.
    Private Sub SetCwOffers(medium As String)
        Dim boxOffer = ("BOX + CW SUITE", "One Box and the perpetual CW Suite license", ShopBoxCwSuite)
        Dim licenseOffer = ("CW SUITE LICENSE", "For an existing Box, or keyboard-only training", ShopCwSuiteLicense)

        ' When boxDetected is true, the license-only offer takes the first button; otherwise the
        ' Box bundle comes first.
        If _boxDetected Then
            SetOffers(licenseOffer, boxOffer, medium)
        Else
            SetOffers(boxOffer, licenseOffer, medium)
        End If
    End Sub

    ' Fills the offer faces and their shop URLs. offer2 is hidden (and
    ' offer 1 re-centred) when a single offer applies.
    Private Sub SetOffers(offer1 As (String, String, String), offer2 As (String, String, String)?, medium As String)
        BtnOffer1.Caption = offer1.Item1
        BtnOffer1.SubCaption = offer1.Item2
        _offer1Url = BuildShopUrl(offer1.Item3, medium)

        ' The offer is a nullable tuple, so Nothing arrives with HasValue False.
        If offer2.HasValue Then
            BtnOffer2.Visible = True
            BtnOffer2.Caption = offer2.Value.Item1
            BtnOffer2.SubCaption = offer2.Value.Item2
            _offer2Url = BuildShopUrl(offer2.Value.Item3, medium)
        Else
            BtnOffer2.Visible = False
            ' The URL is cleared so a hidden button cannot open an earlier offer; OpenExternal
            ' ignores an empty URL.
            _offer2Url = ""
            ' Integer division centres the button; for example, a client width of 600 and a button
            ' width of 200 give Left 200.
            BtnOffer1.Left = (Me.ClientSize.Width - BtnOffer1.Width) \ 2
        End If
    End Sub

#End Region

#Region " Buttons "

    Private Sub BtnOffer1_Click(sender As Object, e As EventArgs) Handles BtnOffer1.Click
        OpenExternal(_offer1Url)
    End Sub

    Private Sub BtnOffer2_Click(sender As Object, e As EventArgs) Handles BtnOffer2.Click
        OpenExternal(_offer2Url)
    End Sub

    Private Sub BtnContinue_Click(sender As Object, e As EventArgs) Handles BtnContinue.Click
        Me.Close()
    End Sub

    Private Shared Sub OpenExternal(url As String)
        ' An empty or whitespace URL, as with a hidden second offer, does nothing.
        If String.IsNullOrWhiteSpace(url) Then Return
        Try
            ' UseShellExecute True makes the shell open the URL in the default browser; without
            ' it, starting a URL as a process fails on newer .NET. Launch errors are caught and
            ' ignored.
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
End Namespace
