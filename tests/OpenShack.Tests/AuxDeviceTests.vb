Imports CW1

''' <summary>The aux devices' first-commit self-test modules, and the aux device jobs.</summary>
Public Class AuxDeviceTests

    <Fact>
    Public Sub AcomProtocol()
        SelfTestReport.AssertPassed(TestAcomProtocol.RunTests())
    End Sub

    <Fact>
    Public Sub AcomAdapters()
        SelfTestReport.AssertPassed(TestAcomAdapters.RunTests())
    End Sub

    <Fact>
    Public Sub MicroHamStackMax()
        SelfTestReport.AssertPassed(TestMicroHamStackMax.RunTests())
    End Sub

End Class
