' Deletes files older than four days, by last write time, from a folder and its subfolders and
' returns how many it removed. All IO errors are swallowed.
Option Strict On
Option Explicit On

Namespace CW1
Public NotInheritable Class ClassDebugLogRetention

    Public Const RetentionDays As Integer = 4

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property DebugFolder As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OpenShack", "DEBUG")
        End Get
    End Property

    ''' <summary>
    ''' The cutoff is local time minus RetentionDays, so with 4 a file last written five days ago is
    ''' deleted.
    ''' </summary>
    Public Shared Function PurgeOldFiles(folder As String) As Integer
        Return PurgeOldFiles(folder, DateTime.Now.AddDays(-RetentionDays))
    End Function

    Public Shared Function PurgeOldFiles(folder As String, cutoff As DateTime) As Integer
        Dim deleted As Integer = 0

        Try
            If String.IsNullOrWhiteSpace(folder) OrElse Not IO.Directory.Exists(folder) Then Return 0

            For Each file As String In IO.Directory.EnumerateFiles(folder, "*", IO.SearchOption.AllDirectories)
                ' A file that cannot be read or deleted is skipped, and the scan moves on to the
                ' rest.
                Try
                    If IO.File.GetLastWriteTime(file) < cutoff Then
                        IO.File.Delete(file)
                        deleted += 1
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try

        Return deleted
    End Function

End Class
End Namespace
