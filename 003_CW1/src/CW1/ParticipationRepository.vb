' Stores participation attempts as lines in a semicolon-delimited text file and reads them back.
' The constructor settles the path, creating the folder when needed, and writes a header row if
' the file is missing or empty. Save appends one line per attempt, SaveAsync runs Save on a pool
' thread, and LoadAll parses every line after the header. All file access goes through one lock
' object, so saves and loads on the same instance do not interleave.
Imports System.IO
Imports System.Text

Namespace CW1
Public Class ParticipationRepository
    ' Thread-safe, semicolon-delimited logbook. One line per record.
    Private ReadOnly _filePath As String
    Private ReadOnly _fileLock As New Object()
    Private ReadOnly _delimiter As Char = ";"c

    ''' <summary>
    ''' With no usable path the file is attempts.csv in a DTMTX folder under the user's Documents.
    ''' Otherwise only the parent directory of the given path is created, and a bare file name has
    ''' no directory to create.
    ''' </summary>
    Public Sub New(Optional filePath As String = Nothing)
        If String.IsNullOrWhiteSpace(filePath) Then
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "DTMTX")
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            _filePath = Path.Combine(folder, "attempts.csv")
        Else
            _filePath = filePath
            Dim dir = Path.GetDirectoryName(_filePath)
            If Not String.IsNullOrWhiteSpace(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        End If

        EnsureHeader()
    End Sub

    Public ReadOnly Property FilePath As String
        Get
            Return _filePath
        End Get
    End Property

    Public Function Save(attempt As ParticipationAttempt) As Boolean
        If attempt Is Nothing Then Throw New ArgumentNullException(NameOf(attempt))

        ' Monitor locks are reentrant, so the nested SyncLock in EnsureHeader does not block here;
        ' re-checking the header covers a file deleted or emptied after construction.
        SyncLock _fileLock
            Try
                EnsureHeader()
                ' Appends without a byte order mark, so only the header write at the start of the
                ' file carries one.
                Using w As New StreamWriter(_filePath, True, New UTF8Encoding(False))
                    w.WriteLine(attempt.ToCsvLine(_delimiter))
                End Using
                Return True
            Catch
                Return False
            End Try
        End SyncLock
    End Function

    Public Function SaveAsync(attempt As ParticipationAttempt) As Task(Of Boolean)
        Return Task.Run(Function() Save(attempt))
    End Function

    Public Function LoadAll() As List(Of ParticipationAttempt)
        Dim result As New List(Of ParticipationAttempt)()

        SyncLock _fileLock
            Try
                If Not File.Exists(_filePath) Then Return result

                Dim lines = File.ReadAllLines(_filePath, Encoding.UTF8)
                If lines.Length = 0 Then Return result

                ' Skip header row if present
                Dim startIndex = 0
                ' The first line counts as the header whenever it contains Callsign in any letter
                ' case; lines the attempt parser returns Nothing for are dropped.
                If lines(0).IndexOf("Callsign", StringComparison.OrdinalIgnoreCase) >= 0 Then startIndex = 1

                For i = startIndex To lines.Length - 1
                    Dim parsed = ParticipationAttempt.FromCsvLine(lines(i), _delimiter)
                    If parsed IsNot Nothing Then result.Add(parsed)
                Next

            Catch
                Return result
            End Try
        End SyncLock

        Return result
    End Function

    Private Sub EnsureHeader()
        SyncLock _fileLock
            Try
                Dim fi As New FileInfo(_filePath)
                If Not fi.Exists OrElse fi.Length = 0 Then
                    ' Only an absent or zero-length file gets the header, written with a UTF-8
                    ' byte order mark that the UTF-8 read in LoadAll strips again.
                    File.WriteAllText(_filePath, ParticipationAttempt.CsvHeader(_delimiter) & Environment.NewLine, New UTF8Encoding(True))
                End If
            Catch
                ' fail silently
            End Try
        End SyncLock
    End Sub
End Class
End Namespace
