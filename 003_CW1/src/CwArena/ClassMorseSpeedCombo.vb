Namespace CW1
''' <summary>
''' Helper class to handle a ComboBox filled with WPM values.
''' </summary>
Public Class ClassMorseSpeedItem
    Property Wpm As Integer

    Public Sub New(w As Integer)
        Wpm = w
    End Sub

    ''' <summary>
    ''' Five characters per word, e.g. 20 shows as "20 WPM / 100 CpM".
    ''' </summary>
    Public Overrides Function ToString() As String

        ' Represent it in WPM and CpM
        Return $"{Wpm} WPM / {Wpm * 5} CpM"
    End Function
End Class

''' <summary>
''' Fills a ComboBox with WPM entries and selects a default.
''' </summary>
Public Class ClassMorseSpeedHelper
    ''' <summary>
    ''' Fills the given ComboBox with WPM entries from min to max.
    ''' Optionally pre-selects a default speed.
    ''' </summary>
    Public Shared Sub FillComboBox(
        cmb As ComboBox,
        minWpm As Integer,
        maxWpm As Integer,
        defaultWpm As Integer,
        Optional StepSize As Integer = 1)

        cmb.BeginUpdate()
        cmb.Items.Clear()

        ' for UI
        Dim defaultItem As Object = Nothing

        ' Using step size to fill the combobox from min to max - to defind WPM
        For wpm As Integer = minWpm To maxWpm Step StepSize
            Dim item As New ClassMorseSpeedItem(wpm)
            cmb.Items.Add(item)

            ' Exact match only: a default off the step grid or outside min..max is never found,
            ' e.g. min 10, step 5, default 12.
            If wpm = defaultWpm Then
                defaultItem = item
            End If
        Next

        cmb.EndUpdate()

        ' selected the default one - if is in range - selected
        If defaultItem IsNot Nothing Then
            cmb.SelectedItem = defaultItem
        ElseIf cmb.Items.Count > 0 Then
            ' With no default match the first entry is selected; if min exceeds max with a
            ' positive step, the list stays empty and nothing is selected.
            cmb.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Returns the currently selected WPM from the ComboBox.
    ''' Fallback is used, if selection is invalid.
    ''' </summary>
    Public Shared Function GetSelectedSpeed(cmb As ComboBox, Optional fallback As Integer = 25) As Integer
        ' Items of another type count as no selection and give the fallback.
        If cmb.SelectedItem IsNot Nothing AndAlso TypeOf cmb.SelectedItem Is ClassMorseSpeedItem Then

            ' if is selected in dropdown
            Return CType(cmb.SelectedItem, ClassMorseSpeedItem).Wpm
        End If

        ' otherwise return fallback value
        Return fallback
    End Function

End Class
End Namespace
