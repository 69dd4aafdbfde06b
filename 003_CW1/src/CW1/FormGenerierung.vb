Namespace CW1
''' <summary>
''' Generate Texts for TX: the reference texts the TX training keys, one a category (letters,
''' figures, mixed) of five-character groups. Missing texts are generated; a text can be
''' generated anew.
''' </summary>
Public Class FormGenerierung
    Inherits ClassRemoteControlV2FormBase

    Friend Shared ReadOnly Categories As String() = {"Letters", "Figures", "Mixed"}
    Private Const GroupsPerText As Integer = 50
    Private Const TrainingGroups As Integer = 10

    Friend ReadOnly CmbCategory As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(16, 56), .Width = 160}
    Friend ReadOnly BtnGenerate As New Button With {.Text = "Generate new", .Location = New Point(190, 54), .Width = 120}
    Friend ReadOnly TxtText As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Location = New Point(16, 92), .Size = New Size(568, 260), .Font = New Font(FontFamily.GenericMonospace, 12.0F)}

    Public Sub New()
        Text = "Generate Texts for TX"
        ClientSize = New Size(600, 370)
        BackColor = ClassRemoteControlV2Theme.Surface
        Controls.AddRange(New Control() {CmbCategory, BtnGenerate, TxtText})
        CmbCategory.Items.AddRange(Categories)
        AddHandler CmbCategory.SelectedIndexChanged, Sub() TxtText.Text = ReadText(CStr(CmbCategory.SelectedItem))
        AddHandler BtnGenerate.Click, Sub()
                                          Generate(CStr(CmbCategory.SelectedItem))
                                          TxtText.Text = ReadText(CStr(CmbCategory.SelectedItem))
                                      End Sub
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "GENERATE TEXTS FOR TX"}
        Controls.Add(chromeBar)
        LoadTextsFromSettingsAndGenerateIfNecessary()
        CmbCategory.SelectedIndex = 0
    End Sub

    ''' <summary>The TX reference text of a category ("" when there is none).</summary>
    Friend Shared Function ReadText(category As String) As String
        Return If(CStr(ClassGeneralSettingsStore.GetValue("Text" & category)), "").Trim()
    End Function

    ''' <summary>The category's shorter warm-up text, keyed before a timed attempt.</summary>
    Friend Shared Function ReadTrainingText(category As String) As String
        Return If(CStr(ClassGeneralSettingsStore.GetValue("TrainingText" & category)), "").Trim()
    End Function

    Private Shared Sub Generate(category As String)
        If String.IsNullOrEmpty(category) Then Return
        Dim random As New Random()
        ClassGeneralSettingsStore.SetValue("Text" & category, ClassTexts.GenerateGroups(ClassTxScoring.HstCharacterSet(category), GroupsPerText, random))
        ClassGeneralSettingsStore.SetValue("TrainingText" & category, ClassTexts.GenerateGroups(ClassTxScoring.HstCharacterSet(category), TrainingGroups, random))
        ClassGeneralSettingsStore.Save()
    End Sub

    ''' <summary>Generates the texts of the categories that have none yet.</summary>
    Public Sub LoadTextsFromSettingsAndGenerateIfNecessary()
        For Each category In Categories
            If ReadText(category) = "" OrElse ReadTrainingText(category) = "" Then Generate(category)
        Next
    End Sub

End Class
End Namespace
