Namespace CW1
''' <summary>
''' A message box in the console look: chrome bar with the caption, a drawn icon, the message and
''' rig buttons for the MessageBoxButtons set, right-aligned. Each button closes the box with its
''' DialogResult; Esc gives Cancel (or No, or OK when that is the only way out).
''' </summary>
Public Class FormThemedMessageBox
    Inherits ClassRemoteControlV2FormBase

    Private Const EdgeMargin As Integer = 20
    Private Const ButtonHeight As Integer = 34
    Private Const IconSize As Integer = 32

    Private ReadOnly _icon As MessageBoxIcon

    ''' <param name="button1Text">Caption of the first button instead of its standard one; Nothing keeps it.</param>
    Public Sub New(owner As IWin32Window, text As String, caption As String, buttons As MessageBoxButtons,
                   icon As MessageBoxIcon, defaultButton As MessageBoxDefaultButton,
                   button1Text As String, button2Text As String, button3Text As String)
        _icon = icon
        Me.Text = If(caption, "")
        Sizable = False
        Maximizable = False
        ShowInTaskbar = False
        KeyPreview = True
        StartPosition = If(owner Is Nothing, FormStartPosition.CenterScreen, FormStartPosition.CenterParent)
        Padding = New Padding(3, 46, 3, 3)

        Dim chrome As New ClassRemoteControlV2ChromeBar() With {.BrandText = Me.Text, .ShowMinimize = False, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Dim textLeft = EdgeMargin + If(icon = MessageBoxIcon.None, 0, IconSize + 14)
        Dim message As New Label() With {.Text = If(text, ""), .ForeColor = ClassRemoteControlV2Theme.TextPrimary, .BackColor = Color.Transparent,
                                         .Font = New Font("Segoe UI", 10.0F), .Location = New Point(textLeft, 46 + EdgeMargin)}
        ' Wrapped at 480 px; the label is sized to the wrapped text.
        Dim preferred = TextRenderer.MeasureText(message.Text, message.Font, New Size(480, 0), TextFormatFlags.WordBreak)
        message.Size = New Size(preferred.Width + 4, preferred.Height + 4)
        Controls.Add(message)

        Dim results = ResultsFor(buttons)
        Dim captions = {button1Text, button2Text, button3Text}
        Dim rowButtons As New List(Of ClassRemoteControlV2RigButton)
        For i = 0 To results.Length - 1
            Dim result = results(i)
            Dim b As New ClassRemoteControlV2RigButton() With {.Caption = If(captions(i), result.ToString().ToUpperInvariant()),
                                                                .ShowActiveLed = False, .Size = New Size(96, ButtonHeight), .DialogResult = result}
            rowButtons.Add(b)
            Controls.Add(b)
        Next

        Dim contentBottom = Math.Max(46 + EdgeMargin + preferred.Height, 46 + EdgeMargin + If(icon = MessageBoxIcon.None, 0, IconSize))
        Dim rowWidth = rowButtons.Count * 96 + (rowButtons.Count - 1) * 8
        ClientSize = New Size(Math.Max(textLeft + preferred.Width + EdgeMargin, rowWidth + 2 * EdgeMargin), contentBottom + EdgeMargin + ButtonHeight + EdgeMargin)
        Dim x = ClientSize.Width - EdgeMargin - rowWidth
        For Each b In rowButtons
            b.Location = New Point(x, ClientSize.Height - EdgeMargin - ButtonHeight)
            x += 104
        Next
        chrome.Size = New Size(ClientSize.Width, 40)
        Controls.Add(chrome)

        Dim defaultIndex = Math.Min(rowButtons.Count - 1, CInt(defaultButton) \ &H100)
        AcceptButton = rowButtons(defaultIndex)
        ActiveControl = rowButtons(defaultIndex)
        Dim escape = results.FirstOrDefault(Function(r) r = DialogResult.Cancel)
        If escape = DialogResult.None Then escape = results.FirstOrDefault(Function(r) r = DialogResult.No)
        If escape = DialogResult.None AndAlso results.Length = 1 Then escape = results(0)
        If escape <> DialogResult.None Then CancelButton = rowButtons(Array.IndexOf(results, escape))
    End Sub

    Private Shared Function ResultsFor(buttons As MessageBoxButtons) As DialogResult()
        Select Case buttons
            Case MessageBoxButtons.OKCancel : Return {DialogResult.OK, DialogResult.Cancel}
            Case MessageBoxButtons.YesNo : Return {DialogResult.Yes, DialogResult.No}
            Case MessageBoxButtons.YesNoCancel : Return {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
            Case MessageBoxButtons.RetryCancel : Return {DialogResult.Retry, DialogResult.Cancel}
            Case MessageBoxButtons.AbortRetryIgnore : Return {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
            Case Else : Return {DialogResult.OK}
        End Select
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _icon = MessageBoxIcon.None Then Return
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim colour As Color, glyph As String
        Select Case _icon
            Case MessageBoxIcon.Error : colour = ClassRemoteControlV2Theme.LedRedOn : glyph = "×"
            Case MessageBoxIcon.Warning : colour = ClassRemoteControlV2Theme.LedAmberOn : glyph = "!"
            Case MessageBoxIcon.Question : colour = ClassRemoteControlV2Theme.DigitActiveB : glyph = "?"
            Case Else : colour = ClassRemoteControlV2Theme.DigitActiveB : glyph = "i"
        End Select
        Dim circle As New Rectangle(EdgeMargin, 46 + EdgeMargin, IconSize, IconSize)
        Using ring As New Pen(colour, 2.0F), glyphFont As New Font("Segoe UI", 14.0F, FontStyle.Bold)
            g.DrawEllipse(ring, circle)
            TextRenderer.DrawText(g, glyph, glyphFont, circle, colour, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        End Using
    End Sub

End Class
End Namespace
