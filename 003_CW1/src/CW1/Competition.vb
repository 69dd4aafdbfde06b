' Provides charset helpers for competition input, plus the plain data records that hold a
' competition session's results. ClassCompetitionCharset has only shared members: Filter and
' FilterTextBox reduce text to an allowed charset in uppercase, Selected narrows a chosen charset
' to letters for character targets, and TargetLabel builds a display label from the same target
' test. The records nest: a CompetitionSession holds competitor records, and each record holds one
' result list per module.
Namespace CW1
''' <summary>Utility functions for competition charset handling.</summary>
Public NotInheritable Class ClassCompetitionCharset
    Public Const Letters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    Public Const Mixed As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789/=?."

    ''' <summary>
    ''' Callsign is the letters plus digits and slash, so the "=?." symbols from Mixed are not
    ''' allowed here.
    ''' </summary>
    Public Const Callsign As String =
        ClassCompetitionCharset.Letters & "0123456789/"

    ''' <summary>
    ''' The private constructor prevents instances, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Only "characters" and "groups", compared case-insensitively, count as character targets; any
    ''' other source, including Nothing, gives False.
    ''' </summary>
    Public Shared Function IsCharacterTarget(source As String) As Boolean
        Return String.Equals(source, "characters", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(source, "groups", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' True only when the distinct uppercased characters are exactly the 26 letters: the count
    ''' check plus the containment check mean every letter is present, while order and repeats are
    ''' ignored. Mixed has 40 distinct characters and fails, and Nothing becomes empty and fails.
    ''' </summary>
    Public Shared Function IsLetters(value As String) As Boolean
        Dim chars = If(value, "").ToUpperInvariant().Distinct().ToArray()
        Return chars.Length = ClassCompetitionCharset.Letters.Length AndAlso _
               chars.All(Function(ch) ClassCompetitionCharset.Letters.Contains(ch))
    End Function

    Public Shared Function Selected(launcher As String, lettersOnly As Boolean, source As String) As String
        Dim selectedValue = If(launcher, "").ToUpperInvariant()
        ' When letters-only is off or the target is not character-based, the uppercased launcher
        ' is returned unchanged.
        If (Not lettersOnly) OrElse (Not ClassCompetitionCharset.IsCharacterTarget(source)) Then Return selectedValue
        Dim filtered = New String(selectedValue.Where(Function(ch) ClassCompetitionCharset.Letters.Contains(ch)).ToArray())
        ' If filtering removes everything, as with a launcher of "0123", the unfiltered value is
        ' returned, so a non-empty launcher never yields an empty charset.
        Return If(filtered.Length > 0, filtered, selectedValue)
    End Function

    Public Shared Function Allows(ch As Char, charset As String) As Boolean
        ' Non-ASCII characters are rejected before uppercasing, so they cannot match through case
        ' mapping. The charset is searched for the uppercased character, so lowercase entries in
        ' the charset never match.
        If AscW(ch) > 127 Then Return False
        Return If(charset, "").Contains(Char.ToUpperInvariant(ch))
    End Function

    ''' <summary>
    ''' Keeps allowed characters in their original order, uppercased; a Nothing value gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function Filter(value As String, charset As String) As String
        Dim opt As New System.Text.StringBuilder()
        For Each ch In If(value, "")
            If ClassCompetitionCharset.Allows(ch, charset) Then
                opt.Append(Char.ToUpperInvariant(ch))
            End If
        Next
        Return opt.ToString()
    End Function

    Public Shared Sub FilterTextBox(input As TextBox, charset As String)
        Dim Text = input.Text
        Dim filterValue = ClassCompetitionCharset.Filter(Text, charset)
        ' Returning early when filtering changes nothing leaves the text and the caret untouched.
        If Text = filterValue Then Return
        ' Selection bounds are remapped by filtering the text before each bound. For example, with
        ' "a-b", the caret at 3 and the Letters charset, the prefix filters to "AB", so the caret
        ' moves to 2.
        Dim SelectionStart = Filter(Text.Substring(0, input.SelectionStart), charset).Length
        Dim SelectionEnd = Filter(Text.Substring(0, input.SelectionStart + input.SelectionLength), charset).Length
        input.Text = filterValue
        ' The selection length is the distance between the two remapped bounds, which keeps any
        ' highlighted range over the characters that survive filtering.
        input.Select(SelectionStart, SelectionEnd - SelectionStart)
    End Sub

    ''' <summary>
    ''' Non-character sources are returned as the label unchanged. For groups the length is
    ''' appended, as in "Char A-Z Group (5)" for a full-alphabet charset.
    ''' </summary>
    Public Shared Function TargetLabel(source As String, groupLength As Integer, charset As String) As String
        If Not ClassCompetitionCharset.IsCharacterTarget(source) Then Return source
        Dim prefix = If(ClassCompetitionCharset.IsLetters(charset), "Char A-Z", "Char Mixed")
        Return If(String.Equals(source, "groups", StringComparison.OrdinalIgnoreCase), $"{prefix} Group ({groupLength})", prefix)
    End Function
