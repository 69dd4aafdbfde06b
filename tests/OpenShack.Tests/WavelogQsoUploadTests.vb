Imports CW1

''' <summary>The Wavelog QSO upload.</summary>
Public Class WavelogQsoUploadTests

    <Fact>
    Public Sub WavelogQsoUpload()
        SelfTestReport.AssertPassed(TestWavelogQsoUpload.RunTests())
    End Sub

End Class
