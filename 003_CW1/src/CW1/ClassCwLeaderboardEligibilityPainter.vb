' Paints a status block at a given vertical offset: a divider inset 8 pixels from each panel edge,
' a title below it, and detail text held to two lines.
Namespace CW1
Public NotInheritable Class ClassCwLeaderboardEligibilityPainter

    ''' <summary>
    ''' The private constructor stops instances, so Draw is called through the class.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub Draw(g As Graphics,
                           panelWidth As Integer,
                           statusY As Integer,
                           titleFont As Font,
                           detailFont As Font,
                           title As String,
                           detail As String,
                           titleColor As Color)

        Using divPen As New Pen(Color.FromArgb(35, 50, 90))
            g.DrawLine(divPen, 8, statusY, panelWidth - 8, statusY)
        End Using

        Using tBrush As New SolidBrush(titleColor)
            g.DrawString(title, titleFont, tBrush, 8, statusY + 7)
        End Using

        ' Two detail-line heights plus 2 pixels; LineLimit draws only whole lines that fit, so at
        ' most two appear.
        Dim twoLineH = CSng(detailFont.GetHeight(g) * 2 + 2)
        Using dBrush As New SolidBrush(Color.FromArgb(150, 165, 200))
            Using sf As New StringFormat With {.Trimming = StringTrimming.EllipsisWord,
                                                .FormatFlags = StringFormatFlags.LineLimit}
                ' Width is panelWidth minus 16, which keeps the 8-pixel margins on both sides.
                g.DrawString(detail, detailFont, dBrush,
                             New RectangleF(8, statusY + 25, panelWidth - 16, twoLineH),
                             sf)
            End Using
        End Using
    End Sub

End Class
End Namespace
