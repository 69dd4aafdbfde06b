' Declares the delegate signatures for the form's events (decoded text, key periods, box
' diagnostics and connection status, keyer and Winkey proxy reports, metrics window closing), plus
' a private enum that chooses between a full-panel view and a text-only view.
Imports System.IO.Ports
Imports System.Media
Imports System.Net.Sockets
Imports NAudio.Wave

Namespace CW1
Partial Public Class FormDecoding
    Inherits ClassRemoteControlV2FormBase

#Region "Events Client"

    Public Delegate Sub TextDecodedEventHandler(text As String, newSign As String)
    Public Delegate Sub SignalDetectedEventHandler()
    ''' <summary>
    ''' keyDown marks the period as key-down or key-up, and durationUs is a Long giving its length.
    ''' </summary>
    Public Delegate Sub KeyPeriodReceivedEventHandler(keyDown As Boolean, durationUs As Long)
    Public Delegate Sub BoxDiagnosticReceivedEventHandler(line As String)
    Public Delegate Sub BoxConnectionStatusChangedEventHandler(connected As Boolean, message As String)
    Public Delegate Sub KeyerWpmReportedEventHandler(wpm As Integer)
    ''' <summary>
    ''' Handlers receive ClassWinkeyProxyService.WinkeyProxyState, so they depend on that service's
    ''' nested type.
    ''' </summary>
    Public Delegate Sub WinkeyProxyStateChangedEventHandler(state As ClassWinkeyProxyService.WinkeyProxyState)
    Public Delegate Sub WinkeyEchoByteEventHandler(value As Byte)
    Public Delegate Sub WinkeyLoggerBytesEventHandler(bytes() As Byte)
    Public Delegate Sub KeyerLayoutReportedEventHandler()
    Public Delegate Sub MetricsWindowClosedEventHandler(byOperator As Boolean)

#End Region

    Public Delegate Sub DelegateSerialPortLocalIn_HandleIt()

#Region "Formes"

    ''' <summary>
    ''' Private, so only this form's own code can use or switch between the two modes.
    ''' </summary>
    Private Enum DecodingViewMode
        FullPanel
        TextOnly
    End Enum

#End Region

End Class
End Namespace
