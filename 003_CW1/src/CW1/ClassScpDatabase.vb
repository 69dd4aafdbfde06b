Imports System.Globalization
Imports Microsoft.Data.Sqlite

Namespace CW1
Public NotInheritable Class ClassScpDatabase

    ' Reads a Super Check Partial database (SCP.DB): an SQLite file holding
    ' a table of callsigns and a metadata table with the generation date
    Public Const FileName As String = "SCP.DB"

    ' A loaded database must hold at least this many callsigns. anything
    ' less is considered an unusable or truncated download
    Public Const MinimumCallCount As Integer = 60000

    ' When SQLite's native library (e_sqlite3.dll) is not next to the
    ' application, it is preloaded from runtimes\win-<architecture>\native
    Private Shared _NativeChecked As Integer = 0

    Private Sub New()
    End Sub

    ' net48 has no NativeLibrary: the preload goes through the Windows loader.
    <Runtime.InteropServices.DllImport("kernel32", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Function LoadLibraryW(path As String) As IntPtr
    End Function

    Private Shared Sub EnsureNativeSqlite()
        ' Only the first call attempts the preload, even with concurrent callers; a failed preload
        ' is not retried.
        If Threading.Interlocked.Exchange(_NativeChecked, 1) = 1 Then Exit Sub
        Try
            Dim BasePath As String = IO.Path.GetDirectoryName(GetType(ClassScpDatabase).Assembly.Location)
            ' Without a base directory there is nothing to resolve against, and a DLL already
            ' beside the application needs no preload.
            If String.IsNullOrEmpty(BasePath) OrElse IO.File.Exists(IO.Path.Combine(BasePath, "e_sqlite3.dll")) Then Exit Sub
            ' For example, X64 gives "x64", so the path becomes runtimes\win-x64\native.
            Dim Arch As String = Runtime.InteropServices.RuntimeInformation.ProcessArchitecture.ToString().ToLowerInvariant()
            Dim NativePath As String = IO.Path.Combine(BasePath, "runtimes", "win-" & Arch, "native", "e_sqlite3.dll")
            Dim Handle As IntPtr
            If IO.File.Exists(NativePath) Then
                ' a successful load keeps the library resident for the rest of
                ' the process; the handle can safely be discarded
                Handle = LoadLibraryW(NativePath)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ' Attempts to read SCP.DB at the given location and reports the outcome.
    Public Shared Function ReadFile(ByVal filePath As String, Optional ByVal isDownloaded As Boolean = False) As ScpDatabaseInfo
        Dim Info As New ScpDatabaseInfo With {.SourcePath = filePath, .IsDownloaded = isDownloaded}
        Try
            If Not IO.File.Exists(filePath) Then
                Info.RejectReason = "file not found"
                Return Info
            End If
            ' Recorded before opening, so it survives a later read error.
            Info.FileTimeUtc = IO.File.GetLastWriteTimeUtc(filePath)

            ' Runs before the connection is opened so the preloaded library is in place when
            ' SQLite is first used.
            EnsureNativeSqlite()
            ' With pooling off, disposing the connection closes the file instead of keeping it
            ' open in a pool.
            Dim ConnBuilder As New SqliteConnectionStringBuilder With {
                .DataSource = filePath,
                .Mode = SqliteOpenMode.ReadOnly,
                .Pooling = False}

            ' Duplicates are detected after trimming and upper-casing, so " w1aw" and "W1AW" count
            ' once.
            Dim Seen As New HashSet(Of String)(StringComparer.Ordinal)
            Dim Calls As New List(Of String)(72000)
            Using Conn As New SqliteConnection(ConnBuilder.ToString())
                Conn.Open()
                ' A missing metadata table or key leaves GeneratedUtc empty but does not reject
                ' the file.
                Info.GeneratedUtc = ReadGenerated(Conn)
                Using Cmd As SqliteCommand = Conn.CreateCommand()
                    Cmd.CommandText = "SELECT callsign FROM callsigns"
                    Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                        While Reader.Read()
                            If Not Reader.IsDBNull(0) Then
                                Dim entry As String = Reader.GetString(0).Trim().ToUpperInvariant()
                                If entry.Length >= 3 AndAlso entry.Length <= 12 AndAlso
                                   IsCallsignShaped(entry) AndAlso Seen.Add(entry) Then
                                    Calls.Add(entry)
                                End If
                            End If
                        End While
                    End Using
                End Using
            End Using

            Calls.Sort(StringComparer.Ordinal)
            ' Set even when rejected, so the caller can see how many callsigns were found.
            Info.Calls = Calls
            If Calls.Count < MinimumCallCount Then
                ' For example, "only 12,345 callsigns (at least 60,000 required)"; IsValid stays
                ' False.
                Info.RejectReason = "only " & Calls.Count.ToString("N0", CultureInfo.InvariantCulture) &
                                    " callsigns " & "(at least " & MinimumCallCount.ToString("N0", CultureInfo.InvariantCulture) & " required)"
            Else
                Info.IsValid = True
            End If
        Catch ex As Exception
            ' Discards any partial list; GeneratedUtc may still hold a value read before the
            ' failure.
            Info.Calls = Array.Empty(Of String)()
            Info.RejectReason = "read error: " & ex.Message
        End Try

        Return Info
    End Function

    Private Shared Function ReadGenerated(ByVal connection As SqliteConnection) As Date?
        Try
            Using Cmd As SqliteCommand = connection.CreateCommand()
                Cmd.CommandText = "SELECT value FROM metadata WHERE key = 'generated'"
                Dim Value As String = TryCast(Cmd.ExecuteScalar(), String)
                Dim Parsed As Date
                ' A date without an offset is taken as UTC; one with an offset is converted to
                ' UTC.
                If Value IsNot Nothing AndAlso Date.TryParse(Value, CultureInfo.InvariantCulture,
                                                             DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, Parsed) Then
                    Return Parsed
                End If
            End Using
        Catch ex As SqliteException
        End Try
        Return Nothing
    End Function

    ' Structural check of an entry: only letters, digits and '/' are allowed,
    ' both letters and digits must occur, and a digit may not follow three or
    ' more letters at the start of the entry or of a part after a '/'.
    ' This removes rubbish and garbage entries contained in the data
    Public Shared Function IsCallsignShaped(ByVal entry As String) As Boolean
        If String.IsNullOrEmpty(entry) Then Return False
        Dim HasLetter As Boolean = False
        Dim HasDigit As Boolean = False
        Dim DigitRun As Integer = 0
        For Each c As Char In entry
            If c >= "A"c AndAlso c <= "Z"c Then
                HasLetter = True
                If DigitRun >= 0 Then DigitRun += 1
            ElseIf c >= "0"c AndAlso c <= "9"c Then
                HasDigit = True
                ' A digit after three or more letters at the start of the entry or after a '/'
                ' rejects it, so "ABC1D" fails while "AB1CD" and "W1AW/QRP" pass.
                If DigitRun >= 3 Then Return False
                ' -1 stops letter counting until the next '/', so letters after the first digit
                ' never trigger the rule.
                DigitRun = -1
            ElseIf c = "/"c Then
                DigitRun = 0
            Else
                Return False
            End If
        Next
        Return HasLetter AndAlso HasDigit
    End Function

    ' the result of a single read attempt
    Public NotInheritable Class ScpDatabaseInfo
        ' where the file was found
        Public Property SourcePath As String = ""
        ' True when the source is the downloaded copy
        Public Property IsDownloaded As Boolean
        ' the "generated" metadata of the file (UTC), absent when not present or unreadable
        Public Property GeneratedUtc As Date?
        ' the callsigns read, sorted. empty after a read error
        Public Property Calls As IReadOnlyList(Of String) = Array.Empty(Of String)()
        ' True when the file holds enough callsigns to be used
        Public Property IsValid As Boolean
        ' why a found file was not used, empty otherwise
        Public Property RejectReason As String = ""
        ' the file's own last-write time (UTC)
        Public Property FileTimeUtc As Date?
        ' release date as text ("yyyy.MM.dd"), unknown when absent
        Public ReadOnly Property ReleaseText As String
            Get
                If Not GeneratedUtc.HasValue Then Return "unknown release"
                Return GeneratedUtc.Value.ToString("yyyy.MM.dd", CultureInfo.InvariantCulture)
            End Get
        End Property
    End Class

End Class
End Namespace
