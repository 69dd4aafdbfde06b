Namespace CW1

    ''' <summary>Result of one RX Groups trainer run.</summary>
    Public Class ClassRxGroupsResult
        ''' <summary>Category (IARU HST).</summary>
        Public Property Category As String = ""
        ''' <summary>Speed in CpM.</summary>
        Public Property SpeedMarks As Integer
        ''' <summary>
        ''' Written unchanged into the result file after the sheet.
        ''' </summary>
        Public Property SentText As String = ""
        Public Property CopyText As String = ""
        ''' <summary>Per character column: classification for coloring.</summary>
        Public Property Columns As New List(Of ClassTrainerCopyDiff.CopyDiffColumn)
        Public Property SentMarks As Integer
        Public Property Correct As Integer
        ''' <summary>Incorrect: character present in both, but incorrect.</summary>
        Public Property Wrong As Integer
        ''' <summary>Character not written.</summary>
        Public Property Missed As Integer
        ''' <summary>Character written without counterpart in the text.</summary>
        Public Property Extra As Integer
        ''' <summary>
        ''' Set by the caller; Valid and Score depend only on this value, not on Wrong, Missed and
        ''' Extra.
        ''' </summary>
        Public Property Errors As Integer
        Public Property GroupErrors As New List(Of Integer)
        Public ReadOnly Property Valid As Boolean
            Get
                ' The limit 5 is repeated in the exporter's "not scored" text.
                Return Errors <= 5
            End Get
        End Property
        ''' <summary>Speed minus errors (missing + incorrect + extra);
        ''' 0 when the run is not valid.</summary>
        Public ReadOnly Property Score As Integer
            Get
                ' Example: speed 100 with 3 errors scores 97; Math.Max keeps the score at 0 or
                ' above when the errors exceed the speed.
                If Not Valid Then Return 0
                Return Math.Max(0, SpeedMarks - Errors)
            End Get
        End Property
        Public ReadOnly Property AccuracyPercent As Double
            Get
                ' Without this check, 100.0 * Correct / 0 would give Infinity or NaN in the CSV.
                If SentMarks <= 0 Then Return 0.0
                Return 100.0 * Correct / SentMarks
            End Get
        End Property
    End Class

End Namespace
