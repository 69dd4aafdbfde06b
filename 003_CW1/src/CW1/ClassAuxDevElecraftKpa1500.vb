Namespace CW1
''' <summary>
''' Elecraft KPA1500 amplifier with its built-in tuner on its serial port. Queries and answers are text tokens of the form
''' ^XX...; (ON power, OS operate/standby, WS watts and SWR x 10, BN band, TM temperature, FL
''' fault, VI PA voltage and current x 10, AN antenna, BYP tuner bypass, TP tune in progress).
''' The tuner is announced as TUNER_n beside AMP_n. An amplifier that does not answer is shown OFF.
''' </summary>
Public Class ClassAuxDevElecraftKpa1500
    Inherits ClassAuxDevElecraftKpa500

    Public Sub New(config As Kpa1500Config)
        MyBase.New(If(config?.ComPort, ""),
                   New AuxAmpModel() With {
                       .DeviceName = "KPA1500",
                       .RatedPower = 1500,
                       .Standby = True,
                       .Fault = "OFF",
                       .SupportedBands = "160;80;60;40;30;20;17;15;12;10;6",
                       .AntCount = 2
                   },
                   New AuxTunerModel() With {
                       .DeviceName = "KPA1500",
                       .AntCount = 2,
                       .SupportedBands = "160;80;60;40;30;20;17;15;12;10;6"
                   })
    End Sub

    Protected Overrides ReadOnly Property PollQueries As String
        Get
            Return "^ON;^OS;^WS;^BN;^TM;^FL;^VI;^AN;^BYP;^TP;"
        End Get
    End Property

    Protected Overrides Sub ApplyToken(code As String, value As String)
        MyBase.ApplyToken(code, value)
        Select Case code
            Case "WS"
                _tunerModel.StandingWaveRatio = _ampModel.StandingWaveRatio
                _tunerModel.ForwardPower = _ampModel.OutputPower
            Case "AN"
                _ampModel.AntActive = CInt(Val(value))
                _tunerModel.AntActive = _ampModel.AntActive
            Case "BY"
                _tunerModel.Bypass = value.EndsWith("1")
            Case "TP"
                _tunerModel.InTune = (value = "1")
        End Select
        _tunerModel.Standby = (_ampModel.Fault = "OFF")
    End Sub

    Protected Overrides Function CommandText(c As String) As String
        Select Case c
            Case "ANT_1", "ANT_2" : Return $"^AN{c.Substring(4)};"
            Case "BYP_ON" : Return "^BYP1;"
            Case "BYP_OFF" : Return "^BYP0;"
            Case "TUNE" : Return "^FT;"
            Case Else : Return MyBase.CommandText(c)
        End Select
    End Function

End Class
End Namespace
