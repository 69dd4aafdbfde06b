Imports System.IO.Ports

Namespace CW1
''' <summary>Serial port lookups for the Box connection list.</summary>
Public Class ClassComPortHelper

    ''' <summary>One entry of the port list: the port name and what the system says it is.</summary>
    Public Class ComPortInfo
        Public Property PortName As String = ""
        Public Property Description As String = ""

        ''' <summary>The number part of the name, "5" for COM5; the whole name when it has none.</summary>
        Public ReadOnly Property PortNumber As String
            Get
                Dim name As String = If(PortName, "").Trim()
                If name.StartsWith("COM", StringComparison.OrdinalIgnoreCase) Then Return name.Substring(3)
                Return name
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(String.IsNullOrEmpty(Description), PortName, $"{PortName} ({Description})")
        End Function
    End Class

    ''' <summary>True when the system lists the port now; the name's case is ignored.</summary>
    Public Shared Function IsPortPresent(portName As String) As Boolean
        If String.IsNullOrWhiteSpace(portName) Then Return False
        Try
            Return SerialPort.GetPortNames().Any(Function(p) String.Equals(p, portName.Trim(), StringComparison.OrdinalIgnoreCase))
        Catch
            Return False
        End Try
    End Function

End Class
End Namespace
