Namespace CW1
''' <summary>The targets of the trainer games: the words of a word file or the callsigns, or
''' random characters and groups.</summary>
Friend NotInheritable Class ClassGameTargets

    Private Sub New()
    End Sub

    ''' <summary>The words of the chosen file (its known characters only) for Words, the callsigns
    ''' for Callsigns; none for characters and groups.</summary>
    Public Shared Function LoadWords(targetSource As String, wordFiles As List(Of String), wordFileIndex As Integer) As List(Of String)
        Select Case targetSource
            Case "Words"
                If wordFiles.Count = 0 Then Return New List(Of String)
                Return IO.File.ReadAllText(wordFiles(wordFileIndex)).ToUpperInvariant().
                    Split(New Char() {" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).
                    Where(Function(w) w.All(AddressOf ClassTrainerTxDecoder.IsKnownCharacter)).ToList()
            Case "Callsigns"
                Return ClassMasterScpList.GetCallsigns().ToList()
        End Select
        Return New List(Of String)
    End Function

    ''' <summary>A random word when there are words, else random letters (and figures) of the length.</summary>
    Public Shared Function NextTarget(words As List(Of String), rng As Random, lettersOnly As Boolean, length As Integer) As String
        If words.Count > 0 Then Return words(rng.Next(words.Count))
        Dim charset = If(lettersOnly, "ABCDEFGHIJKLMNOPQRSTUVWXYZ", "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789")
        Return New String(Enumerable.Range(0, length).Select(Function(i) charset(rng.Next(charset.Length))).ToArray())
    End Function

End Class
End Namespace
