Namespace CW1
''' <summary>Where a PTT that the remote PTT authority holds was asked for.</summary>
Public Enum PttSource
    ''' <summary>At this end: the operator's button, footswitch or keyer.</summary>
    Local
    ''' <summary>At the other end of the remote session, arriving as a verb.</summary>
    Remote
End Enum
End Namespace
