Namespace CW1
''' <summary>Practice texts: random letter groups and the callsigns of the MASTER.SCP list.</summary>
Public Class ClassTexts
    Private Const GroupLength As Integer = 5

    ''' <summary>
    ''' count groups of five characters drawn from characterSet, separated by spaces; no
    ''' character comes three times in a row, across groups neither.
    ''' </summary>
    Public Shared Function GenerateGroups(characterSet As String, count As Integer, rnd As Random) As String
        Dim text As New Text.StringBuilder()
        Dim last As Char = Nothing, previous As Char = Nothing
        For group = 1 To count
            If group > 1 Then text.Append(" "c)
            For i = 1 To GroupLength
                Dim c As Char
                Do
                    c = characterSet(rnd.Next(characterSet.Length))
                Loop While c = last AndAlso c = previous AndAlso characterSet.Distinct().Count() > 1
                text.Append(c)
                previous = last
                last = c
            Next
        Next
        Return text.ToString()
    End Function

    ''' <summary>The callsigns of the active MASTER.SCP list (empty when there is none).</summary>
    Public Function LoadMasterCallsigns() As List(Of String)
        Return ClassMasterScpList.GetCallsigns().ToList()
    End Function
End Class
End Namespace
