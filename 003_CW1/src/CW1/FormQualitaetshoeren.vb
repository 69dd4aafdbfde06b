Namespace CW1
''' <summary>
''' Quality RX: a text of five-character groups is played once at the chosen speed, the copy is
''' typed in and scored against it, character by character. The newcomer setting spaces the
''' characters wider (Farnsworth); the competition setting keeps them at full speed.
''' </summary>
Public Class FormQualitaetshoeren
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>A copy evaluated after its text was played.</summary>
    Public Event AttemptCompleted As EventHandler(Of ListeningAttemptCompletedEventArgs)

    Private Const TextCount As Integer = 5
    Private Const GroupsPerText As Integer = 20

    Private ReadOnly _wideSpacing As Boolean
    Private ReadOnly _player As New ClassMorsePlayer()
    Private _played As Boolean
    Friend ReadOnly CmbText As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(16, 56), .Width = 200}
    Friend ReadOnly NudWpm As New NumericUpDown With {.Minimum = 5, .Maximum = 60, .Value = 20, .Location = New Point(232, 56), .Width = 70}
    Friend ReadOnly BtnPlay As New Button With {.Text = "Play", .Location = New Point(320, 54), .Width = 90}
    Friend ReadOnly BtnEvaluate As New Button With {.Text = "Evaluate", .Location = New Point(420, 54), .Width = 90}
    Friend ReadOnly TxtCopy As New TextBox With {.Multiline = True, .Location = New Point(16, 96), .Size = New Size(588, 200), .CharacterCasing = CharacterCasing.Upper, .Font = New Font(FontFamily.GenericMonospace, 12.0F)}
    Friend ReadOnly LblResult As New Label With {.Location = New Point(16, 306), .Size = New Size(588, 60)}

    Public Sub New()
        Me.New(False)
    End Sub

    Public Sub New(newcomer As Boolean)
        Me.New(If(newcomer, "Quality RX (Newcomer)", "Quality RX (Competition)"), newcomer)
    End Sub

    ''' <summary>The window with its title; wideSpacing plays the characters Farnsworth-spaced.</summary>
    Protected Sub New(title As String, wideSpacing As Boolean)
        _wideSpacing = wideSpacing
        Text = title
        ClientSize = New Size(620, 380)
        BackColor = ClassRemoteControlV2Theme.Surface
        LblResult.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Controls.AddRange(New Control() {CmbText, NudWpm, BtnPlay, BtnEvaluate, TxtCopy, LblResult})
        AddHandler BtnPlay.Click, AddressOf BtnPlay_Click
        AddHandler BtnEvaluate.Click, AddressOf BtnEvaluate_Click
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = Text.ToUpperInvariant()}
        Controls.Add(chromeBar)
        checkIfTextsExistAndIfNotCreateTexts()
        For Each file In TextFiles()
            CmbText.Items.Add(IO.Path.GetFileNameWithoutExtension(file))
        Next
        If CmbText.Items.Count > 0 Then CmbText.SelectedIndex = 0
    End Sub

    Private Shared Function TextPath(index As Integer) As String
        Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "Texts", "QualityRX", $"text{index}.txt")
    End Function

    ''' <summary>The texts to choose from.</summary>
    Protected Overridable Function TextFiles() As List(Of String)
        Return Enumerable.Range(1, TextCount).Select(AddressOf TextPath).Where(AddressOf IO.File.Exists).ToList()
    End Function

    ''' <summary>Writes the practice texts (mixed groups) that are not there yet.</summary>
    Public Overridable Sub checkIfTextsExistAndIfNotCreateTexts()
        Try
            Dim rnd As New Random()
            For i = 1 To TextCount
                Dim path = TextPath(i)
                If IO.File.Exists(path) Then Continue For
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
                IO.File.WriteAllText(path, ClassTexts.GenerateGroups(ClassTxScoring.HstCharacterSet("Mixed"), GroupsPerText, rnd))
            Next
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    Friend Function CurrentText() As String
        Dim files = TextFiles()
        If CmbText.SelectedIndex < 0 OrElse CmbText.SelectedIndex >= files.Count Then Return ""
        Return IO.File.ReadAllText(files(CmbText.SelectedIndex)).Trim()
    End Function

    Private Async Sub BtnPlay_Click(sender As Object, e As EventArgs)
        BtnPlay.Enabled = False
        TxtCopy.Clear()
        LblResult.Text = "Copy what you hear."
        Dim wpm = CInt(NudWpm.Value)
        _played = True
        Try
            Await _player.PlayTextAsync(CurrentText(), wpm, If(_wideSpacing, Math.Max(5, wpm * 2 \ 3), -1), False)
        Catch ex As Exception
            LblResult.Text = "Playback failed: " & ex.Message
        Finally
            If Not IsDisposed Then BtnPlay.Enabled = True
        End Try
    End Sub

    ''' <summary>Scores the copy: each sent character missed, wrong or extra is an error.</summary>
    Friend Sub BtnEvaluate_Click(sender As Object, e As EventArgs)
        Dim reference = CurrentText()
        Dim result = New TextComparer().Compare(reference, TxtCopy.Text, False, Nothing, True)
        Dim total = Math.Max(1, result.ReferenceNonSpaceCount)
        Dim percent = Math.Max(0, total - result.Errors) * 100 \ total
        LblResult.Text = $"Errors: {result.Errors} of {result.ReferenceNonSpaceCount} characters · " &
                         $"{percent} %{Environment.NewLine}Sent: {reference}"
        If Not _played Then Return
        _played = False
        RaiseEvent AttemptCompleted(Me, New ListeningAttemptCompletedEventArgs With {.SimilarityPercent = percent,
            .Wpm = CInt(NudWpm.Value), .Frequency = CInt(_player.Frequency)})
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        _player.StopPlayback()
        MyBase.OnFormClosing(e)
    End Sub

End Class
End Namespace
