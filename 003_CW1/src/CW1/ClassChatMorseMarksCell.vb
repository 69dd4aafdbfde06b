Namespace CW1
''' <summary>
''' A chat text cell that draws Morse written as dots and dashes (a word such as "-.-." of two or
''' more marks) as real marks with <see cref="ClassMorsePatternPainter"/>; the other words are
''' drawn as text, wrapped to the cell width. Cells without such a word paint as plain text.
''' </summary>
Public Class ClassChatMorseMarksCell
    Inherits DataGridViewTextBoxCell

    Friend Shared Function IsMorseWord(word As String) As Boolean
        Return word.Length >= 2 AndAlso word.All(Function(c) c = "."c OrElse c = "-"c)
    End Function

    Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer,
                                  cellState As DataGridViewElementStates, value As Object, formattedValue As Object,
                                  errorText As String, cellStyle As DataGridViewCellStyle,
                                  advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
        Dim text As String = If(TryCast(formattedValue, String), "")
        Dim words = text.Split(" "c)
        If Not words.Any(AddressOf IsMorseWord) OrElse (paintParts And DataGridViewPaintParts.ContentForeground) = 0 Then
            MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
            Return
        End If
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle,
                     paintParts And Not DataGridViewPaintParts.ContentForeground)

        Dim selected = (cellState And DataGridViewElementStates.Selected) <> 0
        Dim colour = If(selected, cellStyle.SelectionForeColor, cellStyle.ForeColor)
        Dim area = Rectangle.Inflate(cellBounds, -3, -2)
        Dim unit = ClassMorsePatternPainter.UnitForFont(cellStyle.Font)
        Dim lineHeight = TextRenderer.MeasureText("Ag", cellStyle.Font).Height
        Dim space = TextRenderer.MeasureText(" ", cellStyle.Font, Size.Empty, TextFormatFlags.NoPadding).Width + unit
        Dim x As Single = area.X, y As Single = area.Y
        Dim oldClip = graphics.Clip
        graphics.SetClip(cellBounds)
        Using brush As New SolidBrush(colour)
            For Each word In words
                Dim isMorse = IsMorseWord(word)
                Dim w As Single = If(isMorse, ClassMorsePatternPainter.PatternWidth(word, unit),
                                     TextRenderer.MeasureText(word, cellStyle.Font, Size.Empty, TextFormatFlags.NoPadding).Width)
                If x > area.X AndAlso x + w > area.Right Then
                    x = area.X
                    y += lineHeight
                End If
                If isMorse Then
                    ClassMorsePatternPainter.Draw(graphics, word, x, y + lineHeight / 2.0F, unit, brush)
                Else
                    TextRenderer.DrawText(graphics, word, cellStyle.Font, New Point(CInt(x), CInt(y)), colour, TextFormatFlags.NoPadding)
                End If
                x += w + space
            Next
        End Using
        graphics.Clip = oldClip
        oldClip.Dispose()
    End Sub

End Class
End Namespace
