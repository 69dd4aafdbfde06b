Imports CW1

''' <summary>The Host Simulator: DX Arena as a remote demo station behind Remote Station.</summary>
Public Class HostSimulatorTests

    <Fact>
    Public Sub TestSimEchoTestPasses()
        SelfTestReport.AssertPassed(TestSimEchoTest.RunTests())
    End Sub

End Class