End Class

''' <summary>Competition result record for Tx (Code Transmission).</summary>
Public Class CompetitionAttemptResult
    Public Property SequenceNumber As Integer = 0
    Public Property CompetitorCategory As String = ""
    Public Property Category As String = ""
    Public Property Attempt As Integer = 0
    Public Property Score As Integer = 0
    Public Property Position As Integer = 0
    Public Property Errors As Integer = 0
    Public Property SpacesDeviation As Integer = 0
    ''' <summary>
    ''' The timestamp defaults to the moment the record object is created.
    ''' </summary>
    Public Property Timestamp As Date = Date.Now
    Public Property Valid As Boolean = True
End Class

Public Class CompetitionListeningQuizAnswerDetail
    Public Property Stage As Integer = 0
    Public Property CpM As Integer = 0
    Public Property Wpm As Integer = 0
    Public Property SelectedOption As Integer = 0
    Public Property CorrectOption As Integer = 0
    Public Property IsCorrect As Boolean = False
    Public Property Points As Integer = 0
    Public Property Timestamp As Date = Date.Now
End Class

Public Class CompetitionListeningQuizResult
    Public Property SequenceNumber As Integer = 0
    Public Property CompetitorCategory As String = ""
    Public Property Attempt As Integer = 1
    Public Property Score As Integer = 0
    Public Property MaxCorrectCpM As Integer = 0
    Public Property Timestamp As Date = Date.Now
    Public Property Valid As Boolean = True
    ''' <summary>
    ''' Holds one entry for each answered quiz stage.
    ''' </summary>
    Public Property Details As New List(Of CompetitionListeningQuizAnswerDetail)
End Class

''' <summary>Competition result record for Listening Exercise.</summary>
Public Class CompetitionListeningResult
    Public Property SequenceNumber As Integer = 0
    Public Property CompetitorCategory As String = ""
    Public Property Attempt As Integer = 0
    Public Property SimilarityPercent As Single = 0
    Public Property TimeMs As Long = 0
    Public Property CpM As Integer = 0
    Public Property Frequency As Integer = 0
    Public Property Timestamp As Date = Date.Now
    Public Property Valid As Boolean = True
End Class

''' <summary>Competition result record for RufzXP - the best CpM and score.</summary>
Public Class CompetitionRufzXPResult
    Public Property SequenceNumber As Integer = 0
    Public Property CompetitorCategory As String = ""
    Public Property Attempt As Integer = 0
    Public Property Score As Integer = 0
    Public Property BestCpM As Integer = 0
    Public Property Timestamp As Date = Date.Now
    Public Property Valid As Boolean = True
End Class

''' <summary>Competition result record for Pile-Up simulation.</summary>
Public Class CompetitionPileUpResult
    Public Property SequenceNumber As Integer = 0
    Public Property CompetitorCategory As String = ""
    Public Property Attempt As Integer = 1
    Public Property Score As Integer = 0
    Public Property Timestamp As Date = Date.Now
    Public Property Valid As Boolean = True
End Class

''' <summary>Aggregated record for a single competitor across all modules.</summary>
Public Class CompetitionCompetitorRecord
    Public Property Callsign As String = ""
    Public Property CompetitorCategory As String = "Regular"
    Public Property TxResults As New List(Of CompetitionAttemptResult)
    Public Property RxResults As New List(Of CompetitionListeningResult)
    Public Property ListeningResults As New List(Of CompetitionListeningQuizResult)
    Public Property RufzXPResults As New List(Of CompetitionRufzXPResult)
    Public Property PileUpResults As New List(Of CompetitionPileUpResult)
End Class

''' <summary>Competition session that contains all competitor results.</summary>
Public Class CompetitionSession
    Public Property SessionName As String = ""
    Public Property CreatedAt As Date = Date.Now
    ''' <summary>
    ''' Defaults to the name of the machine that creates the session.
    ''' </summary>
    Public Property Workstation As String = Environment.MachineName
    ''' <summary>
    ''' The counter starts at 1; nothing in these classes advances it.
    ''' </summary>
    Public Property NextSequenceNumber As Integer = 1
    Public Property Competitors As New List(Of CompetitionCompetitorRecord)
End Class
End Namespace
