Namespace CW1
''' <summary>
''' Marks a window as a rig remote control panel, so code that looks for the open panel can find
''' it among the open forms whatever its concrete class.
''' </summary>
Public Interface IRemoteControlForm
End Interface
End Namespace
