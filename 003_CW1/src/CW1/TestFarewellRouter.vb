Namespace CW1
''' <summary>
''' Test fixture of the DX Arena regression pieces: a <see cref="ControlledRouter"/> whose own
''' messages end whole, and which records the partner's replies instead of playing them. Each reply
''' goes into PartnerMessages and completes PartnerStarted; with HoldPartner set it stays on the air
''' until FinishPartner ends it.
''' </summary>
Friend Class FarewellRouter
    Inherits ControlledRouter

    Private ReadOnly _partnerMessages As New List(Of String)
    Private ReadOnly _heldPartner As New List(Of TaskCompletionSource(Of Boolean))
    ' The creator's thread (the window's), where the engine raises its conversation lines.
    Private ReadOnly _uiContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current

    Public Sub New()
        CompleteNormally = True
    End Sub

    Public Property HoldPartner As Boolean

    ''' <summary>Completes when the first partner reply starts, as the creator's thread sees it: after
    ''' the lines the engine posted to that thread before the reply.</summary>
    Public ReadOnly Property PartnerStarted As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

    ''' <summary>The partner's replies so far, oldest first.</summary>
    Public ReadOnly Property PartnerMessages As List(Of String)
        Get
            SyncLock _partnerMessages
                Return New List(Of String)(_partnerMessages)
            End SyncLock
        End Get
    End Property

    Public Overrides Function PlayPartnerAsync(text As String, partner As QsoPersona) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(text) Then Return Task.FromResult(True)
        Dim onAir As TaskCompletionSource(Of Boolean) = Nothing
        SyncLock _partnerMessages
            _partnerMessages.Add(text.Trim())
            If HoldPartner Then
                onAir = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
                _heldPartner.Add(onAir)
            End If
        End SyncLock
        If _uiContext Is Nothing Then
            PartnerStarted.TrySetResult(True)
        Else
            _uiContext.Post(Sub(state) PartnerStarted.TrySetResult(True), Nothing)
        End If
        Return If(onAir Is Nothing, Task.FromResult(True), onAir.Task)
    End Function

    ''' <summary>Ends the held partner replies; whole = True when they played through.</summary>
    Public Sub FinishPartner(whole As Boolean)
        Dim held As List(Of TaskCompletionSource(Of Boolean))
        SyncLock _partnerMessages
            held = New List(Of TaskCompletionSource(Of Boolean))(_heldPartner)
            _heldPartner.Clear()
        End SyncLock
        For Each onAir In held
            onAir.TrySetResult(whole)
        Next
    End Sub

End Class
End Namespace
