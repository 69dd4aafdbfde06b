' Shows a modal welcome card that lets the user pick a starting path, and returns that pick
' together with the "don't show again" checkbox. ShowCard creates the form, stores the caller's
' async Box search, shows the form modally and reads Choice once it closes. The Box button runs
' that search. While it runs, a searching flag disables the controls, blocks user closing and
' makes CloseWith ignore picks. A Licensed result closes the card; other results show status text,
' and SeveralPorts or BoxSwitchedOff turn the button into one that opens settings.
Imports System.ComponentModel
Imports CW1

Namespace CW1
    Public Class FormWelcome
        Inherits ClassRemoteControlV2FormBase

        ''' <summary>
        ''' The chrome bar and theme are skipped inside the designer host, so design-time views keep
        ''' only the designer-created controls.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            InitializeComponent()
            If Not ClassDesignerHelper.IsInDesignerHost() Then
                InitializeV2Shell()
            End If
        End Sub

        Public Enum WelcomeChoice
            None
            License
            Arena
            Remote
            BoxLicensed
            BoxSettings
        End Enum

        Public Enum BoxFindOutcome
            Licensed
            FoundNoLicense
            LicenseServerUnreachable
            NotFound
            SeveralPorts
            BoxSwitchedOff
            FoundNotConfigured
            FoundOnDifferentPort
        End Enum

        ''' <summary>
        ''' This text is both the default status and a marker: ApplyStatusColour dims the status
        ''' label only while its text equals this constant.
        ''' </summary>
        Private Const HomeScreenNote As String = "You find all of this again on the home screen."
        Private Const FindCaption As String = "FIND MY BOX  ›"
        Private Const SettingsCaption As String = "BOX SETTINGS  ›"

        Private _chromeBar As ClassRemoteControlV2ChromeBar
        Private _findBox As Func(Of Task(Of BoxFindOutcome))
        Private _searching As Boolean
        ''' <summary>
        ''' Set after a failed search. While it is true, the next Box click closes with BoxSettings
        ''' instead of searching again.
        ''' </summary>
        Private _boxButtonOpensSettings As Boolean

        ''' <summary>
        ''' Stays None unless CloseWith assigns it, so closing through the title bar reports None.
        ''' </summary>
        Public ReadOnly Property Choice As WelcomeChoice = WelcomeChoice.None

        ''' <summary>
        ''' Licensed and any unlisted value reach Case Else. SetStatus treats that result as no
        ''' message and shows the home-screen note instead.
        ''' </summary>
        Public Shared Function OutcomeText(outcome As BoxFindOutcome) As String
            Select Case outcome
                Case BoxFindOutcome.FoundNoLicense
                    Return "Box found and connected. No license came with this Box. If you have a license code, enter it."
                Case BoxFindOutcome.LicenseServerUnreachable
                    Return "Box found and connected. The license check needs the Internet: connect, then try again."
                Case BoxFindOutcome.NotFound
                    Return "No Box found. Check the USB cable and that the Box is switched on, then try again."
                Case BoxFindOutcome.SeveralPorts
                    Return "Several USB serial devices could be your Box. OpenShack does not try them on its own: choose the port of your Box in OpenShack Box Settings."
                Case BoxFindOutcome.BoxSwitchedOff
                    Return "The Box is switched off in OpenShack Box Settings (Do not use OpenShack Box)."
                Case BoxFindOutcome.FoundNotConfigured
                    Return "A Box answered, but OpenShack is not set up to use it yet."
                Case BoxFindOutcome.FoundOnDifferentPort
                    Return "The Box answered on another port than the one saved in OpenShack Box Settings."
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' Any exception while building or showing the dialog is swallowed, and the caller gets
        ''' (None, False). The result is read inside the Using block, before the form is disposed. A
        ''' Nothing owner shows an unowned dialog.
        ''' </summary>
        Public Shared Function ShowCard(owner As IWin32Window,
                                        findBox As Func(Of Task(Of BoxFindOutcome))) As (Choice As WelcomeChoice, DontShowAgain As Boolean)
            Try
                Using dlg As New FormWelcome()
                    dlg._findBox = findBox
                    If owner Is Nothing Then
                        dlg.ShowDialog()
                    Else
                        dlg.ShowDialog(owner)
                    End If
                    Return (dlg.Choice, dlg.ChkDontShow.Checked)
                End Using
            Catch ex As Exception
            End Try
            Return (WelcomeChoice.None, False)
        End Function

        Private Sub InitializeV2Shell()
            ' The bar is 40 pixels high, starts as wide as the client area and keeps that width
            ' through its left and right anchors.
            _chromeBar = New ClassRemoteControlV2ChromeBar() With {
                .Location = New Point(0, 0),
                .Size = New Size(ClientSize.Width, 40),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
                .BrandText = "OPENSHACK"}

            Controls.Add(_chromeBar)
            ' Brought to the front so it draws over any designer-placed control along the top
            ' edge.
            _chromeBar.BringToFront()
            _chromeBar.StatusText = Text

            ClassBranding.ApplyApplicationIcon(Me)
            ApplyThemeColours()
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            If Not ClassDesignerHelper.IsInDesignerHost() Then
                ApplyThemeColours()
                ' Setting the minimum and maximum to the current size stops the card from being
                ' resized.
                MinimumSize = Size
                MaximumSize = Size
            End If
        End Sub

        Private Sub ApplyThemeColours()
            BackColor = ClassRemoteControlV2Theme.PanelBase
            LblTitle.ForeColor = ClassRemoteControlV2Theme.TextStrong
            LblIntro.ForeColor = ClassRemoteControlV2Theme.TextPrimary
            ChkDontShow.ForeColor = ClassRemoteControlV2Theme.TextPrimary

            For Each label As Label In {LblBoxTitle, LblLicenseTitle, LblArenaTitle, LblRemoteTitle}
                label.ForeColor = ClassRemoteControlV2Theme.TextCardTitle
            Next

            For Each label As Label In {LblBoxBody, LblLicenseBody, LblArenaBody, LblRemoteBody}
                label.ForeColor = ClassRemoteControlV2Theme.TextPrimary
            Next

            ' Each card button gets its own LED colour so the four paths look different.
            BtnBox.LedColor = ClassRemoteControlV2Theme.LedGreenOn
            BtnLicense.LedColor = ClassRemoteControlV2Theme.EngravedLight
            BtnArena.LedColor = ClassRemoteControlV2Theme.DigitActive
            BtnRemote.LedColor = ClassRemoteControlV2Theme.DigitActiveB

            ApplyStatusColour()
        End Sub

        Private Sub ApplyStatusColour()
            LblStatus.ForeColor = If(LblStatus.Text = HomeScreenNote,
                                     ClassRemoteControlV2Theme.EngravedDim,
                                     ClassRemoteControlV2Theme.TextStrong)
        End Sub

        Private Sub SetStatus(message As String)
            LblStatus.Text = If(String.IsNullOrEmpty(message), HomeScreenNote, message)
            ApplyStatusColour()
        End Sub

        ''' <summary>
        ''' Picks made during a search are dropped, which keeps the card open until the search
        ''' settles. The assignment writes the auto-property's backing field because Choice is
        ''' read-only.
        ''' </summary>
        Private Sub CloseWith(picked As WelcomeChoice)
            If _searching Then
                Return
            End If

            _Choice = picked
            Close()
        End Sub

        ''' <summary>
        ''' Every button and the checkbox are disabled. Escape still reaches CloseWith, which
        ''' ignores it while the flag is set.
        ''' </summary>
        Private Sub SetSearching(searching As Boolean)
            _searching = searching
            For Each control As Control In {BtnBox, BtnLicense, BtnArena, BtnRemote, BtnHome, ChkDontShow}
                control.Enabled = Not searching
            Next

            Cursor = If(searching, Cursors.WaitCursor, Cursors.Default)
        End Sub

        Private Sub BtnLicense_Click(sender As Object, e As EventArgs) Handles BtnLicense.Click
            CloseWith(WelcomeChoice.License)
        End Sub

        Private Sub BtnArena_Click(sender As Object, e As EventArgs) Handles BtnArena.Click
            CloseWith(WelcomeChoice.Arena)
        End Sub

        Private Sub BtnRemote_Click(sender As Object, e As EventArgs) Handles BtnRemote.Click
            CloseWith(WelcomeChoice.Remote)
        End Sub

        Private Sub BtnHome_Click(sender As Object, e As EventArgs) Handles BtnHome.Click
            CloseWith(WelcomeChoice.None)
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Only user closes are cancelled during a search. Closes for other reasons, such as
            ' the owner or the application closing, still go ahead.
            If _searching AndAlso e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
            End If
            MyBase.OnFormClosing(e)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Escape Then
                e.Handled = True
                CloseWith(WelcomeChoice.None)
            End If
        End Sub

        ''' <summary>
        ''' Async Sub: the UI thread stays free while the search runs, and the code after Await
        ''' resumes on it.
        ''' </summary>
        Private Async Sub BtnBox_Click(sender As Object, e As EventArgs) Handles BtnBox.Click
            If _searching Then
                Return
            End If

            If _boxButtonOpensSettings Then
                CloseWith(WelcomeChoice.BoxSettings)
                Return
            End If

            If _findBox Is Nothing Then
                Return
            End If

            SetSearching(True)
            SetStatus("Looking for your Box…")
            Dim outcome As BoxFindOutcome
            ' A search that throws is shown as NotFound, so the user sees the cable hint instead
            ' of an error.
            Try
                outcome = Await _findBox()
            Catch ex As Exception
                outcome = BoxFindOutcome.NotFound
            End Try

            ' The form can be closed and disposed during the Await for a reason other than the
            ' user. In that case no control may be touched.
            If IsDisposed Then
                Return
            End If

            ' Searching is cleared first because CloseWith would otherwise ignore the BoxLicensed
            ' pick below.
            SetSearching(False)

            If outcome = BoxFindOutcome.Licensed Then
                CloseWith(WelcomeChoice.BoxLicensed)
            Else
                ' For example, SeveralPorts sets the flag, changes the caption to the settings
                ' text and shows the port advice, so the next click closes with BoxSettings.
                ' NotFound leaves the flag false and the caption on FIND, so the user can try
                ' again.
                _boxButtonOpensSettings = outcome = BoxFindOutcome.SeveralPorts OrElse outcome = BoxFindOutcome.BoxSwitchedOff
                BtnBox.Caption = If(_boxButtonOpensSettings, SettingsCaption, FindCaption)
                SetStatus(OutcomeText(outcome))
            End If
        End Sub
    End Class
End Namespace
