' Holds the descriptive fields for one model and builds a display label from the manufacturer and
' model name, using whichever is present.
Namespace CW1
Public Class ClassDumpCapsInfo
    Public Property ModelId As Integer

    Public Property Manufacturer As String = ""
    Public Property ModelName As String = ""
    Public Property BackendVersion As String = ""

    Public ReadOnly Property DisplayName As String
        Get
            Dim m As String = (If(Manufacturer, "")).Trim()
            Dim mo As String = (If(ModelName, "")).Trim()

            ' Nothing and whitespace-only values both count as blank, so a manufacturer of "  "
            ' with a model name of "X1" gives "X1".
            If m.Length = 0 AndAlso mo.Length = 0 Then Return "Unknown"
            If m.Length = 0 Then Return mo
            If mo.Length = 0 Then Return m
            Return $"{m} {mo}"
        End Get
    End Property
End Class
End Namespace
