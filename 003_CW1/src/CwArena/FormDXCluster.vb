Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports Newtonsoft.Json

Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormDXCluster
    Inherits ClassRemoteControlV2FormBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer


    ' ── Core Services ───────────────────────────────────────────────────────────

    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new instance moves any Handles-clause
    ''' handlers onto it and detaches them from the old one. Setting the field to Nothing unhooks
    ''' them entirely.
    ''' </summary>


    ' All spots kept in memory for instant local filtering

    ' Timer used to apply filter with slight debounce as user types

    ' Timer to track rig VFO and update button state
    ''' <summary>
    ''' The frequency is held in hertz as a Long. Integer tops out near 2.147 GHz, and a 10 GHz dial
    ''' frequency is 10,000,000,000 Hz, which would overflow it.
    ''' </summary>

    ' ── Auto-Reconnect State ─────────────────────────────────────────────────────
    ''' <summary>
    ''' These reconnect times are in milliseconds: 10,000 ms is 10 s and 60,000 ms is 60 s.
    ''' </summary>

    ' Track raw line count so we can trim the output box periodically.
    Private Const MaxRawLines As Integer = 500
    ''' <summary>
    ''' Keeping a running count avoids recounting the lines in the output box's text on every
    ''' append.
    ''' </summary>

    ' Sort state

    ' Timer that checks for aged-out spots.

    ' ── Spot Feed Events ───────────────────────────────────────────────────────

    ' ── OpenShack Host ───────────────────────────────────────────────────────────


    ''' <summary>
    ''' Debuggers that use Just My Code step over this method instead of into it.
    ''' </summary>
    <Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            ' The components container stays Nothing when the designer added no non-visual
            ' components, so it must be checked first. It is disposed only when disposing is True,
            ' because on the finalizer path other managed objects may already be gone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This sits in Finally so the base form always releases its window handle and child
            ' controls, even if disposing the container throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
End Namespace
