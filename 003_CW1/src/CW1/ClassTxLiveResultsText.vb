Imports System.Globalization
Imports System.Text

Namespace CW1
''' <summary>
''' Renders a <see cref="TxLiveResults"/> snapshot as monospaced text: the tiles, a sheet of the
''' groups drawn as cells between box-drawing rules, and an events listing.
''' </summary>
Public NotInheritable Class ClassTxLiveResultsText
    Private Const MinCellWidth As Integer = 16

    ''' <summary>
    ''' No instances are made; the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Lays the results out as text.  Only as much of the sheet as has been reached is drawn; the
    ''' events follow it.
    ''' </summary>
    Public Shared Function Render(results As TxLiveResults) As String
        If results Is Nothing Then
            Return ""
        End If
        Dim textValue As New StringBuilder
        AppendTiles(textValue, results.Tiles)
        textValue.AppendLine()
        AppendSheet(textValue, results)
        textValue.AppendLine()
        AppendEvents(textValue, results.Events)
        Return textValue.ToString()
    End Function

    ''' <summary>Lines the tiles up in columns of caption and value.</summary>
    Private Shared Sub AppendTiles(textValue As StringBuilder,
                                   tiles As List(Of TxLiveTile))
        If tiles Is Nothing OrElse tiles.Count = 0 Then
            Return
        End If
        ' Each column is three wider than its longest entry, so captions of 5 and 6 characters
        ' give a caption column of 9.
        Dim captionWidth As Integer = tiles.Max(Function(tile) tile.Caption.Length) + 3
        Dim valueWidth As Integer = tiles.Max(Function(tile) tile.Value.Length) + 3
        For Each tile As TxLiveTile In tiles
            AppendTrimmed(textValue,
                          "  " & tile.Caption.PadRight(captionWidth) &
                          tile.Value.PadRight(valueWidth) & tile.Detail)
        Next
    End Sub

    ''' <summary>
    ''' The header, the reference line, the marker line tracing each character's state beneath it
    ''' and the text as keyed, drawn as cells between rules of box-drawing lines, five groups to a
    ''' row, followed by a legend.
    ''' </summary>
    Private Shared Sub AppendSheet(textValue As StringBuilder,
                                   resultsValue As TxLiveResults)
        ' Groups after the last one reached are left off, but unreached groups before it are still
        ' drawn.
        Dim lastIndex As Integer = LastReachedGroup(resultsValue)
        If lastIndex < 0 Then
            textValue.AppendLine("  (nothing sent)")
            Return
        End If
        Dim groups As List(Of TxLiveGroup) = resultsValue.Groups.Take(lastIndex + 1).ToList()
        ' A cell must be wide enough for the reference line.
        Dim cellWidth As Integer = Math.Max(MinCellWidth,
                                            groups.Max(Function(group) group.Reference.Length + 1))
        ' Five groups to a row.
        For start As Integer = 0 To groups.Count - 1 Step 5
            Dim rowGroups As List(Of TxLiveGroup) = groups.Skip(start).Take(5).ToList()
            Dim headers As List(Of List(Of String)) = rowGroups.Select(Function(group) HeaderLines(group, cellWidth)).ToList()
            Dim referenceLines As List(Of String) = rowGroups.Select(Function(group) ReferenceLine(group)).ToList()
            Dim markerLines As List(Of String) = rowGroups.Select(Function(group) MarkerLine(group)).ToList()
            Dim keyed As List(Of List(Of String)) = rowGroups.Select(Function(group) Wrap(SentWords(group), cellWidth)).ToList()
            ' Two wider than a cell, to cover the space AppendCells puts either side of each
            ' entry.
            Dim rule As String = New String("─"c, cellWidth + 2)
            AppendTrimmed(textValue, "  ┌" & String.Join("┬", Enumerable.Repeat(rule, rowGroups.Count)) & "┐")
            AppendCells(textValue, headers, cellWidth)
            AppendCells(textValue, referenceLines.Select(Function(line) New List(Of String) From {line}).ToList(), cellWidth)
            ' The marker row is drawn only when some group in this row of cells has a mark.
            If markerLines.Any(Function(line) line.Trim().Length > 0) Then
                AppendCells(textValue, markerLines.Select(Function(line) New List(Of String) From {line}).ToList(), cellWidth)
            End If
            AppendCells(textValue, keyed, cellWidth)
            AppendTrimmed(textValue, "  └" & String.Join("┴", Enumerable.Repeat(rule, rowGroups.Count)) & "┘")
        Next
        textValue.AppendLine("  x wrong   _ skipped   - not credited (after the 4th error)   | cut: credit ends before it")
        textValue.AppendLine("  ~text~ withdrawn by a correction   <..> prosign as keyed   * unknown sign")
    End Sub

    ''' <summary>
    ''' Draws one row of cells, each a list of one line or more, padded to the given width and
    ''' separated by the rules.  A cell shorter than the others is padded with blank lines so
    ''' that every cell has the same height.
    ''' </summary>
    Private Shared Sub AppendCells(textValue As StringBuilder,
                                   cells As List(Of List(Of String)),
                                   width As Integer)
        ' The tallest cell sets the height. Wrap always returns at least one line, so no cell is
        ' empty.
        For line As Integer = 0 To cells.Max(Function(cell) cell.Count) - 1
            Dim rowText As New StringBuilder("  │")
            For Each cell As List(Of String) In cells
                Dim entry As String = If(line < cell.Count, cell(line), "")
                rowText.Append(" ").Append(entry.PadRight(width)).Append(" │")
            Next
            textValue.AppendLine(rowText.ToString())
        Next
    End Sub

    ''' <summary>The last group that has been reached during sending, or -1 if none has.</summary>
    Private Shared Function LastReachedGroup(resultsValue As TxLiveResults) As Integer
        For index As Integer = resultsValue.Groups.Count - 1 To 0 Step -1
            Dim group As TxLiveGroup = resultsValue.Groups(index)
            ' A group counts as reached once it has keyed text, a correction or any non-zero
            ' character state.
            If group.Sent.Count <= 0 AndAlso group.Corrections <= 0 AndAlso
               Not group.States.Any(Function(state) CInt(state) <> 0) Then
                Continue For
            End If
            Return index
        Next
        Return -1
    End Function

    ''' <summary>The group's number and its corrections and errors, wrapped to fit one cell.</summary>
    Private Shared Function HeaderLines(group As TxLiveGroup,
                                        width As Integer) As List(Of String)
        Dim numberText As String = "#" & group.Number.ToString(CultureInfo.InvariantCulture)
        Dim items As New List(Of String)
        If group.Corrections > 0 Then
            items.Add($"repeat {group.Corrections}")
        End If
        items.AddRange(group.ErrorLabels)
        If group.CutBefore >= 0 Then
            items.Add("cut")
        End If
        Dim itemText As String = String.Join(" ", items)
        If itemText.Length = 0 Then
            Return New List(Of String) From {numberText}
        End If
        ' When everything fits on one line, the items are pushed to the right edge. For example,
        ' at width 16, "#3" and "repeat 2" give "#3", six spaces, then "repeat 2".
        If numberText.Length + 1 + itemText.Length <= width Then
            Return New List(Of String) From {numberText.PadRight(width - itemText.Length) & itemText}
        End If
        ' Otherwise the number takes a line of its own and the items are wrapped beneath it.
        Dim headers As New List(Of String) From {numberText}
        headers.AddRange(Wrap(items, width))
        Return headers
    End Function

    ''' <summary>
    ''' A negative CutBefore means there is no cut. A cut past the end is clamped, so "|" lands at
    ''' the end. For example, "ABCDE" cut at 3 gives "ABC|DE".
    ''' </summary>
    Private Shared Function ReferenceLine(group As TxLiveGroup) As String
        If group.CutBefore < 0 Then
            Return group.Reference
        End If
        Dim splitAt As Integer = Math.Min(group.CutBefore, group.Reference.Length)
        Return group.Reference.Substring(0, splitAt) & "|" & group.Reference.Substring(splitAt)
    End Function

    ''' <summary>
    ''' A mark under each character of the reference line, x wrong, _ skipped and - not credited,
    ''' with a space where the cut stands, trimmed at the last mark.
    ''' </summary>
    Private Shared Function MarkerLine(group As TxLiveGroup) As String
        Dim markers As New StringBuilder
        For index As Integer = 0 To group.Reference.Length - 1
            ' The space here lines up with the "|" in the reference line, so the marks after it
            ' stay under their characters.
            If index = group.CutBefore Then
                markers.Append(" "c)
            End If
            ' Characters beyond the recorded states are treated as Ok and get no mark.
            Dim state As TxLiveCharState =
                If(index < group.States.Count, group.States(index), TxLiveCharState.Ok)
            Select Case state
                Case TxLiveCharState.Wrong
                    markers.Append("x"c)
                Case TxLiveCharState.Skipped
                    markers.Append("_"c)
                Case TxLiveCharState.Uncredited
                    markers.Append("-"c)
                Case Else
                    markers.Append(" "c)
            End Select
        Next
        ' A line with no marks trims to empty, which lets AppendSheet drop the marker row.
        Return markers.ToString().TrimEnd()
    End Function

    ''' <summary>The keyed text: withdrawn pieces in tildes as words of their own, the rest run together.</summary>
    Private Shared Function SentWords(group As TxLiveGroup) As List(Of String)
        Dim words As New List(Of String)
        Dim run As New StringBuilder
        For Each piece As TxLiveSentPiece In group.Sent
            ' Withdrawn pieces break the run so that Wrap can move them to a line of their own.
            ' Other pieces join without spaces, so "AB", withdrawn "C", "D" give "AB", "~C~", "D".
            If piece.Kind = TxLiveSentKind.Withdrawn Then
                If run.Length > 0 Then
                    words.Add(run.ToString())
                    run.Clear()
                End If
                words.Add("~" & piece.Text & "~")
            Else
                run.Append(piece.Text)
            End If
        Next
        If run.Length > 0 Then
            words.Add(run.ToString())
        End If
        Return words
    End Function

    ''' <summary>Breaks a run of words over lines no longer than the width.</summary>
    Private Shared Function Wrap(words As List(Of String),
                                 width As Integer) As List(Of String)
        Dim lines As New List(Of String)
        Dim current As New StringBuilder
        For Each word As String In words
            If current.Length > 0 Then
                If current.Length + 1 + word.Length <= width Then
                    current.Append(" "c).Append(word)
                    Continue For
                End If
                ' An oversized word carries on after a space on this line if one still fits;
                ' otherwise the line is closed.
                If word.Length > width AndAlso current.Length + 2 <= width Then
                    current.Append(" "c)
                Else
                    lines.Add(current.ToString())
                    current.Clear()
                End If
            End If
            ' A word longer than the room left is broken, at its last space within the room
            ' where it has one.
            While current.Length + word.Length > width
                ' The room left is at least one, so every pass shortens the word.
                Dim breakAt As Integer = width - current.Length
                Dim spaceIndex As Integer = word.LastIndexOf(" "c, breakAt - 1)
                ' A space at the very start is not used as a break point.
                If spaceIndex > 0 Then
                    breakAt = spaceIndex + 1
                End If
                current.Append(word.Substring(0, breakAt))
                ' TrimEnd drops the space the line was broken at.
                lines.Add(current.ToString().TrimEnd())
                current.Clear()
                word = word.Substring(breakAt)
            End While
            current.Append(word)
        Next
        ' An empty word list still yields one empty line.
        If current.Length > 0 OrElse lines.Count = 0 Then
            lines.Add(current.ToString())
        End If
        Return lines
    End Function

    ''' <summary>Lists the events, each with its time.</summary>
    Private Shared Sub AppendEvents(textValue As StringBuilder,
                                    events As List(Of TxLiveEvent))
        textValue.AppendLine("  EVENTS")
        If events Is Nothing OrElse events.Count = 0 Then
            textValue.AppendLine("  (no errors or corrections)")
            Return
        End If
        For Each item As TxLiveEvent In events
            ' The "mm" field is only the minutes part, so hours are not shown; 75.2 seconds gives
            ' "01:15.2". The placeholder for a missing time is the same width.
            Dim timeText As String =
                If(item.Time.HasValue,
                   item.Time.Value.ToString("mm\:ss\.f", CultureInfo.InvariantCulture),
                   "--:--.-")
            Dim text As String = String.Concat(item.Pieces.Select(Function(piece) If(piece.Tone = TxLiveTone.Withdrawn, "~" & piece.Text & "~", piece.Text)))
            AppendTrimmed(textValue, "  " & timeText & "  " & text)
        Next
    End Sub

    Private Shared Sub AppendTrimmed(textValue As StringBuilder,
                                     line As String)
        ' Padded columns would otherwise leave trailing spaces at the end of each line.
        textValue.AppendLine(line.TrimEnd())
    End Sub
End Class
End Namespace
