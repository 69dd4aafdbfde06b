Imports CW1

''' <summary>The DX Arena engine: contests, callers, scoring.</summary>
Public Class ArenaEngineTests

    ''' <summary>ARRL DX: the side of a row is the side of its call; a W/VE call brings a state, a DX
    ''' call a power, and a row with the other side's column is skipped as wrong-sided.</summary>
    <Fact>
    Public Sub ArrlDxListTakesTheSideFromTheCall()
        Dim list = ClassArrlDxService.Parse("!!Order!!,Call,Name,State,Power" & vbCrLf &
                                            "W2ABC,,,KW," & vbCrLf & "DL9ZZ,,MA," & vbCrLf &
                                            "K1ZZ,,MA," & vbCrLf & "W1XX,,XX," & vbCrLf &
                                            "G3XYZ,,,100," & vbCrLf & "G1XX,,,C,")
        Assert.True(list.IsValid)
        Assert.Equal(2, list.WrongSide)
        Assert.Equal({"K1ZZ"}, list.Wve.Select(Function(x) x.Callsign).ToArray())
        Assert.Equal({"G3XYZ"}, list.Dx.Select(Function(x) x.Callsign).ToArray())
        Assert.False(ClassArrlDxService.Parse("!!Order!!,Call,Name,State" & vbCrLf & "K1ZZ,,MA,").IsValid)
        Assert.Equal("CA", ClassArrlDxService.FallbackExchange("W6XYZ", True))
        Assert.Equal("ON", ClassArrlDxService.FallbackExchange("VE3ABC", True))
        Assert.False(ClassArrlDxService.IsWveCall("KH6XYZ"))
    End Sub

End Class
