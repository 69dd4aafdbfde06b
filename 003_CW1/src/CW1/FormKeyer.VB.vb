' Fields for a keyer form's voice memories (capture, WAV writing, playback and monitoring through
' NAudio), its timers, sidetone player, command listener and chrome bar, plus the Dispose override
' for the designer's component container. Dispose releases that container first, then always hands
' off to the base form.
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports CW1.UiPalette
Imports CW1.Theme

Namespace CW1
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormKeyer
    Inherits ClassRemoteControlV2FormBase

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Typed as the NAudio IWaveIn interface, so either a Core Audio or a WinMM capture object can
    ''' be stored here.
    ''' </summary>
    Private _voiceCapture As NAudio.Wave.IWaveIn
    ''' <summary>No Windows Core Audio: the voice memories take the WinMM devices, by number.</summary>
    Private _voiceWinMm As Boolean
    Private _voiceWriter As NAudio.Wave.WaveFileWriter
    Private _voicePlayback As NAudio.Wave.IWavePlayer
    Private _voicePlaybackReader As NAudio.Wave.AudioFileReader
    Private _voiceMonitor As NAudio.Wave.IWavePlayer
    Private _voiceMonitorReader As NAudio.Wave.AudioFileReader
    Private Const FormContentBottomMargin As Integer = 12
    Private _voiceRecordLimitTimer As System.Windows.Forms.Timer
    Private _voiceRecordingEndsUtc As Date?
    Private _voicePttTimer As System.Windows.Forms.Timer
    Private _commandListener As ClassRemoteConnectCommandListener

    Private Const VoiceRecordingMaxSeconds As Integer = 20
    Private _voiceSlotMenu As ContextMenuStrip
    Private _toolTip As ToolTip
    Private _immediateSendTimer As System.Windows.Forms.Timer
    Private Const ImmediateSendDelayMs As Integer = 100

    Private _sidetoneMorsePlayer As ClassMorsePlayer

    Private _mode3CwCts As Threading.CancellationTokenSource

    Private _chromeBar As ClassRemoteControlV2ChromeBar
    Private _ConnectionManagedExternally As Boolean

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the container throws.
        Try
            ' The container is released only on an explicit Dispose (disposing True), and only
            ' when the designer created it.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
End Namespace
