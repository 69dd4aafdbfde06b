Imports System.Runtime.InteropServices

Namespace CW1

''' <summary>
''' System-wide Ctrl+Shift+digit hotkeys that emulate a remote VFO knob. Each
''' chord is a slot that is dispatched to the current claimant.
''' </summary>
Public NotInheritable Class ClassVfoKnobHotkeys

    ''' <summary>Prefix of a chord's caption, e.g. "Ctrl+Shift+3".</summary>
    Public Const ChordPrefix As String = "Ctrl+Shift+"
    Public Const SlotCount As Integer = 7

    ''' <summary>
    ''' Each slot registers the id HotkeyIdBase + slot, and WndProc subtracts the base to recover
    ''' the slot. Application hotkey ids must stay below &amp;HC000.
    ''' </summary>
    Private Const HotkeyIdBase As Integer = &HB000
    Private Const WM_HOTKEY As Integer = &H312

    Private Const MOD_CONTROL As UInteger = &H2
    Private Const MOD_SHIFT As UInteger = &H4
    ''' <summary>
    ''' Holding a chord down sends one WM_HOTKEY instead of auto-repeats.
    ''' </summary>
    Private Const MOD_NOREPEAT As UInteger = &H4000

    ' HWND_MESSAGE as an IntPtr for the CreateParams parent
    Private Const HWND_MESSAGE As Integer = -3

    Private Shared _window As HotkeyWindow
    Private Shared _enabled As Boolean
    Private Shared _enabledLoaded As Boolean

    ' True while a UI captures keystrokes itself. The global hotkeys are not
    ' registered then, since they would swallow the chords being captured.
    Friend Shared CaptureSuppressed As Boolean

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function RegisterHotKey(hWnd As IntPtr, id As Integer,
                                    fsModifiers As UInteger, vk As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
    End Function

    ''' <summary>Virtual keycodes of the chords, one per slot.</summary>
    Public Shared ReadOnly ChordVks As UInteger() = {&H33UI, &H35UI, &H36UI, &H31UI, &H32UI, &H37UI, &H38UI}

    ''' <summary>Unmodified key captions, in the same order as ChordVks.</summary>
    Public Shared ReadOnly ChordKeyNames As String() = {"3", "5", "6", "1", "2", "7", "8"}

    ''' <summary>Claimants, most recent last.</summary>
    Private Shared ReadOnly _claimants As New List(Of IVfoKnobListener)()

    ''' <summary>Ids of the hotkeys registered at the last Apply.</summary>
    Private Shared ReadOnly _registered As New List(Of Integer)()

    ''' <summary>Captions of the chords that failed to register at the last Apply.</summary>
    Private Shared ReadOnly _failed As New List(Of String)()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Whether the chords are registered. Starts from the stored setting, or on
    ''' if it cannot be read. A changed value re-applies the registrations.
    ''' </summary>
    Public Shared Property Enabled As Boolean
        Get
            ' Loaded once. A failed read also counts as loaded, so it is not retried.
            If Not _enabledLoaded Then
                _enabledLoaded = True
                Try
                    _enabled = ClassGeneralSettingsStore.RemoteVfoKnobEnabled
                Catch
                    _enabled = True
                End Try
            End If
            Return _enabled
        End Get
        Set(value As Boolean)
            ' Marks the value as loaded so that a later first read cannot replace it with the
            ' stored setting.
            _enabledLoaded = True
            _enabled = value
            Apply()
        End Set
    End Property

    ''' <summary>True while any chord is registered.</summary>
    Public Shared ReadOnly Property IsCapturing As Boolean
        Get
            Return _registered.Count > 0
        End Get
    End Property

    ''' <summary>Captions of the chords that failed to register, e.g. because another application holds them.</summary>
    Public Shared ReadOnly Property FailedChords As IReadOnlyList(Of String)
        Get
            ' A copy, so callers do not see the list change at later Apply calls.
            Return _failed.ToArray()
        End Get
    End Property

    ''' <summary>The current owner, the most recent unreleased claim.</summary>
    Public Shared ReadOnly Property Current As IVfoKnobListener
        Get
            If _claimants.Count = 0 Then Return Nothing
            Return _claimants(_claimants.Count - 1)
        End Get
    End Property

    ''' <summary>Takes the chords from any prior owner.</summary>
    Public Shared Sub Claim(listener As IVfoKnobListener)
        If listener Is Nothing Then Exit Sub
        ' Remove then Add moves a repeated claim to the end, so a listener is listed at most once.
        _claimants.Remove(listener)
        _claimants.Add(listener)
        Apply()
    End Sub

    ''' <summary>Releases the chords; the previous owner, if any, resumes.</summary>
    Public Shared Sub Release(listener As IVfoKnobListener)
        If listener Is Nothing Then Exit Sub
        ' Releasing a listener that is not the newest leaves Current unchanged.
        _claimants.Remove(listener)
        Apply()
    End Sub

    ''' <summary>The caption for a chord slot, followed by the key of a paired
    ''' slot when one is given.</summary>
    Public Shared Function ChordText(slot As Integer, Optional pairedSlot As Integer = -1) As String
        Dim text As String = ChordPrefix & ChordKeyNames(slot)
        If pairedSlot >= 0 Then text &= " / " & ChordKeyNames(pairedSlot)
        Return text
    End Function

    ''' <summary>Maps a captured key to its chord slot, or -1.</summary>
    Public Shared Function SlotOf(keyData As Keys) As Integer
        ' Any modifiers other than exactly Ctrl and Shift, such as Alt added, give -1.
        If (keyData And Not Keys.KeyCode) <> (Keys.Control Or Keys.Shift) Then Return -1
        ' The mask is the Keys.KeyCode value.
        Dim vk As UInteger = CUInt(keyData) And &HFFFFUI
        For i As Integer = 0 To SlotCount - 1
            If ChordVks(i) = vk Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Fires the claimant for a slot; out-of-range is a no-op.</summary>
    Friend Shared Sub Dispatch(slot As Integer)
        If slot < 0 OrElse slot >= SlotCount Then Exit Sub
        Dim listener = Current
        If listener IsNot Nothing Then
            Try
                listener.OnVfoKnobChord(slot)
            Catch ex As Exception
                ' A listener's error must not escape the hotkey window's message loop.
            End Try
        End If
    End Sub

    ''' <summary>Re-registers the chords when the wanted state changes; chords
    ''' that fail to register are listed in FailedChords.</summary>
    Private Shared Sub Apply()
        ' A change of owner needs no re-registration, because Dispatch looks up Current on each
        ' chord. Only the on/off state matters here.
        Dim want As Boolean = Enabled AndAlso _claimants.Count > 0 AndAlso Not CaptureSuppressed
        ' A partial registration, with some chords failed, is torn down and retried on every
        ' Apply.
        If want AndAlso _registered.Count = SlotCount Then Exit Sub

        ' The hotkeys belong to _window, so it must still exist to unregister them. It is never
        ' destroyed here.
        If _registered.Count > 0 AndAlso _window IsNot Nothing Then
            For Each id In _registered
                UnregisterHotKey(_window.Handle, id)
            Next
        End If
        _registered.Clear()
        _failed.Clear()

        If Not want Then Exit Sub
        ' Off Windows there is neither a message-only window nor a system-wide hotkey: every chord fails.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            _failed.AddRange(Enumerable.Range(0, SlotCount).Select(Function(i) ChordText(i, -1)))
            Exit Sub
        End If

        ' The window is created on the thread that first registers, and WM_HOTKEY arrives through
        ' that thread's message loop.
        If _window Is Nothing Then _window = New HotkeyWindow()
        Dim mods As UInteger = MOD_CONTROL Or MOD_SHIFT Or MOD_NOREPEAT
        For i = 0 To SlotCount - 1
            Dim id As Integer = HotkeyIdBase + i
            ' Global hotkeys also fire while another application has the focus.
            If RegisterHotKey(_window.Handle, id, mods, ChordVks(i)) Then
                _registered.Add(id)
            Else
                _failed.Add(ChordText(i, -1))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The message-only window that receives the WM_HOTKEY messages, so the
    ''' chords fire while the focus is elsewhere.
    ''' </summary>
    Private NotInheritable Class HotkeyWindow
        Inherits NativeWindow

        Public Sub New()
            ' A message-only window has no visible form and only receives messages.
            CreateHandle(New CreateParams() With {.Parent = New IntPtr(HWND_MESSAGE)})
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg = WM_HOTKEY Then
                ' For WM_HOTKEY, WParam holds the id passed to RegisterHotKey.
                Dim slot As Integer = m.WParam.ToInt32() - HotkeyIdBase
                If slot >= 0 AndAlso slot < SlotCount Then
                    Dispatch(slot)
                    ' Handled chords skip the default handling. Other ids still reach it.
                    Exit Sub
                End If
            End If
            MyBase.WndProc(m)
        End Sub
    End Class

End Class
End Namespace
