Namespace CW1
''' <summary>
''' Keys an Elecraft K4 over its remote TCP port (9205) with its text commands: "KY text;" sends
''' CW that the radio keys itself, "TX;" / "RX;" switch PTT. The radio's own lines are read and
''' dropped.
''' </summary>
Public NotInheritable Class ClassK4KeyerService
    Inherits ClassTcpKeyerServiceBase

    Public Sub New(host As String, port As Integer)
        MyBase.New(host, port, "K4")
    End Sub

    Public Function SendTextAsync(text As String) As Task
        Return SendCommandAsync("KY " & If(text, "").Replace(";", "") & ";")
    End Function

    Public Function SetPttAsync(isOn As Boolean) As Task
        Return SendCommandAsync(If(isOn, "TX;", "RX;"))
    End Function

End Class
End Namespace
