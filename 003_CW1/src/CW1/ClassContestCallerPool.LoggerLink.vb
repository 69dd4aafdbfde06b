Namespace CW1

    Partial Friend Class ClassContestCallerPool

        ''' <summary>Whether the user's transmitter is on now.</summary>
        Friend ReadOnly Property UserTransmitting As Boolean
            Get
                Return _userTransmitting
            End Get
        End Property

    End Class

End Namespace
