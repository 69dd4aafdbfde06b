' Keeps a per-user folder of plain-text word lists under local application data and seeds it from
' a Resources\Texts folder beside the executable. Every public member finds the folder through
' GetTextsDirectory, which creates it when needed and returns an empty string when it cannot;
' callers then do nothing or return empty lists. Running SyncFromAppResources before listing or
' reading makes the bundled lists visible. Most failures are caught and ignored.
Imports System.IO
Imports System.Text

Namespace CW1
Public Class ClassTextModeFileManager

    ''' <summary>
    ''' Returns "" when the special folder is unavailable or creating the directory fails, so
    ''' callers check for empty instead of catching exceptions.
    ''' </summary>
    Public Shared Function GetTextsDirectory() As String
        Dim localData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If String.IsNullOrWhiteSpace(localData) Then
            Return ""
        End If

        Dim dir As String = Path.Combine(localData, "OpenShack", "Morsetrainer", "texts")
        Try
            If Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If
        Catch ex As Exception
            Return ""
        End Try

        Return dir
    End Function

    Private Shared Function GetAppResourceTextsDirectory() As String
        Dim appTextsDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "Texts")
        If Directory.Exists(appTextsDir) Then
            Return appTextsDir
        End If
        Return ""
    End Function

    Public Shared Sub SyncFromAppResources()
        Dim appTextsDir As String = GetAppResourceTextsDirectory()
        If String.IsNullOrEmpty(appTextsDir) Then
            Return
        End If

        Dim userTextsDir As String = GetTextsDirectory()
        If String.IsNullOrEmpty(userTextsDir) Then
            Return
        End If

        Try
            For Each sourceFilePath In Directory.GetFiles(appTextsDir, "*.txt")
                Dim fileName As String = Path.GetFileName(sourceFilePath)
                Dim destinationFilePath As String = Path.Combine(userTextsDir, fileName)

                ' Each file gets its own try, so one locked or unreadable file does not stop the
                ' loop over the rest.
                Try
                    ' A file is copied when the user copy is missing or the bundled file's UTC
                    ' write time is later; a user copy edited after the bundled file has a later
                    ' time and is kept.
                    Dim shouldCopy As Boolean = Not File.Exists(destinationFilePath)
                    If Not shouldCopy Then
                        Dim sourceTimestamp As DateTime = File.GetLastWriteTimeUtc(sourceFilePath)
                        Dim destinationTimestamp As DateTime = File.GetLastWriteTimeUtc(destinationFilePath)
                        shouldCopy = sourceTimestamp > destinationTimestamp
                    End If

                    If shouldCopy Then
                        ' Overwrite must be true because an older existing copy is being replaced.
                        File.Copy(sourceFilePath, destinationFilePath, True)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function GetTextFileNames() As List(Of String)
        Dim result As New List(Of String)

        Dim dir As String = GetTextsDirectory()
        If String.IsNullOrEmpty(dir) Then
            Return result
        End If

        Try
            For Each file In Directory.GetFiles(dir, "*.txt")
                result.Add(Path.GetFileName(file))
            Next
            ' The ordinal, case-insensitive sort lists "A.txt" before "b.txt" whatever the current
            ' culture is.
            result.Sort(StringComparer.OrdinalIgnoreCase)
        Catch ex As Exception
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Each non-blank line becomes one entry, trimmed and upper-cased with invariant rules, so "
    ''' cq de " yields "CQ DE"; a missing folder or file, or a failed read, gives an empty list.
    ''' </summary>
    Public Shared Function ReadWords(fileName As String) As List(Of String)
        Dim result As New List(Of String)

        Dim dir As String = GetTextsDirectory()
        If String.IsNullOrEmpty(dir) Then
            Return result
        End If

        Dim fullPath As String = Path.Combine(dir, fileName)
        If Not File.Exists(fullPath) Then
            Return result
        End If

        Try
            Dim lines = File.ReadAllLines(fullPath, Encoding.UTF8)
            For Each line In lines
                Dim trimmed As String = line.Trim()
                If Not String.IsNullOrWhiteSpace(trimmed) Then
                    result.Add(trimmed.ToUpperInvariant())
                End If
            Next
        Catch ex As Exception
        End Try

        Return result
    End Function

    Public Shared Sub OpenTextsDirectoryInExplorer()
        Dim dir As String = GetTextsDirectory()
        If String.IsNullOrEmpty(dir) Then
            Return
        End If

        Try
            ' The folder is passed as explorer's argument, and a failed launch is ignored.
            Process.Start("explorer.exe", dir)
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
