' Waits outside the test project until FormDecoding (decoder area) is in the build, with a
' member that takes an imported attempt's timings and decoded text (the one check of the 29 that
' FormTX.Decoder.vb cannot meet yet); then it moves into tests/OpenShack.Tests/TrainerSelfTests.vb.
Imports CW1

Partial Public Class TrainerSelfTests

    <Fact>
    Public Sub TxLiveResultsWindow()
        SelfTestReport.AssertPassed(TestTxLiveResultsWindow.RunTests())
    End Sub

End Class
