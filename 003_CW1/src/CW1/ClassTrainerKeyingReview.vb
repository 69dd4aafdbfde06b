' Shows a session's keyed characters one item at a time: SetItems copies each item's characters
' that have recorded elements into _groups, and ShowCharacter renders the character selected by
' _groupIndex and _characterIndex into the card, context label, strip and counter. Buttons, arrow
' keys and horizontal drags all route through MoveGroup and MoveCharacter, which clamp the indices
' and call ShowCharacter. Every render ends in PerformLayout so OnLayout can resize the panel to
' the strip's content height. Changing group resets the character index to zero, so that index is
' read against the current group's list.
Imports System.Drawing
Imports System.Windows.Forms

Namespace CW1
''' <summary>Presentation-only keying review browser. It renders keyed-character
''' data for a session's items and lets the user step through them; it stores no
''' marks and persists nothing.</summary>
Public Class ClassTrainerKeyingReview
    Inherits Panel

    ''' <summary>
    ''' One entry per session item: its 1-based number, its expected text, and only the characters
    ''' that have recorded elements, each paired with its 1-based position in the item's full keyed
    ''' list.
    ''' </summary>
    ReadOnly _groups As New List(Of (Number As Integer, Text As String,
                                     Characters As List(Of (Character As ClassTrainerKeyingAnalysis.KeyedCharacter, Index As Integer))))
    ReadOnly _groupCard As New ClassRemoteControlV2RigButton() With {
        .ShowActiveLed = False,
        .CaptionFontSize = 13.0F,
        .TabStop = True,
        .AccessibleName = "Word or group"
    }
    ReadOnly _previousGroup As New ClassRemoteControlV2RigButton() With {
        .Text = ChrW(&H2039),
        .ShowActiveLed = False,
        .AccessibleName = "Previous word or group"
    }
    ReadOnly _nextGroup As New ClassRemoteControlV2RigButton() With {
        .Text = ChrW(&H203A),
        .ShowActiveLed = False,
        .AccessibleName = "Next word or group"
    }
    ReadOnly _context As New Label() With {
        .AutoEllipsis = True
    }
    ReadOnly _strip As New ClassTrainerKeyingStrip() With {
        .TabStop = True,
        .AccessibleName = "Character timing"
    }
    ReadOnly _previous As New ClassRemoteControlV2RigButton() With {
        .Text = ChrW(&H2190) & " Previous",
        .ShowActiveLed = False
    }
    ReadOnly _next As New ClassRemoteControlV2RigButton() With {
        .Text = "Next " & ChrW(&H2192),
        .ShowActiveLed = False
    }
    ReadOnly _count As New Label() With {
        .TextAlign = ContentAlignment.MiddleCenter
    }

    Public Sub New()
        DoubleBuffered = True
        Height = 300
        Controls.AddRange({_previousGroup, _groupCard, _nextGroup, _context, _strip, _previous, _count, _next})
        AddHandler _previousGroup.Click, Sub() MoveGroup(-1)
        AddHandler _nextGroup.Click, Sub() MoveGroup(1)
        AddHandler _previous.Click, Sub() MoveCharacter(-1)
        AddHandler _next.Click, Sub() MoveCharacter(1)
        ' The strip reports its own content height, and relaying out lets OnLayout resize the
        ' strip and move the lower buttons and the panel bottom to match.
        AddHandler _strip.ContentHeightChanged, Sub() PerformLayout()
        WireNavigation(_groupCard, AddressOf MoveGroup)
        WireNavigation(_strip, AddressOf MoveCharacter)
    End Sub

    ''' <summary>
    ''' Rebuilds all groups from scratch; a Nothing list leaves no groups, and the panel hides
    ''' itself unless at least one character in any item has recorded elements.
    ''' </summary>
    Public Sub SetItems(items As IReadOnlyList(Of ClassTrainerSessionAggregate.SessionItem))
        _groups.Clear()
        _groupIndex = 0
        _characterIndex = 0
        _strip.Character = Nothing
        If items IsNot Nothing Then
            For index = 0 To items.Count - 1
                Dim characters As New List(Of (Character As ClassTrainerKeyingAnalysis.KeyedCharacter, Index As Integer))()
                Dim groupCharacters = items(index).KeyedCharacters
                For characterIndex = 0 To groupCharacters.Count - 1
                    Dim character = groupCharacters(characterIndex)
                    ' Characters without recorded elements are dropped, but characterIndex + 1
                    ' keeps their original numbering, so if the second character is empty the
                    ' third is still shown as keyed character 3.
                    If character.Yours.Count > 0 Then characters.Add((character, characterIndex + 1))
                Next
                _groups.Add((index + 1, items(index).ExpectedText, characters))
            Next
        End If
        If _groups.Count > 0 Then ShowCharacter()
        Visible = HasData
    End Sub

    Public ReadOnly Property HasData As Boolean
        Get
            Return _groups.Any(Function(group) group.Characters.Count > 0)
        End Get
    End Property

    Private _groupIndex As Integer
    Private Sub MoveGroup(stepBy As Integer)
        If _groups.Count = 0 Then Return
        Dim newIndex = Clamp(_groupIndex + stepBy, 0, _groups.Count - 1)
        If newIndex <> _groupIndex Then
            _groupIndex = newIndex
            _characterIndex = 0
            ShowCharacter()
        End If
    End Sub

    ''' <summary>
    ''' Gives a surface arrow-key and swipe navigation; each call gets its own dragStart closure, so
    ''' the card and the strip track their drags independently.
    ''' </summary>
    Private Sub WireNavigation(surface As Control, move As Action(Of Integer))
        AddHandler surface.PreviewKeyDown,
            Sub(sender, e)
                ' Marking the arrows as input keys keeps Windows Forms from using them for focus
                ' navigation, so the KeyDown handler receives them.
                If e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.Right Then e.IsInputKey = True
            End Sub
        AddHandler surface.KeyDown,
            Sub(sender, e)
                If e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.Right Then
                    move(If(e.KeyCode = Keys.Left, -1, 1))
                    e.Handled = True
                End If
            End Sub
        Dim dragStart As Point?
        AddHandler surface.MouseDown,
            Sub(sender, e)
                If e.Button = MouseButtons.Left Then
                    surface.Focus()
                    dragStart = e.Location
                    surface.Capture = True
                End If
            End Sub
        AddHandler surface.MouseMove,
            Sub(sender, e)
                If dragStart.HasValue Then
                    Dim dx = e.X - dragStart.Value.X
                    Dim dy = e.Y - dragStart.Value.Y
                    ' A mostly vertical move beyond 20 pixels abandons the drag so it can no
                    ' longer count as a swipe.
                    If Math.Abs(dy) > 20 AndAlso Math.Abs(dy) > Math.Abs(dx) Then dragStart = Nothing
                End If
            End Sub
        AddHandler surface.MouseUp,
            Sub(sender, e)
                If dragStart.HasValue Then
                    Dim dx = e.X - dragStart.Value.X
                    Dim dy = e.Y - dragStart.Value.Y
                    dragStart = Nothing
                    surface.Capture = False
                    ' A swipe needs at least 45 pixels horizontally and more than 1.5 times its
                    ' vertical travel, and swiping left advances; for dx = -60, dy = 10, 60 >= 45
                    ' and 60 > 15, so move(1) runs.
                    If Math.Abs(dx) >= 45 AndAlso Math.Abs(dx) > Math.Abs(dy) * 1.5 Then move(If(dx < 0, 1, -1))
                End If
            End Sub
        ' Losing mouse capture for any reason cancels the pending drag, so a later release cannot
        ' trigger a move.
        AddHandler surface.MouseCaptureChanged, Sub() dragStart = Nothing
    End Sub

    Private _characterIndex As Integer
    Private Sub MoveCharacter(stepBy As Integer)
        ' Does nothing for an item with no keyed characters; otherwise the index is clamped, so
        ' Next on the last character just redraws it.
        If _groups.Count = 0 OrElse _groups(_groupIndex).Characters.Count = 0 Then Return
        _characterIndex = Clamp(_characterIndex + stepBy, 0, _groups(_groupIndex).Characters.Count - 1)
        ShowCharacter()
    End Sub

    Private Sub ShowCharacter()
        If _groups.Count = 0 Then Return
        Dim group = _groups(_groupIndex)
        _groupCard.Text = $"{group.Text}{Environment.NewLine}Item {_groupIndex + 1} of {_groups.Count} {ChrW(&HB7)} " &
                          $"Group {group.Number}"
        _previousGroup.Enabled = _groupIndex > 0
        _nextGroup.Enabled = _groupIndex < _groups.Count - 1
        Dim hasCharacter = group.Characters.Count > 0
        _strip.Visible = hasCharacter
        _previous.Visible = hasCharacter
        _next.Visible = hasCharacter
        _count.Visible = hasCharacter
        ' Items with nothing recorded keep their card but hide the strip and counter; clearing
        ' Character makes OnLayout collapse the panel height.
        If Not hasCharacter Then
            _strip.Character = Nothing
            _context.Text = "No keying data recorded for this item."
            _count.Text = ""
            _previous.Enabled = False
            _next.Enabled = False
            PerformLayout()
            Return
        End If
        Dim current = group.Characters(_characterIndex)
        _context.Text = $"KEYING REVIEW {ChrW(&HB7)} keyed character {current.Index}"
        _strip.Character = current.Character
        _count.Text = $"{_characterIndex + 1} of {group.Characters.Count}"
        _previous.Enabled = _characterIndex > 0
        _next.Enabled = _characterIndex < group.Characters.Count - 1
        PerformLayout()
    End Sub

    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
        MyBase.OnLayout(e)
        ' Guards against layout running while the child-control fields are still unassigned.
        If _groupCard Is Nothing Then Return
        ' Narrow panels are laid out as 260 pixels wide, so the 100-pixel Previous and Next
        ' buttons keep a 60-pixel counter between them.
        Dim layoutWidth = Math.Max(260, ClientSize.Width)
        _previousGroup.SetBounds(0, 0, 44, 64)
        _groupCard.SetBounds(52, 0, layoutWidth - 104, 64)
        _nextGroup.SetBounds(layoutWidth - 44, 0, 44, 64)
        _context.SetBounds(0, 72, layoutWidth, 24)
        _strip.SetBounds(0, 100, layoutWidth, _strip.ContentHeight)
        Dim controlsY = _strip.Bottom + 6
        _previous.SetBounds(0, controlsY, 100, 44)
        _next.SetBounds(layoutWidth - 100, controlsY, 100, 44)
        _count.SetBounds(100, controlsY, layoutWidth - 200, 44)
        ' Without a character the panel ends just below the context label (72 + 24 + 8 = 104
        ' pixels); otherwise it ends 4 pixels below the 44-pixel navigation row.
        Height = If(_strip.Character Is Nothing, _context.Bottom + 8, controlsY + 48)
        BackColor = ClassRemoteControlV2Theme.Surface
        _context.ForeColor = ClassRemoteControlV2Theme.EngravedLight
        _count.ForeColor = ClassRemoteControlV2Theme.EngravedLight
    End Sub
End Class
End Namespace
