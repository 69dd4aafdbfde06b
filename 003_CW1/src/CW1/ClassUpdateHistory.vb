Namespace CW1
''' <summary>Helpers for the update and download notices.</summary>
Public NotInheritable Class ClassUpdateHistory

    ''' <summary>A byte count as B, KB, MB or GB with one decimal above bytes.</summary>
    Public Shared Function FormatByteSize(byteCount As Long) As String
        Dim units() As String = {"B", "KB", "MB", "GB"}
        Dim size As Double = byteCount
        Dim unit As Integer = 0
        While size >= 1024 AndAlso unit < units.Length - 1
            size /= 1024
            unit += 1
        End While
        If unit = 0 Then Return $"{byteCount} B"
        Return size.ToString("0.0", Globalization.CultureInfo.InvariantCulture) & " " & units(unit)
    End Function

End Class
End Namespace
