Namespace CW1
Public Class TxTextImportIssue

    Public Property GroupNumber As Integer
    Public Property Start As Integer
    Public Property Length As Integer
    Public Property Message As String

    Public Overrides Function ToString() As String
        ' For example, "Group 3: " followed by the message.
        Return String.Format("Group {0}: {1}", GroupNumber, Message)
    End Function

End Class

''' <summary>
''' The result of reviewing a batch of pasted text before it is imported as
''' groups.
''' </summary>
Public Class TxTextImportReview

    Public Property Text As String = ""

    Public Property GroupCount As Integer
    Public Property CharacterCount As Integer

    Public Property Issues As New List(Of TxTextImportIssue)()
    Public Property Problem As String = ""

    ''' <summary>
    ''' Whether the whole batch is valid and can be imported as is.
    ''' </summary>
    Public ReadOnly Property CanUse As Boolean
        Get
            ' An empty batch is never usable, even with no issues and no problem.
            Return GroupCount > 0 AndAlso Issues.Count = 0 AndAlso Problem.Length = 0
        End Get
    End Property

End Class

End Namespace
