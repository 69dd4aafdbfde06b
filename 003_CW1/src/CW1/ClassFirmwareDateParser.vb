Imports System.Globalization

Namespace CW1
''' <summary>Reads the minimum firmware build date that the version server names.</summary>
Public NotInheritable Class ClassFirmwareDateParser

    Private Shared ReadOnly DateFormats() As String = {"yyyy-MM-dd", "yyyyMMdd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ssZ", "yyyy-MM-dd HH:mm:ss", "MMM d yyyy", "MMM  d yyyy"}

    ''' <summary>True with the date when the text is a date in one of the accepted forms.</summary>
    Public Shared Function TryParseMinimumFirmwareBuildDate(text As String, ByRef result As DateTime) As Boolean
        result = DateTime.MinValue
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return DateTime.TryParseExact(text.Trim(), DateFormats, CultureInfo.InvariantCulture,
                                      DateTimeStyles.AllowWhiteSpaces Or DateTimeStyles.AssumeLocal, result)
    End Function

End Class
End Namespace
