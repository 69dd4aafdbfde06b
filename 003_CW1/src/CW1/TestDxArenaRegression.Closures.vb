Namespace CW1

''' <summary>The rows of one QRM stranger's openings: the roll it was given, each index a claim
''' roll (the delegate cache's sampled row pairs).</summary>
Friend NotInheritable Class RangeRowClosure
    Public Roll As Integer

    Public Sub New(other As RangeRowClosure)
        If other IsNot Nothing Then Roll = other.Roll
    End Sub

    Public Function OpeningAt(i As Integer) As (String, Boolean)
        Return ClassContestCallerPool.QrmStrangerOpening(Roll, False, i, "")
    End Function
End Class

''' <summary>One draw of a sampled function, whatever the index.</summary>
Friend NotInheritable Class SampleClosure
    Public Sample As Func(Of Integer)

    Public Function Draw(i As Integer) As Integer
        Return Sample()
    End Function
End Class

''' <summary>Whether a value lies within both bounds, both included.</summary>
Friend NotInheritable Class BoundsClosure
    Public Low As Integer
    Public High As Integer

    Public Function IsWithin(v As Integer) As Boolean
        Return v >= Low AndAlso v <= High
    End Function
End Class

End Namespace
