Namespace CW1
''' <summary>
''' Puts a <see cref="ContextMenuStrip"/> on the dark V2 theme palette. Without a
''' custom <see cref="ToolStripProfessionalRenderer"/> a WinForms context menu keeps
''' its default light chrome - a white glaring panel on the near-black tile behind it.
''' </summary>
Public Class ClassRemoteControlV2MenuRenderer : Inherits ToolStripProfessionalRenderer

    Public Sub New()
        ' The base professional renderer takes every surface, hover and separator colour from this
        ' table.
        MyBase.New(New DarkColorTable())
    End Sub

    ''' <summary>
    ''' Apply the dark renderer to a <see cref="ToolStrip"/>, plus the strip's
    ''' own base colours so the very first frame is never light.
    ''' </summary>
    Public Shared Sub Apply(strip As ToolStrip)
        If strip Is Nothing Then Return
        ' Each strip gets its own renderer instance.
        strip.Renderer = New ClassRemoteControlV2MenuRenderer()
        ' Setting base colours before the renderer paints keeps the first frame from flashing
        ' light.
        strip.BackColor = ClassRemoteControlV2Theme.Surface
        strip.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        ' The items' own base colours matter for the first frame as well.
        ApplyToItems(strip.Items)
    End Sub

    ''' <summary>Force the slate palette onto every item, recursing into sub-menus.</summary>
    Private Shared Sub ApplyToItems(items As ToolStripItemCollection)
        ' Only items present at call time are covered. Items added later keep their default
        ' colours unless Apply runs again.
        For Each obj As ToolStripItem In items
            obj.BackColor = ClassRemoteControlV2Theme.Surface
            obj.ForeColor = ClassRemoteControlV2Theme.TextPrimary
            Dim ddi As ToolStripDropDownItem = TryCast(obj, ToolStripDropDownItem)
            If ddi IsNot Nothing AndAlso ddi.HasDropDownItems Then
                ' A drop-down is its own window with its own colours, so it is set separately from
                ' the owning item.
                Dim dd = ddi.DropDown
                dd.BackColor = ClassRemoteControlV2Theme.Surface
                dd.ForeColor = ClassRemoteControlV2Theme.TextPrimary
                ApplyToItems(ddi.DropDownItems)
            End If
        Next
    End Sub

    ''' <summary>Text in the near-white token, in the disabled token when greyed.</summary>
    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        ' The colour must be set before the base call, because the base draws with e.TextColor.
        e.TextColor = If(e.Item.Enabled, ClassRemoteControlV2Theme.TextPrimary, ClassRemoteControlV2Theme.TextDisabled)
        MyBase.OnRenderItemText(e)
    End Sub

    ''' <summary>Sub-menu arrows get the same enabled/disabled treatment as item text.</summary>
    Protected Overrides Sub OnRenderArrow(e As ToolStripArrowRenderEventArgs)
        ' An arrow without an item is drawn in the enabled colour.
        e.ArrowColor = If(e.Item IsNot Nothing AndAlso Not e.Item.Enabled,
            ClassRemoteControlV2Theme.TextDisabled, ClassRemoteControlV2Theme.TextPrimary)
        MyBase.OnRenderArrow(e)
    End Sub

    ''' <summary>
    ''' Every professional-table colour that paints a menu surface, an item hover/
    ''' press state, or a separator - mapped to the slate tokens so no white shows.
    ''' </summary>
    Private Class DarkColorTable : Inherits ProfessionalColorTable

        ''' <summary>
        ''' This is the panel colour behind every context menu and sub-menu.
        ''' </summary>
        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return ClassRemoteControlV2Theme.Surface
            End Get
        End Property

        ''' <summary>
        ''' All three margin stops use the same colour, so the image margin shows no gradient band.
        ''' </summary>
        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return ClassRemoteControlV2Theme.Surface
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return ClassRemoteControlV2Theme.Surface
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return ClassRemoteControlV2Theme.Surface
            End Get
        End Property

        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return ClassRemoteControlV2Theme.WindowBorder
            End Get
        End Property

        ''' <summary>
        ''' Matches the selected fill so the hover border blends into it.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return ClassRemoteControlV2Theme.SurfaceSelected
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return ClassRemoteControlV2Theme.SurfaceSelected
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return ClassRemoteControlV2Theme.SurfaceSelected
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return ClassRemoteControlV2Theme.SurfaceSelected
            End Get
        End Property

        ''' <summary>
        ''' The pressed state falls back to the plain surface rather than the selected tone.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return ClassRemoteControlV2Theme.Surface
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return ClassRemoteControlV2Theme.Surface
            End Get
        End Property

        ''' <summary>
        ''' Kept dark in case the renderer is applied to a MenuStrip.
        ''' </summary>
        Public Overrides ReadOnly Property MenuStripGradientBegin As Color
            Get
                Return ClassRemoteControlV2Theme.Surface
            End Get
        End Property

        Public Overrides ReadOnly Property MenuStripGradientEnd As Color
            Get
                Return ClassRemoteControlV2Theme.Surface
            End Get
        End Property

        ''' <summary>
        ''' Both separator lines use one token, so a separator reads as a single flat rule.
        ''' </summary>
        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return ClassRemoteControlV2Theme.SurfaceDivider
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return ClassRemoteControlV2Theme.SurfaceDivider
            End Get
        End Property

        ''' <summary>
        ''' Check marks sit on the selected tone, which stays visible against the surface.
        ''' </summary>
        Public Overrides ReadOnly Property CheckBackground As Color
            Get
                Return ClassRemoteControlV2Theme.SurfaceSelected
            End Get
        End Property

        Public Overrides ReadOnly Property CheckSelectedBackground As Color
            Get
                Return ClassRemoteControlV2Theme.SurfaceSelected
            End Get
        End Property

        Public Overrides ReadOnly Property ButtonSelectedHighlight As Color
            Get
                Return ClassRemoteControlV2Theme.SurfaceSelected
            End Get
        End Property

    End Class

End Class
End Namespace
