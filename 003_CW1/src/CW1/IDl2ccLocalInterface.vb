Namespace CW1
''' <summary>
''' The Box's raw command/status stream without a serial port, under the name the Box-side code
''' uses: the same stream as <see cref="IRenredexLocalInterface"/>, in the same line dialect as
''' the Box's serial port.
''' </summary>
Public Interface IDl2ccLocalInterface
    Inherits IRenredexLocalInterface
End Interface
End Namespace
