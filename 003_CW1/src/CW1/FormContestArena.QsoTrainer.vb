Namespace CW1
Partial Class FormContestArena

    ''' <summary>A station on the band started or stopped sending: the RX lamp follows it.</summary>
    Private Sub Engine_BandSoundingChanged()
        Engine_TransmissionStateChanged(False, _engine.BandSounding)
    End Sub

End Class
End Namespace
