' Supplies PDFsharp with font bytes by loading Courier New TrueType files from the Windows Fonts
' folder. ResolveTypeface turns a family name and style flags into a face-name key, and PDFsharp
' then passes that key to GetFont, which maps each of the four Courier New keys to its own file.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Namespace CW1
Public Class PdfFontResolver
    Implements PdfSharp.Fonts.IFontResolver

    ' Point to the root system fonts folder
    Private ReadOnly FontsPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "Fonts")

    Public Function GetFont(faceName As String) As Byte() Implements PdfSharp.Fonts.IFontResolver.GetFont
        Try
            Dim fontData() As Byte
            ' Matching is exact and case-sensitive, so only the four keys ResolveTypeface builds
            ' for Courier New reach a file; any other face returns Nothing, as does a missing or
            ' unreadable file.
            Select Case faceName
                Case "Courier New#Regular"
                    fontData = IO.File.ReadAllBytes(IO.Path.Combine(FontsPath, "cour.ttf"))
                Case "Courier New#Bold"
                    fontData = IO.File.ReadAllBytes(IO.Path.Combine(FontsPath, "courbd.ttf"))
                Case "Courier New#Italic"
                    fontData = IO.File.ReadAllBytes(IO.Path.Combine(FontsPath, "couri.ttf"))
                Case "Courier New#BoldItalic"
                    fontData = IO.File.ReadAllBytes(IO.Path.Combine(FontsPath, "courbi.ttf"))
                Case Else
                    fontData = Nothing
            End Select
            Return fontData
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As PdfSharp.Fonts.FontResolverInfo Implements PdfSharp.Fonts.IFontResolver.ResolveTypeface
        ' Family matching ignores case, so ("courier new", True, False) yields Courier New#Bold,
        ' which GetFont loads from courbd.ttf; both flags set gives BoldItalic.
        If String.Equals(familyName, "Courier New", StringComparison.OrdinalIgnoreCase) Then
            If isBold AndAlso isItalic Then Return New PdfSharp.Fonts.FontResolverInfo("Courier New#BoldItalic")
            If isBold Then Return New PdfSharp.Fonts.FontResolverInfo("Courier New#Bold")
            If isItalic Then Return New PdfSharp.Fonts.FontResolverInfo("Courier New#Italic")
            Return New PdfSharp.Fonts.FontResolverInfo("Courier New#Regular")
        End If
        ' Other families keep their own name with #Regular whatever the style flags, a key GetFont
        ' has no case for.
        Return New PdfSharp.Fonts.FontResolverInfo(familyName & "#Regular")
    End Function

End Class
End Namespace
