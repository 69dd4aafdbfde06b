Namespace CW1
Partial Public Class ClassContestArenaEngine

    ''' <summary>True while a QSO partner is in the QSO (neither done nor gone).</summary>
    Friend ReadOnly Property HasActiveOperator As Boolean
        Get
            Return QsoHasActivePartner
        End Get
    End Property

    ''' <summary>The QSO simulation of the session: the operators of the pile-up that wait, and
    ''' the callers made of them.</summary>
    Friend ReadOnly Property Sim As QsoSimulation
        Get
            Return New QsoSimulation(Me)
        End Get
    End Property

    Friend NotInheritable Class QsoSimulation
        Private ReadOnly _engine As ClassContestArenaEngine

        Friend Sub New(engine As ClassContestArenaEngine)
            _engine = engine
        End Sub

        ''' <summary>The operators of the pile-up that wait to be picked.</summary>
        Friend ReadOnly Property Pool As QsoOperatorPool
            Get
                Return _engine.PartnerQsoImpl()?.ActivePool
            End Get
        End Property

        ''' <summary>A caller for op at the session's settings; with LIDS on, it may turn out an
        ''' impatient one.</summary>
        Friend Function TryCreateLid(op As ClassQsoSimOperator) As ClassContestCaller
            Return _engine.NewQsoCaller(op)
        End Function
    End Class

End Class
End Namespace
