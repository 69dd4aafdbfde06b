Imports System.ComponentModel
Imports System.Globalization

Namespace CW1
Public Class ClassSuffixNumericUpDown
    Inherits NumericUpDown

    Public Sub New()
    End Sub

    Private _suffix As String = "%"

    <DefaultValue("%")>
    Public Property Suffix As String
        Get
            Return If(_suffix, "%")
        End Get
        Set(value As String)
            ' Nothing becomes an empty string, which shows no suffix, rather than falling back to
            ' "%".
            _suffix = If(value, "")
            UpdateEditText()
        End Set
    End Property

    Protected Overrides Sub UpdateEditText()
        ChangingText = True
        ' The format string is built with the invariant culture, but the number uses the current
        ' culture so that ValidateEditText can parse it back. For example, Value 12.5 with
        ' DecimalPlaces 1 shows "12.5%".
        Text = Value.ToString("F" + DecimalPlaces.ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture) + Suffix
    End Sub

    Protected Overrides Sub ValidateEditText()
        ' Parse the text input from the user
        Dim userText As String = Text

        ' Strip the suffix from the text
        If Suffix.Length > 0 Then
            userText = userText.Replace(Suffix, "")
        End If

        ' Try to save the parsed number into "result"
        Dim result As Decimal
        Dim parsedOK As Boolean = Decimal.TryParse(userText.Trim(), NumberStyles.Number, CultureInfo.CurrentCulture, result)

        ' Cleared before Value is set so the text is not handled again as a pending user edit.
        UserEdit = False

        ' Text that cannot be parsed leaves Value unchanged, and UpdateEditText then restores the
        ' previous text.
        If parsedOK Then
            ' The user entered a valid numeric value, now clamp it to Min and Max bounds
            Value = Math.Max(Minimum, Math.Min(Maximum, result))
        End If

        ' Refresh our own text, adding the suffix and appropriate number of decimal places
        UpdateEditText()
    End Sub
End Class
End Namespace
