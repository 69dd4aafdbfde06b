Namespace CW1
''' <summary>The result analysis of a comparison: the counts and the step-by-step alignment of
''' the keyed text against the reference.</summary>
Public Class FormAlignment
    Inherits ClassRemoteControlV2FormBase

    Friend ReadOnly TxtDetails As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False,
        .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 10.0F)}

    Public Sub New()
        Text = "Result analysis"
        ClientSize = New Size(720, 480)
        Padding = New Padding(8, 44, 8, 8)
        Controls.Add(TxtDetails)
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "RESULT ANALYSIS"}
        Controls.Add(chromeBar)
    End Sub

    ''' <summary>Shows the comparison of the keyed text (and the reference, when given); False
    ''' when there is no comparison to show.</summary>
    Public Function ShowResult(result As CompareResult, keyed As String, reference As String) As Boolean
        If result Is Nothing Then Return False
        Dim lines As New List(Of String)
        If Not String.IsNullOrEmpty(reference) Then lines.Add("Reference: " & reference)
        lines.Add("Keyed:     " & keyed)
        lines.Add($"Matched {result.MatchedCount} · errors {result.Errors} (wrong {result.Mismatches}, missing {result.Missing}, extra {result.Extra}) · " &
                  $"last correct position {result.LastCorrectPosition} · corrections {result.Corrections}")
        lines.Add("")
        lines.Add(result.AlignmentDetails)
        TxtDetails.Text = String.Join(Environment.NewLine, lines)
        Show()
        Return True
    End Function

End Class
End Namespace
