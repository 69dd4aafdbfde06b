Namespace CW1
''' <summary>
''' Text colours and fonts of the trainer consoles (QSO trainer, DX arena): what you type, what
''' you send, notes, errors, and the monospaced log font. Fonts are new on every call; the caller
''' disposes them.
''' </summary>
Public Module ClassTrainerConsoleTheme

    ''' <summary>What the operator types: bright, as the entry fields.</summary>
    Public ReadOnly Property EntryText As Color
        Get
            Return ClassRemoteControlV2Theme.TextStrong
        End Get
    End Property

    ''' <summary>What the operator transmits, and values that are overridden: amber.</summary>
    Public ReadOnly Property TxText As Color
        Get
            Return ClassRemoteControlV2Theme.DigitActive
        End Get
    End Property

    Public ReadOnly Property NoteText As Color
        Get
            Return ClassRemoteControlV2Theme.EngravedLight
        End Get
    End Property

    Public ReadOnly Property ErrorText As Color
        Get
            Return ClassRemoteControlV2Theme.StatusRedText
        End Get
    End Property

    Public ReadOnly Property EngravedDim As Color
        Get
            Return ClassRemoteControlV2Theme.EngravedDim
        End Get
    End Property

    Public Function MonoFont(size As Single) As Font
        Return New Font(FontFamily.GenericMonospace, size, FontStyle.Regular, GraphicsUnit.Point)
    End Function

    Public Function MonoFontBold(size As Single) As Font
        Return New Font(FontFamily.GenericMonospace, size, FontStyle.Bold, GraphicsUnit.Point)
    End Function

    ''' <summary>The small engraved caption over console fields.</summary>
    Public Function CaptionFont() As Font
        Return New Font("Segoe UI", 7.5F, FontStyle.Bold, GraphicsUnit.Point)
    End Function

End Module
End Namespace
