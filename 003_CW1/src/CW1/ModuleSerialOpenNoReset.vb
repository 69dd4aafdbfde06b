Imports System.IO.Ports

Namespace CW1
''' <summary>
''' Opens a serial port with DTR and RTS held low, so a board that resets on a DTR edge (the
''' Box's USB bridge) keeps running.
''' </summary>
Public Module ModuleSerialOpenNoReset

    Public Sub OpenWithoutReset(port As SerialPort)
        port.DtrEnable = False
        port.RtsEnable = False
        port.Open()
        ' Some drivers raise the lines on open; they are dropped again at once.
        port.DtrEnable = False
        port.RtsEnable = False
    End Sub

End Module
End Namespace
