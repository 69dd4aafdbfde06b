Imports System.Drawing

Namespace CW1
''' <summary>A radio's spectrum scope as the waterfall sees it.</summary>
Public Interface IRadioScopeAdapter
    Event SweepCompleted(ByVal sweep As ClassSpectrumSweep)
    Event VfoChanged(ByVal frequencyHz As Long)
    Event StatusChanged(ByVal text As String, ByVal color As Color)
    ReadOnly Property VendorName As String
    ReadOnly Property ModelName As String
    ReadOnly Property DataPoints As Integer
    ReadOnly Property MaxAmplitude As Integer
    ReadOnly Property SupportsPowerOn As Boolean
    ReadOnly Property SupportsBandwidthChange As Boolean
    Sub StartScope()
    Sub StopScope()
    Sub PowerOn()
    Sub TuneTo(ByVal frequencyHz As Long)
    Sub SetBandwidth(ByVal bandwidthHz As Integer)
End Interface
End Namespace
