Namespace CW1
''' <summary>Updates a chat window's title; marshalled to the window's thread when needed.</summary>
Public Delegate Sub TitleUpdateHandler()
End Namespace
