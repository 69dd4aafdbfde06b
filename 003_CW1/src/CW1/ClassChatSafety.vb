' Keeps one shared set of chat safety settings (accepted rules version, English or German
' language, blocked callsigns), loads it from a JSON file in the app-data folder, and rewrites
' that file after each change. The UI helper class reads ClassChatSafety.Current. Each change to
' the saved state runs under one lock and then saves; if the save fails, the change stays in
' memory only, and the UI reports it as session-only. Callsigns go through NormalizeCallsign on
' load, block, lookup and report, so all comparisons use one canonical form. ShowModal brackets
' each dialog with EnterDialog and LeaveDialog, so other code can read ModalOpen and
' ModalGeneration.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json

Namespace CW1
''' <summary>
''' Local MorseChat participant safety state: in-memory blocks, the accepted
''' rules version, the selected UI language and the shared modal-dialog guard.
''' </summary>
Public Class ClassChatSafety

    ''' <summary>Version of the rules recorded in the settings file.</summary>
    Public Const RulesVersion As String = "2026-10-03"

    ''' <summary>Public MorseChat support address named in the rules.</summary>
    Public Const SupportAddress As String = "support@bratenia.example"

    ''' <summary>
    ''' Process-wide instance that the UI helpers use. Its settings file sits in the app-data root,
    ''' and it is loaded once when first touched.
    ''' </summary>
    Friend Shared Property Current As New ClassChatSafety(
        Path.Combine(ClassAppDataPaths.GetRoot(), "MorseChatSafety.json"))

    ''' <summary>
    ''' Settings file path. Save writes a ".tmp" sibling of it and then moves that file over it.
    ''' </summary>
    Private ReadOnly _path As String
    ''' <summary>
    ''' Lock guarding _state. Save does not lock itself, so it must only be called while this is
    ''' held.
    ''' </summary>
    Private ReadOnly _gate As New Object
    Private _state As New SafetyState()
    ''' <summary>
    ''' Count of open bracketed dialogs. It is changed only through Interlocked and read through
    ''' Volatile, so any thread may call EnterDialog and LeaveDialog.
    ''' </summary>
    Private _modalDepth As Integer
    ''' <summary>
    ''' Bumped once on entering and once on leaving a dialog. A reader that saved an earlier value
    ''' can detect that a dialog opened or closed since then.
    ''' </summary>
    Private _modalGeneration As Integer

    ''' <summary>
    ''' Raised after each SetBlocked call that passes its guard, even when nothing changed or the
    ''' save failed.
    ''' </summary>
    Public Event BlocksChanged()

    ''' <summary>Persisted safety preferences.</summary>
    Public Class SafetyState
        ''' <summary>
        ''' Holds the version string that was accepted, not a flag. Changing RulesVersion therefore
        ''' makes an older acceptance stale.
        ''' </summary>
        Public Property RulesAccepted As String = ""
        Public Property Language As String = "en"
        ''' <summary>
        ''' After loading, this list is normalized, free of duplicates and sorted. SetBlocked keeps
        ''' it that way.
        ''' </summary>
        Public Property BlockedCallsigns As New List(Of String)()
    End Class

    Public Sub New(settingsPath As String)
        _path = settingsPath
        Try
            If File.Exists(_path) Then
                ' A file containing only "null" deserializes to Nothing and falls back to
                ' defaults.
                _state = If(JsonConvert.DeserializeObject(Of SafetyState)(File.ReadAllText(_path, Encoding.UTF8)),
                            New SafetyState())
            End If
            ' Cleans a hand-edited or older file: a null list becomes empty, and entries are
            ' normalized. Empty and "SYSTEM" entries are dropped, and duplicates created by
            ' normalization (for example "dl1abc" and "DL1ABC ") collapse to one.
            _state.BlockedCallsigns =
                (From value In If(_state.BlockedCallsigns, New List(Of String)())
                 Select [call] = NormalizeCallsign(value)
                 Where [call] <> "" AndAlso [call] <> "SYSTEM"
                 Distinct
                 Order By [call]).ToList()
        Catch ex As Exception
            ' Any read or parse failure starts from defaults instead of stopping construction.
            _state = New SafetyState()
        End Try
    End Sub

    ''' <summary>Canonical callsign for matching and persistence.</summary>
    Public Shared Function NormalizeCallsign(value As String) As String
        ' Uppercases before filtering, so lowercase input survives while other characters are
        ' removed. For example " dl1abc/p-x " becomes "DL1ABC/PX".
        Dim [call] = Regex.Replace((If(value, "")).Trim().ToUpperInvariant(), "[^A-Z0-9/]", "")
        ' Caps the result at 10 characters. An 11-character result loses its last character, and
        ' input with nothing usable gives "".
        Return [call].Substring(0, Math.Min(10, [call].Length))
    End Function

    Private Shared ReadOnly BlockedWords As New HashSet(Of String)(StringComparer.Ordinal) From {
        "fuck", "fucking", "motherfucker", "asshole", "cunt", "arschloch", "wichser", "fotze", "hurensohn"}

    ''' <summary>Compact word blacklist for user-typed text.</summary>
    Public Shared Function HasBlockedText(value As String) As Boolean
        Dim folded As String
        Try
            ' FormKC folds compatibility forms, such as full-width letters, into their plain
            ' equivalents before lowercasing. A disguised spelling therefore still matches the
            ' list.
            folded = (If(value, "")).Normalize(NormalizationForm.FormKC).ToLowerInvariant()
        Catch ex As ArgumentException
            ' Normalize throws ArgumentException on malformed UTF-16 such as a lone surrogate. In
            ' that case only lowercasing is applied.
            folded = (If(value, "")).ToLowerInvariant()
        End Try
        ' Matches whole runs of letters and digits only. A listed word inside a longer word is not
        ' matched, while one set off by spaces or punctuation is.
        Return Regex.Matches(folded, "[\p{L}\p{N}]+").Cast(Of Match)().Any(Function(m) BlockedWords.Contains(m.Value))
    End Function

    Public Function IsBlocked(user As String) As Boolean
        SyncLock _gate
            ' The argument is normalized first, so any spelling that maps to the stored form
            ' counts as blocked.
            Return _state.BlockedCallsigns.Contains(NormalizeCallsign(user))
        End SyncLock
    End Function

    Public Function BlockedCallsigns() As List(Of String)
        SyncLock _gate
            ' Returns a copy, so callers can enumerate it while another thread blocks or unblocks.
            Return New List(Of String)(_state.BlockedCallsigns)
        End SyncLock
    End Function

    ''' <summary>Add or remove one real callsign and persist immediately.</summary>
    Public Function SetBlocked(user As String, blocked As Boolean, ownCallsign As String) As Boolean
        Dim [call] = NormalizeCallsign(user)
        ' Same rule as CanTarget: empty input, the system sender and one's own callsign can never
        ' be blocked.
        If [call] = "" OrElse [call] = "SYSTEM" OrElse [call] = NormalizeCallsign(ownCallsign) Then Return False
        Dim ok As Boolean
        SyncLock _gate
            ' Removing first, then re-adding only when blocking, keeps the list free of duplicates
            ' whichever way the flag points.
            _state.BlockedCallsigns.Remove([call])
            If blocked Then _state.BlockedCallsigns.Add([call])
            _state.BlockedCallsigns.Sort(StringComparer.Ordinal)
            ' A False result means the in-memory list has already changed but the file has not.
            ok = Save()
        End SyncLock
        ' Raised outside the lock, so handlers can call IsBlocked or BlockedCallsigns without
        ' contending for _gate.
        RaiseEvent BlocksChanged()
        Return ok
    End Function

    Public ReadOnly Property RulesAccepted As Boolean
        Get
            SyncLock _gate
                Return _state.RulesAccepted = RulesVersion
            End SyncLock
        End Get
    End Property

    Public Function AcceptRules() As Boolean
        SyncLock _gate
            _state.RulesAccepted = RulesVersion
            Return Save()
        End SyncLock
    End Function

    Public ReadOnly Property Language As String
        Get
            SyncLock _gate
                ' Any stored value other than "de" reads as English.
                Return If(_state.Language = "de", "de", "en")
            End SyncLock
        End Get
    End Property

    Public Function SetLanguage(value As String) As Boolean
        SyncLock _gate
            ' Any value other than "de", including Nothing, stores "en".
            _state.Language = If(value = "de", "de", "en")
            Return Save()
        End SyncLock
    End Function

    ''' <summary>Return the English or German MorseChat safety text.</summary>
    Public Function Say(english As String, german As String) As String
        Return If(Language = "de", german, english)
    End Function

    ''' <summary>Generic rejection text for selected room or private text.</summary>
    Public ReadOnly Property FilteredMessage As String
        Get
            Return Say("[Typed message filtered]", "[Getippte Nachricht gefiltert]")
        End Get
    End Property

    ''' <summary>
    ''' Monotonic modal-dialog transition marker. Readers fail closed while
    ''' this value is odd.
    ''' </summary>
    Public ReadOnly Property ModalGeneration As Integer
        Get
            ' Volatile.Read ensures a thread sees the latest Interlocked update rather than a
            ' cached value.
            Return Volatile.Read(_modalGeneration)
        End Get
    End Property

    ''' <summary>True while any MorseChat modal safety dialog is open.</summary>
    Public ReadOnly Property ModalOpen As Boolean
        Get
            Return Volatile.Read(_modalDepth) > 0
        End Get
    End Property

    Public Sub EnterDialog()
        ' The depth rises before the generation bump, so the counter already reports a dialog open
        ' once the generation moves.
        Interlocked.Increment(_modalDepth)
        Interlocked.Increment(_modalGeneration)
    End Sub

    Public Sub LeaveDialog()
        ' This is the reverse order of EnterDialog: the generation moves before the depth drops
        ' back.
        Interlocked.Increment(_modalGeneration)
        Interlocked.Decrement(_modalDepth)
    End Sub

    Private Function Save() As Boolean
        Try
            ' Creates the folder on first save, so a fresh profile with no data folder still
            ' saves.
            Directory.CreateDirectory(Path.GetDirectoryName(_path))
            Dim tmp = _path & ".tmp"
            ' Writes UTF-8 without a BOM to the temporary file first, so an interrupted write does
            ' not leave the real file half-written.
            File.WriteAllText(tmp, JsonConvert.SerializeObject(_state, Formatting.Indented), New UTF8Encoding(False))
            MoveFile(tmp, _path, True)
            Return True
        Catch ex As Exception
            ' Any failure is reported as False rather than thrown. Callers turn that into the
            ' session-only warning.
            Return False
        End Try
    End Function

    Private Shared Function Clean(value As String, limit As Integer) As String
        ' Removes C0 control characters except tab, LF and CR, so line breaks survive in report
        ' text.
        Dim text = Regex.Replace(If(value, ""), "[\x00-\x08\x0B\x0C\x0E-\x1F]", "")
        Return text.Substring(0, Math.Min(limit, text.Length))
    End Function

    ''' <summary>Pre-fill the one public report destination with bounded text.</summary>
    Public Shared Function ReportBody(participant As String, reporter As String,
                                      room As String, utc As Date,
                                      message As String, reason As String) As String
        ' Rooms whose name starts with "PQ-" (any case) are reported as "Private QSO" instead of
        ' their identifier.
        Dim shownRoom = If(If(room, "").StartsWith("PQ-", StringComparison.OrdinalIgnoreCase),
                           "Private QSO", room)
        ' Callsigns here are normalized, and so capped at 10 characters. The room is capped at 80
        ' characters, and the message and reason at 1000 each.
        Return "MorseChat report" & vbCrLf &
               "Participant / Rufzeichen: " & NormalizeCallsign(participant) & vbCrLf &
               "From / Von: " & NormalizeCallsign(reporter) & vbCrLf &
               "Room / Raum: " & Clean(shownRoom, 80) & vbCrLf &
               "UTC: " & utc.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss 'UTC'") & vbCrLf & vbCrLf &
               "Selected message / Gewählte Nachricht:" & vbCrLf &
               Clean(message, 1000) & vbCrLf & vbCrLf &
               "Reason / Grund:" & vbCrLf &
               Clean(reason, 1000)
    End Function

    Public Shared Function ReportMailto(body As String) As String
        ' The body is cut to 5000 characters before percent-encoding. The encoded link can
        ' therefore be longer, with CR/LF turned into %0D%0A.
        Return "mailto:" & SupportAddress & "?subject=MorseChat%20report&body=" &
               Uri.EscapeDataString(Clean(body, 5000))
    End Function

End Class

''' <summary>Theme-aware shared dialog styling and session-only persistence warning.</summary>
Class ClassChatSafetyUi

    Public Shared Function StyleDialog(dialog As Form) As ClassRemoteControlV2ChromeBar
        dialog.BackColor = ClassRemoteControlV2Theme.PanelBase
        dialog.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        ' Only the dialog's direct children are restyled. Input controls nested inside panels keep
        ' their own colors.
        For Each control As Control In dialog.Controls
            If TypeOf control Is TextBox OrElse TypeOf control Is ListBox OrElse TypeOf control Is ComboBox Then
                control.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                control.ForeColor = ClassRemoteControlV2Theme.TextPrimary
            End If
        Next
        ' A 40-pixel bar across the full client width, anchored left and right so it follows
        ' resizing, with the dialog title as its status text.
        Dim bar As New ClassRemoteControlV2ChromeBar With {
            .Location = Point.Empty,
            .Size = New Size(dialog.ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "MORSECHAT",
            .StatusText = dialog.Text,
            .ShowMinimize = False
        }
        dialog.Controls.Add(bar)
        ' The bar is added last and raised so it draws over any existing controls in the top 40
        ' pixels.
        bar.BringToFront()
        Return bar
    End Function

    ''' <summary>Return True when the rules are already accepted or are accepted now.</summary>
    Public Shared Function ShowRules(owner As IWin32Window, ownCallsign As String, Optional required As Boolean = False) As Boolean
        ' Only when the rules are required is an existing acceptance a reason to skip the dialog.
        ' Otherwise the dialog is always shown.
        If required AndAlso ClassChatSafety.Current.RulesAccepted Then Return True
        Using form As New FormChatSafety(required, ownCallsign)
            Return ShowModal(form, owner) = DialogResult.OK
        End Using
    End Function

    Public Shared Function ShowModal(dialog As Form, owner As IWin32Window) As DialogResult
        Dim safety = ClassChatSafety.Current
        ' Finally keeps the depth balanced even if ShowDialog throws.
        safety.EnterDialog()
        Try
            Return dialog.ShowDialog(owner)
        Finally
            safety.LeaveDialog()
        End Try
    End Function

    Public Shared Function SessionOnlyText() As String
        Return ClassChatSafety.Current.Say(
            "Could not save. These choices apply only until you close OpenShack.",
            "Speichern nicht möglich. Die Auswahl gilt nur bis zum Schließen von OpenShack.")
    End Function

    Public Shared Sub WarnSessionOnly(owner As IWin32Window)
        MessageBox.Show(owner, SessionOnlyText(), "MorseChat")
    End Sub

    Public Shared Function ValidateTypedDraft(owner As IWin32Window, text As String) As Boolean
        If Not ClassChatSafety.HasBlockedText(text) Then Return True
        MessageBox.Show(owner, ClassChatSafety.Current.Say(
            "Please change the wording of your typed message.",
            "Bitte ändere den Text deiner Nachricht."), "MorseChat")
        Return False
    End Function

    Public Shared Function SelectedRow(grid As DataGridView) As DataGridViewRow
        ' Gives Nothing for a missing grid or when no row is selected. Otherwise it returns the
        ' first selected row.
        Return If(grid Is Nothing, Nothing, If(grid.SelectedRows.Count > 0, grid.SelectedRows(0), Nothing))
    End Function

    Public Shared Function CanTarget(user As String, ownCallsign As String) As Boolean
        Dim [call] = ClassChatSafety.NormalizeCallsign(user)
        Return [call] <> "" AndAlso [call] <> "SYSTEM" AndAlso [call] <> ClassChatSafety.NormalizeCallsign(ownCallsign)
    End Function

    Public Shared Sub Report(owner As IWin32Window, user As String, ownCallsign As String,
                             room As String, row As DataGridViewRow)
        If Not CanTarget(user, ownCallsign) Then Return
        ' Reads the message from column 2 and the timestamp from column 0's Tag. Convert.ToString
        ' turns a null cell into "".
        Dim message = If(row Is Nothing, "", Convert.ToString(row.Cells(2).Value))
        ' Falls back to the current UTC time when there is no row or the Tag holds no Date.
        Dim utc = If(row IsNot Nothing AndAlso TypeOf row.Cells(0).Tag Is Date, CDate(row.Cells(0).Tag), Date.UtcNow)
        Using form As New FormChatReport()
            form.SetReport(user, ownCallsign, room, utc, message)
            ShowModal(form, owner)
        End Using
    End Sub

    Public Shared Sub ToggleBlock(owner As IWin32Window, user As String, ownCallsign As String)
        If Not CanTarget(user, ownCallsign) Then Return
        With ClassChatSafety.Current
            ' Flips the current block state. A failed save still leaves the flip in effect for
            ' this session, so the warning says so.
            If Not .SetBlocked(user, Not .IsBlocked(user), ownCallsign) Then
                WarnSessionOnly(owner)
            End If
        End With
    End Sub

    ''' <summary>The sender of a symbol row's key: the callsign, before any "|" suffix.</summary>
    Public Shared Function SenderFromLogKey(logKey As String) As String
        ' A key without "|" is returned whole, and Nothing gives "". For example "DL1ABC|42" gives
        ' "DL1ABC".
        Return If(logKey, "").Split("|"c)(0)
    End Function

    Public Shared Sub RemoveBlockedRows(grid As DataGridView, callsignColumn As Integer)
        ' Walks from the last row to the first, so RemoveAt never shifts a row that has not been
        ' checked yet.
        For index As Integer = grid.Rows.Count - 1 To 0 Step -1
            If ClassChatSafety.Current.IsBlocked(Convert.ToString(grid.Rows(index).Cells(callsignColumn).Value)) Then
                grid.Rows.RemoveAt(index)
            End If
        Next
    End Sub

End Class
End Namespace
