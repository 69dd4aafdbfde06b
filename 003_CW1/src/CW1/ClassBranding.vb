Namespace CW1
''' <summary>
''' Gives every window the program shows the application's own icon.
''' </summary>
Public NotInheritable Class ClassBranding

    Private Sub New()
    End Sub

    Public Shared Sub ApplyApplicationIcon(target As Form)
        If target Is Nothing Then Return
        Try
            Using extracted = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
                ' Cloned because End Using disposes the extracted icon; the form keeps the copy.
                If extracted IsNot Nothing Then target.Icon = CType(extracted.Clone(), Icon)
            End Using
        Catch
            ' the window keeps its default icon
        End Try
    End Sub

End Class
End Namespace
