Namespace CW1
''' <summary>
''' The RENREDEX Box's local command stream handed out by a host (e.g. the virtual Box of the
''' host simulator): Write sends command bytes, DataReceived brings the Box's answers.
''' </summary>
Public Interface IRenredexLocalInterface
    Event DataReceived(data As Byte())
    Sub Write(data As Byte())
End Interface
End Namespace
