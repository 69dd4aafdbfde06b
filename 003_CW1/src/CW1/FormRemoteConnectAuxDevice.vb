' Declares the state of a device window bound to one auxiliary-device slot: the controls for the
' stack antenna and option cards, the band panel and a link-fault card, plus the models, command
' sink and host-rig frequency plumbing shared by the rest of the partial class. The slot number,
' sink, frequency source, hub, tap and consumer ID are read-only, so they are fixed once the
' window is built, while the four device models can be swapped later. The remaining constants set
' layout heights and the display throttle.
Imports System.Windows.Forms
Imports CW1.Core

Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FormRemoteConnectAuxDevice
    Inherits ClassRemoteControlV2FormBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' ── Stack Max ─────────────────────────────────────────────────────────────
    Friend WithEvents lblStackSelection As System.Windows.Forms.Label
    Friend WithEvents lblStackInfo As System.Windows.Forms.Label
    ''' <summary>
    ''' Card grouping the antenna-selection buttons; the form reaches each button through its own
    ''' WithEvents field, so Handles clauses can attach click logic.
    ''' </summary>
    Friend WithEvents cardStackAntennas As ClassRemoteControlV2CardPanel
    Friend WithEvents lblStackAntTitle As System.Windows.Forms.Label
    ''' <summary>
    ''' Four individual antenna buttons plus an all-antennas button share one card.
    ''' </summary>
    Friend WithEvents btnStackAnt1 As ClassRemoteControlV2RigButton
    Friend WithEvents btnStackAnt2 As ClassRemoteControlV2RigButton
    Friend WithEvents btnStackAnt3 As ClassRemoteControlV2RigButton
    Friend WithEvents btnStackAnt4 As ClassRemoteControlV2RigButton
    Friend WithEvents btnStackAll As ClassRemoteControlV2RigButton
    Friend WithEvents cardStackOptions As ClassRemoteControlV2CardPanel
    Friend WithEvents lblStackOptTitle As System.Windows.Forms.Label
    Friend WithEvents btnStackSplit As ClassRemoteControlV2RigButton
    ''' <summary>
    ''' Option buttons, including four memory buttons, live in the stack options card, whose height
    ''' depends on whether the memory buttons are shown.
    ''' </summary>
    Friend WithEvents btnStackBop1 As ClassRemoteControlV2RigButton
    Friend WithEvents btnStackBop2 As ClassRemoteControlV2RigButton
    Friend WithEvents btnStackAux As ClassRemoteControlV2RigButton
    Friend WithEvents btnStackMem1 As ClassRemoteControlV2RigButton
    Friend WithEvents btnStackMem2 As ClassRemoteControlV2RigButton
    Friend WithEvents btnStackMem3 As ClassRemoteControlV2RigButton
    Friend WithEvents btnStackMem4 As ClassRemoteControlV2RigButton

    ' ── Band panel (FlexRadio / Omni-Rig) ───────────────────────────────────
    Friend WithEvents cardBandPanel As ClassRemoteControlV2CardPanel
    Friend WithEvents lblBandPanelFreq As System.Windows.Forms.Label
    ''' <summary>
    ''' The link-fault card and its label are separate from the frequency label so a fault message
    ''' can appear without replacing the frequency readout.
    ''' </summary>
    Friend WithEvents cardLinkFault As ClassRemoteControlV2CardPanel
    Friend WithEvents lblLinkFault As System.Windows.Forms.Label
    Friend WithEvents btnBandTrack As ClassRemoteControlV2RigButton
    ''' <summary>
    ''' Frequency step buttons next to the track toggle; eleven band buttons follow, from 160 down
    ''' to 6.
    ''' </summary>
    Friend WithEvents btnBandFreqDown As ClassRemoteControlV2RigButton
    Friend WithEvents btnBandFreqUp As ClassRemoteControlV2RigButton
    Friend WithEvents btnBand160 As ClassRemoteControlV2RigButton
    Friend WithEvents btnBand80 As ClassRemoteControlV2RigButton
    Friend WithEvents btnBand60 As ClassRemoteControlV2RigButton
    Friend WithEvents btnBand40 As ClassRemoteControlV2RigButton
    Friend WithEvents btnBand30 As ClassRemoteControlV2RigButton
    Friend WithEvents btnBand20 As ClassRemoteControlV2RigButton
    Friend WithEvents btnBand17 As ClassRemoteControlV2RigButton
    Friend WithEvents btnBand15 As ClassRemoteControlV2RigButton
    Friend WithEvents btnBand12 As ClassRemoteControlV2RigButton
    Friend WithEvents btnBand10 As ClassRemoteControlV2RigButton
    Friend WithEvents btnBand6 As ClassRemoteControlV2RigButton

    ''' <summary>
    ''' Read-only, so one window instance always addresses the same slot.
    ''' </summary>
    Private ReadOnly _slotNr As Integer
    ''' <summary>
    ''' Commands from this window go out through this interface, so any implementation can receive
    ''' them.
    ''' </summary>
    Private ReadOnly _session As IAuxDevCommandSink
    ''' <summary>
    ''' Not read-only, unlike the sink above, so each model can be replaced after construction.
    ''' </summary>
    Private _ampModel As AuxAmpModel
    Private _tunerModel As AuxTunerModel
    Private _antennaModel As AuxAntennaModel
    Private _stackModel As AuxStackModel

    ' Target frequency (kHz).

    ' Last band index (0-based) we drove tracking to.

    ' Last frequency (kHz) pushed to the display from a live rig-freq event.

    ' Timestamp of the last display update from a live rig-freq event.

    ' Throttle window for displayed-freq updates.
    Private Const FreqDisplayThrottleSec As Double = 3.0

    ' Host-rig frequency source.
    Private ReadOnly _rigFreqSource As IRigFrequencySource
    ''' <summary>
    ''' Together with the tap below, held read-only for the window's lifetime.
    ''' </summary>
    Private ReadOnly _rigctldHub As ClassRigctldCommandHub
    Private ReadOnly _hostRigFreqTap As ClassHostRigFrequencyTap

    ' Height of one band-panel card row in the device window.
    Private Const BandPanelHeight As Integer = 92

    ' ── Hamlib Command Hub ──────────────────────────────────────────────────────
    ' Consumer ID.
    Private ReadOnly _hubConsumerId As String

    ' ── Band panel (FlexRadio / Omni-Rig) ───────────────────────────────────

    ' ── Chrome action bar ─────────────────────────────────────────────────────
    Private _chromeBar      As ClassRemoteControlV2ChromeBar

    ''' <summary>
    ''' Link-fault card layout values in pixels: height per text line, inner padding, an upward pull
    ''' toward the card above, and the gap left beneath it.
    ''' </summary>
    Private Const LinkFaultLineHeight As Integer = 19
    Private Const LinkFaultPadding    As Integer = 8
    Private Const LinkFaultTopPull    As Integer = 6
    Private Const LinkFaultGapBelow  As Integer = 8

    ' ── ACOM 2000A warning threshold ─────────────────────────────────────────
    Friend Const Acom2000ARedFromWatts As Integer = 1500

    ''' <summary>
    ''' The two stack-options heights differ by 42 pixels, the space taken by the memory buttons
    ''' when they are present.
    ''' </summary>
    Private Const StackOptionsHeightWithMemories As Integer = 118
    Private Const StackOptionsHeightNoMemories   As Integer =  76

End Class
End Namespace
