Imports System.Globalization
Imports System.Text

Namespace CW1
''' <summary>
''' The client's rig proxy for a logger that speaks TS-2000 CAT (the TRX role): the TS-2000
''' responder answers the logger from the proxy's snapshot of the remote rig, and every change the
''' logger makes goes out as a rigctld command (BytesOutbound) to the host's rigctld.
''' </summary>
Public NotInheritable Class ClassRemoteRigctldProxyService
    Implements ITs2000RigBackend

    ''' <summary>A rigctld command line for the host's rigctld.</summary>
    Public Event BytesOutbound(bytes As Byte())

    ''' <summary>TS-2000 mode digits and Hamlib's mode names (1 LSB, 2 USB, 3 CW, 4 FM, 5 AM, 6 FSK, 7 CW-R, 9 FSK-R).</summary>
    Private Shared ReadOnly HamlibModes As New Dictionary(Of String, String) From {
        {"1", "LSB"}, {"2", "USB"}, {"3", "CW"}, {"4", "FM"}, {"5", "AM"}, {"6", "RTTY"}, {"7", "CWR"}, {"9", "RTTYR"}}

    Private ReadOnly _responder As ClassTs2000CatResponder
    Private _trxVfoAFrequencyHz As Long
    Private _trxVfoBFrequencyHz As Long
    Private _trxModeCode As String = "3"
    Private _hasTrxFrequencySnapshot As Boolean
    Private _rxVfo As Integer
    Private _split As Integer
    Private _ptt As Integer
    Private _ritEnabled, _ritOffsetHz, _xitEnabled, _xitOffsetHz As Integer

    Public Sub New()
        _responder = New ClassTs2000CatResponder(Me)
    End Sub

    ''' <summary>The logger's CAT text; the responder's replies go to replied.</summary>
    Private Sub ProcessTrxCatText(text As String, replied As Action(Of String))
        _responder.Feed(text, replied)
    End Sub

    ''' <summary>The host rigctld's answer to the plain "f" read fills the frequency snapshot.</summary>
    Public Sub ProcessRigctldReply(text As String)
        Dim hz As Long
        If Long.TryParse(If(text, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, hz) AndAlso hz > 0 Then
            _trxVfoAFrequencyHz = hz
            _hasTrxFrequencySnapshot = True
        End If
    End Sub

    Private Sub Forward(command As String)
        RaiseEvent BytesOutbound(Encoding.ASCII.GetBytes(command & ChrW(10)))
    End Sub

    Public ReadOnly Property VfoAHz As Long Implements ITs2000RigBackend.VfoAHz
        Get
            Return _trxVfoAFrequencyHz
        End Get
    End Property

    Public ReadOnly Property VfoBHz As Long Implements ITs2000RigBackend.VfoBHz
        Get
            Return _trxVfoBFrequencyHz
        End Get
    End Property

    Public ReadOnly Property ModeCode As String Implements ITs2000RigBackend.ModeCode
        Get
            Return _trxModeCode
        End Get
    End Property

    Public ReadOnly Property RxVfo As Integer Implements ITs2000RigBackend.RxVfo
        Get
            Return _rxVfo
        End Get
    End Property

    Public ReadOnly Property TxVfo As Integer Implements ITs2000RigBackend.TxVfo
        Get
            Return _split
        End Get
    End Property

    Public ReadOnly Property SplitEnabled As Integer Implements ITs2000RigBackend.SplitEnabled
        Get
            Return _split
        End Get
    End Property

    Public ReadOnly Property Ptt As Integer Implements ITs2000RigBackend.Ptt
        Get
            Return _ptt
        End Get
    End Property

    Public ReadOnly Property RitOffsetHz As Integer Implements ITs2000RigBackend.RitOffsetHz
        Get
            Return _ritOffsetHz
        End Get
    End Property

    Public ReadOnly Property RitEnabled As Integer Implements ITs2000RigBackend.RitEnabled
        Get
            Return _ritEnabled
        End Get
    End Property

    Public ReadOnly Property XitOffsetHz As Integer Implements ITs2000RigBackend.XitOffsetHz
        Get
            Return _xitOffsetHz
        End Get
    End Property

    Public ReadOnly Property XitEnabled As Integer Implements ITs2000RigBackend.XitEnabled
        Get
            Return _xitEnabled
        End Get
    End Property

    ''' <summary>Until the host's rigctld has reported a frequency, a read asks it for one.</summary>
    Public Sub RefreshForRead(waitForFrequency As Boolean) Implements ITs2000RigBackend.RefreshForRead
        If Not _hasTrxFrequencySnapshot Then Forward("f")
    End Sub

    Public Sub SetFrequency(vfo As Integer, hz As Long) Implements ITs2000RigBackend.SetFrequency
        If vfo = 1 Then _trxVfoBFrequencyHz = hz Else _trxVfoAFrequencyHz = hz
        Forward(If(vfo = 1, "I ", "F ") & hz.ToString(CultureInfo.InvariantCulture))
    End Sub

    Public Sub SetMode(modeCode As String) Implements ITs2000RigBackend.SetMode
        Dim mode As String = Nothing
        If Not HamlibModes.TryGetValue(modeCode, mode) Then Return
        _trxModeCode = modeCode
        Forward("M " & mode & " 0")
    End Sub

    ''' <summary>The logger's receive VFO only chooses which snapshot it reads; the rig is not switched.</summary>
    Public Sub SetRxVfo(vfo As Integer) Implements ITs2000RigBackend.SetRxVfo
        _rxVfo = vfo
    End Sub

    Public Sub SetSplit(enabled As Integer) Implements ITs2000RigBackend.SetSplit
        _split = If(enabled <> 0, 1, 0)
        Forward(If(_split = 1, "S 1 VFOB", "S 0 VFOA"))
    End Sub

    Public Sub SetRit(enabled As Integer, offsetHz As Integer) Implements ITs2000RigBackend.SetRit
        _ritEnabled = enabled
        _ritOffsetHz = offsetHz
        Forward("J " & If(enabled = 1, offsetHz, 0).ToString(CultureInfo.InvariantCulture))
    End Sub

    Public Sub SetXit(enabled As Integer, offsetHz As Integer) Implements ITs2000RigBackend.SetXit
        _xitEnabled = enabled
        _xitOffsetHz = offsetHz
        Forward("Z " & If(enabled = 1, offsetHz, 0).ToString(CultureInfo.InvariantCulture))
    End Sub

    Public Sub SetPtt(enabled As Integer) Implements ITs2000RigBackend.SetPtt
        _ptt = enabled
        Forward("T " & enabled.ToString(CultureInfo.InvariantCulture))
    End Sub

    Public Sub Trace(eventTag As String, detail As String) Implements ITs2000RigBackend.Trace
        Debug.WriteLine($"TS-2000 proxy {eventTag}: {detail}")
    End Sub
End Class
End Namespace
