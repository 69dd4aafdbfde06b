' Waits outside the test project until ClassRemoteConnectSettings (WavelogStation, WavelogQsoResult)
' is in the build with ClassWavelogQsoService; then it moves to tests/OpenShack.Tests/.
Imports CW1

''' <summary>The Wavelog QSO upload.</summary>
Public Class WavelogQsoUploadTests

    <Fact>
    Public Sub WavelogQsoUpload()
        SelfTestReport.AssertPassed(TestWavelogQsoUpload.RunTests())
    End Sub

End Class
