' Small holder classes for regression tests, each wrapping one or two shared objects (a caption
' name, a string list, notes, the arena form, check boxes, log entries, engines, or a caller and
' its pool) and offering one or two checks or actions on them. Most have a constructor that takes
' the fields of another instance when it is not Nothing. Because the fields are reference types,
' the two instances then share the same objects, so a change made through one is visible through
' the other. Fields left unassigned stay Nothing and must be set before any method uses them.
Namespace CW1
Partial Module TestDxArenaRegression

    Partial Friend NotInheritable Class ProgramCaptionFilter
        Public CaptionProgramName As String

        Friend Function IsProgramCaption(l As String) As Boolean
            ' Matches only the exact text "Program : " followed by the name; when
            ' CaptionProgramName is Nothing, the & operator treats it as empty, so the expected
            ' text becomes "Program : " alone.
            Return l = "Program : " & CaptionProgramName
        End Function
    End Class

    Friend NotInheritable Class StringListHolder
        Public Items As List(Of String)

        ''' <summary>
        ''' Items is left as Nothing, so it must be assigned before ContainsItem is called.
        ''' </summary>
        Public Sub New()
        End Sub

        Friend Function ContainsItem(k As String) As Boolean
            Return Items.Contains(k)
        End Function
    End Class

    Friend NotInheritable Class ConversationCapture2
        Public Notes As List(Of String)

        Public Sub New(other As ConversationCapture2)
            If other IsNot Nothing Then
                ' The new instance shares the other instance's list, so notes added here also
                ' appear there.
                Notes = other.Notes
            End If
        End Sub

        Friend Sub AddNote(kind As QsoConversationKind, text As String)
            ' Every kind other than Note is ignored.
            If kind = QsoConversationKind.Note Then
                Notes.Add(text)
            End If
        End Sub
    End Class

    Friend NotInheritable Class ArenaFormHolder
        Public Arena As FormContestArena

        Public Sub New(other As ArenaFormHolder)
            If other IsNot Nothing Then
                Arena = other.Arena
            End If
        End Sub

        Friend Sub SelectBand(caption As String)
            ' IndexOf returns -1 when the caption is not in the list, and setting SelectedIndex to
            ' -1 clears the selection.
            Arena.CmbBand.SelectedIndex = Arena.CmbBand.Items.IndexOf(caption)
        End Sub

        Friend Function IsBandSelected(caption As String) As Boolean
            Return CStr(Arena.CmbBand.SelectedItem) = caption
        End Function

        Friend Function GetDurationsText() As String
            ' Joins the string form of every duration item with commas, so items 10 and 30 give
            ' "10,30".
            Return String.Join(",", Arena.CmbDuration.Items.Cast(Of Object)().Select(Function(o) CStr(o)))
        End Function
    End Class

    Friend NotInheritable Class CheckBoxGroup
        Public Boxes As ClassRemoteControlV2CheckBox()

        Public Sub New(other As CheckBoxGroup)
            If other IsNot Nothing Then
                Boxes = other.Boxes
            End If
        End Sub

        Friend Function AllChecked() As Boolean
            ' All returns True for an empty array, so an empty group counts as both all checked
            ' and all unchecked.
            Return Boxes.All(Function(c) c.CheckState = CheckState.Checked)
        End Function

        Friend Function AllUnchecked() As Boolean
            Return Boxes.All(Function(c) c.CheckState = CheckState.Unchecked)
        End Function
    End Class

    Friend NotInheritable Class LogEntryHolder
        Public Entry As QsoLogEntry

        Public Sub New(other As LogEntryHolder)
            If other IsNot Nothing Then
                Entry = other.Entry
            End If
        End Sub

        Friend Sub SetEntry(entry As QsoLogEntry)
            Me.Entry = entry
        End Sub
    End Class

    Friend NotInheritable Class PendingEntryHolder
        Public Entry As QsoLogEntry

        Public Sub New(other As PendingEntryHolder)
            If other IsNot Nothing Then
                Entry = other.Entry
            End If
        End Sub

        Friend Sub SetEntry(entry As QsoLogEntry)
            Me.Entry = entry
        End Sub
    End Class

    Friend NotInheritable Class CurrentQsoHolder
        Public Qso As QsoLogEntry

        Public Sub New(other As CurrentQsoHolder)
            If other IsNot Nothing Then
                Qso = other.Qso
            End If
        End Sub

        Friend Sub SetQso(qso As QsoLogEntry)
            Me.Qso = qso
        End Sub
    End Class

    Friend NotInheritable Class EngineCommands
        Public AdviceEngine As ClassContestArenaEngine
        Public MarkEngine As ClassContestArenaEngine

        Public Sub New(other As EngineCommands)
            If other IsNot Nothing Then
                AdviceEngine = other.AdviceEngine
                MarkEngine = other.MarkEngine
            End If
        End Sub

        Friend Function GetEnterAction(callText As String, rst As String) As EsmActionKind
            ' Builds the field snapshot from the call text and replaces its received RST with the
            ' given value. The advice engine then turns the snapshot into a state, and AdviseEnter
            ' reports which action Enter would take.
            Dim fields As QsoEntryFieldsSnapshot = TestDxArenaRegression.Fields(callText)
            fields.RstRcvd = rst
            Return ClassCwMessageMacros.AdviseEnter(AdviceEngine.BuildEsmState(fields))
        End Function

        Friend Sub MarkCallNotInPartnerLog(c As String)
            ' Reaches the engine's private method through the reflection helper, passing the call
            ' as its only argument.
            TestDxArenaRegression.InvokePrivate(MarkEngine, "MarkNotInPartnerLog", New Object() {c})
        End Sub
    End Class

    Friend NotInheritable Class AudioCallerScope
        Public Caller As ClassContestCaller
        Public CallerPool As ClassContestCallerPool

        Public Sub New(other As AudioCallerScope)
            If other IsNot Nothing Then
                Caller = other.Caller
                CallerPool = other.CallerPool
            End If
        End Sub

        Friend Async Function SendTuAsync() As Task(Of Boolean)
            ' Simulates one user transmission. The pool first sees TX start, then TX stop with the
            ' sounding end time set two seconds ahead, and only then is the TU handed over.
            Caller.Sounding = True
            CallerPool.OnUserTxStateChanged(True)
            Caller.Sounding = False
            Caller.SoundingEndedUtc = DateTime.UtcNow.AddSeconds(2)
            CallerPool.OnUserTxStateChanged(False)
            ' Hands over a TU with empty text and all remaining options False or Nothing, and
            ' returns the pool's result.
            Return Await CallerPool.HandleUserOverAsync(QsoUserActionKind.Tu, "", False, False, Nothing, False, False, Nothing, False)
        End Function
    End Class

End Module
End Namespace
