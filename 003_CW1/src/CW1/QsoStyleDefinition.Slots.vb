Namespace CW1

    Partial Public Class QsoStyleDefinition
        ''' <summary>The length of one slot of the QSO band in this style, in ms (0 = untimed).</summary>
        Public Property SlotMs As Integer
    End Class

End Namespace
