Namespace CW1

''' <summary>The rows of one QRM stranger's openings: the roll it was given, each index a claim
''' roll (the delegate cache's sampled row pairs).</summary>
Friend NotInheritable Class RangeRowClosure
    Public agcj As Integer

    Public Sub New(other As RangeRowClosure)
        If other IsNot Nothing Then agcj = other.agcj
    End Sub

    Public Function agck(i As Integer) As (String, Boolean)
        Return ClassContestCallerPool.QrmStrangerOpening(agcj, False, i, "")
    End Function
End Class

''' <summary>One draw of a sampled function, whatever the index.</summary>
Friend NotInheritable Class SampleClosure
    Public aggf As Func(Of Integer)

    Public Function aggg(i As Integer) As Integer
        Return aggf()
    End Function
End Class

''' <summary>Whether a value lies within both bounds, both included.</summary>
Friend NotInheritable Class BoundsClosure
    Public aggh As Integer
    Public aggi As Integer

    Public Function aggj(v As Integer) As Boolean
        Return v >= aggh AndAlso v <= aggi
    End Function
End Class

End Namespace
