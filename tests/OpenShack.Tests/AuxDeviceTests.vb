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

    ''' <summary>The module needs the com0com pair COM25/COM26, which only Windows has; without
    ''' it the module reports SKIPPED and so does this test.</summary>
    <SkippableFact>
    Public Sub Kat500Power()
        Dim report = TestKat500Power.RunTests()
        Skip.If(report.Contains("SKIPPED:"), report)
        SelfTestReport.AssertPassed(report)
    End Sub

End Class
