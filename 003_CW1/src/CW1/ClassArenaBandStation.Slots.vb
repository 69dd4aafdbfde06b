Namespace CW1

Partial Public Class ClassArenaBandStation

    ''' <summary>The QSO style the station was set up for; Nothing takes the context's.</summary>
    Public ReadOnly Property Style As QsoStyleDefinition

    ''' <summary>A station of the QSO band in the given style, on the split frequency, its
    ''' operator CQing with the generator's texts.</summary>
    Public Sub New(persona As QsoPersona, style As QsoStyleDefinition, generator As ClassQsoContentGenerator)
        Me.New(persona, New ClassQsoSimOperator(generator, persona, style.Id, "", QsoOperatorState.Cqing, style.Contest, False), ClassArenaVfo.SplitTxHz)
        _Style = style
        OpFactory = Function() New ClassQsoSimOperator(generator, persona, style.Id, "", QsoOperatorState.Cqing, style.Contest, False)
    End Sub

    ''' <summary>The style a conversation on the band runs in: the station's own, else the context's.</summary>
    Private Function StyleIdFor(ctx As ArenaBandContext) As String
        Return If(Style IsNot Nothing, Style.Id, ctx.StyleId)
    End Function

    ''' <summary>The persona's DXCC entity, from its call where the persona names none.</summary>
    Private Shared Function EntityOf(p As QsoPersona) As String
        Return If(String.IsNullOrEmpty(p.DxccPrefix), ClassCtyDat.Instance.Resolve(p.Callsign).DxccPrefix, p.DxccPrefix)
    End Function

End Class

End Namespace
