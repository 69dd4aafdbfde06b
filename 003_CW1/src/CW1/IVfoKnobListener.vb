Namespace CW1
''' <summary>
''' A window that takes the VFO knob's key chords while it holds the claim in
''' <see cref="ClassVfoKnobHotkeys"/>.
''' </summary>
Public Interface IVfoKnobListener
    ''' <summary>Called on the UI thread with the chord's slot, 0 to SlotCount - 1.</summary>
    Sub OnVfoKnobChord(slot As Integer)
End Interface
End Namespace
