Namespace CW1
Partial Class FormContestArena

    ''' <summary>RIT step of one lower-knob click while RIT is on.</summary>
    Private Const KnobRitStepHz As Integer = 18

    ''' <summary>The RIT offset the knob's button took off, brought back by the next press.</summary>
    Private _knobRitMemoryHz As Integer
    Private _knobRitOn As Boolean

    Friend Function RitIsOn() As Boolean
        Return _knobRitOn OrElse _engine.RitHz <> 0
    End Function

    ''' <summary>The knob's button: an offset on goes to 0 Hz and is remembered; the next press
    ''' brings it back (RIT on at 0 Hz when nothing was remembered).</summary>
    Friend Sub ToggleRitFromKnob()
        If RitIsOn() Then
            _knobRitMemoryHz = _engine.RitHz
            _engine.RitHz = 0
            _knobRitOn = False
        Else
            _engine.RitHz = _knobRitMemoryHz
            _knobRitOn = True
        End If
        SyncRxControls()
    End Sub

    Public Sub OnVfoKnobChord(slot As Integer) Implements IVfoKnobListener.OnVfoKnobChord
        If slot = 0 Then
            ToggleRitFromKnob()
        ElseIf RitIsOn() AndAlso (slot = 5 OrElse slot = 6) Then
            _engine.RitHz += Math.Sign(VfoKnobClicks(slot)) * KnobRitStepHz
            SyncRxControls()
        Else
            TuneVfoClicks(VfoKnobClicks(slot))
        End If
    End Sub
End Class
End Namespace
