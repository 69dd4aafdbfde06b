Namespace CW1
''' <summary>
''' Copies the third-party notices that ship beside the program into the app-data folder, where
''' About opens them.
''' </summary>
Public NotInheritable Class ClassThirdPartyNotices

    Private Const FileName As String = "THIRD-PARTY-NOTICES.txt"

    ''' <summary>Returns the deployed file's path; it exists only when the build ships the file.</summary>
    Public Shared Function EnsureDeployed() As String
        Dim source As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FileName)
        Dim target As String = IO.Path.Combine(ClassAppDataPaths.GetRoot(), FileName)
        If IO.File.Exists(source) AndAlso
           (Not IO.File.Exists(target) OrElse IO.File.GetLastWriteTimeUtc(source) > IO.File.GetLastWriteTimeUtc(target)) Then
            IO.Directory.CreateDirectory(ClassAppDataPaths.GetRoot())
            IO.File.Copy(source, target, True)
        End If
        Return target
    End Function

End Class
End Namespace
