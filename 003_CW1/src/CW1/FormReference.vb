Namespace CW1
''' <summary>
''' The TX reference text in a window of its own, to key from: the text plainly, without
''' marking. A free window that can be kept on top with its title-bar toggle, remembered for
''' the next one.
''' </summary>
Public Class FormReference
    Inherits ClassKeepOnTopWindowBase

    Friend WithEvents RichTextBoxReference As New RichTextBox With {.ReadOnly = True, .Dock = DockStyle.Fill, .BorderStyle = BorderStyle.None,
                                                                   .Font = New Font(FontFamily.GenericMonospace, 14.0F, FontStyle.Bold)}

    Public Sub New()
        MyBase.New("Reference", New Size(560, 220), "REFERENCE")
        ShowContent(RichTextBoxReference)
    End Sub

    Protected Overrides Property KeepOnTopSetting As Boolean
        Get
            Return ClassGeneralSettingsStore.TxReferenceOnTop
        End Get
        Set(value As Boolean)
            ClassGeneralSettingsStore.TxReferenceOnTop = value
        End Set
    End Property

    ''' <summary>The text to key, shown plainly.</summary>
    Public Property ReferenceText As String
        Get
            Return RichTextBoxReference.Text
        End Get
        Set(value As String)
            RichTextBoxReference.Text = If(value, "")
            RichTextBoxReference.SelectAll()
            RichTextBoxReference.SelectionColor = RichTextBoxReference.ForeColor
            RichTextBoxReference.Select(0, 0)
        End Set
    End Property

End Class
End Namespace
