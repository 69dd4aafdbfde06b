Namespace CW1
''' <summary>The Morse Trainer's lessons: the learning order, and every lesson with its
''' characters, one of which can be practised without changing the lesson reached.</summary>
Public Class FormMorseTrainerLessons
    Inherits ClassRemoteControlV2FormBase

    Private ReadOnly _profile As ClassTrainerProfile
    Private ReadOnly _order As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _lessons As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private ReadOnly _practice As New Button With {.Text = "Practice", .Dock = DockStyle.Bottom, .Height = 32}
    Private _changed As Boolean
    Private _selectedLevel As Integer?

    Private Sub New(profile As ClassTrainerProfile)
        _profile = profile
        Text = "Lessons"
        ClientSize = New Size(380, 460)
        Padding = New Padding(8, 44, 8, 8)
        Controls.Add(_lessons)
        Controls.Add(_practice)
        Controls.Add(_order)
        For Each orderName In ClassTrainerKochLogic.GetAvailableOrderNames()
            _order.Items.Add(ClassTrainerKochLogic.GetOrderDisplayName(orderName))
        Next
        _order.SelectedIndex = Math.Max(0, ClassTrainerKochLogic.GetAvailableOrderNames().IndexOf(profile.Settings.LessonOrder))
        AddHandler _order.SelectedIndexChanged, AddressOf Order_SelectedIndexChanged
        AddHandler _practice.Click, AddressOf Practice_Click
        AddHandler _lessons.DoubleClick, AddressOf Practice_Click
        FillLessons()
    End Sub

    ''' <summary>Shows the lessons; True when the learning order changed. A lesson picked for
    ''' practice comes back in selectedLevel.</summary>
    Public Shared Function ShowLessons(profile As ClassTrainerProfile, owner As IWin32Window, ByRef selectedLevel As Integer?) As Boolean
        selectedLevel = Nothing
        If profile Is Nothing Then Return False
        Using dialog As New FormMorseTrainerLessons(profile)
            dialog.ShowDialog(owner)
            selectedLevel = dialog._selectedLevel
            Return dialog._changed
        End Using
    End Function

    Private Sub FillLessons()
        _lessons.Items.Clear()
        Dim order = ClassTrainerKochLogic.GetLessonOrder(_profile.Settings)
        For level = 1 To order.Length - 1
            _lessons.Items.Add($"Lesson {ClassTrainerKochLogic.GetLessonNumber(level)}: {String.Join(" ", order.Substring(0, level + 1).ToCharArray())}" &
                               If(level = _profile.CurrentKochLevel, "   ◀ current", ""))
        Next
        _lessons.SelectedIndex = Math.Max(0, Math.Min(_lessons.Items.Count - 1, _profile.CurrentKochLevel - 1))
    End Sub

    Private Sub Order_SelectedIndexChanged(sender As Object, e As EventArgs)
        _profile.Settings.LessonOrder = ClassTrainerKochLogic.GetAvailableOrderNames()(_order.SelectedIndex)
        _profile.CurrentKochLevel = Math.Min(_profile.CurrentKochLevel, ClassTrainerKochLogic.GetLessonOrder(_profile.Settings).Length - 1)
        ClassTrainerProfileStore.Save(_profile)
        _changed = True
        FillLessons()
    End Sub

    Private Sub Practice_Click(sender As Object, e As EventArgs)
        If _lessons.SelectedIndex < 0 Then Return
        _selectedLevel = _lessons.SelectedIndex + 1
        Close()
    End Sub

End Class
End Namespace
