Namespace CW1
''' <summary>
''' Listening: a plain-language text is played and copied, then scored as in Quality RX. The
''' training setting offers the texts of the Listening folder; the competition setting plays
''' the event's competition text (competition.txt there).
''' </summary>
Public Class FormGehoerlesen
    Inherits FormQualitaetshoeren

    Private Const CompetitionFile As String = "competition.txt"
    Private ReadOnly _competition As Boolean

    Public Sub New(competition As Boolean)
        MyBase.New(If(competition, "Listening (Competition Text)", "Listening (Training)"), False)
        _competition = competition
        CmbText.Items.Clear()
        For Each file In TextFiles()
            CmbText.Items.Add(IO.Path.GetFileNameWithoutExtension(file))
        Next
        If CmbText.Items.Count > 0 Then
            CmbText.SelectedIndex = 0
        Else
            LblResult.Text = "Put the listening texts (.txt) into " & Folder()
        End If
    End Sub

    Private Shared Function Folder() As String
        Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "Texts", "Listening")
    End Function

    Protected Overrides Function TextFiles() As List(Of String)
        If Not IO.Directory.Exists(Folder()) Then Return New List(Of String)
        Return IO.Directory.GetFiles(Folder(), "*.txt").
            Where(Function(f) String.Equals(IO.Path.GetFileName(f), CompetitionFile, StringComparison.OrdinalIgnoreCase) = _competition).
            OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>Listening texts are the user's or the event's; none are generated.</summary>
    Public Overrides Sub checkIfTextsExistAndIfNotCreateTexts()
        IO.Directory.CreateDirectory(Folder())
    End Sub

End Class
End Namespace
