' Stores one compact flag per key in a JSON file under the local application data folder. Load and
' save normalize the key first, so keys that differ only in case or surrounding spaces share one
' entry. Save reads the whole file, changes one entry and writes it back, so the entries of other
' keys are kept. Any exception during load or save is swallowed, and load then returns False.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization

Namespace CW1
Public Class ClassRotatorViewSettingsStore
    Private Const FileName As String = "RotatorViewState.json"

    ''' <summary>
    ''' Camel case writes the property as "compactByKey", and null values are left out when writing.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions() With {
        .WriteIndented = True,
        .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull,
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase
    }

    Private Shared Function GetBaseDirectory() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OpenShack", "REMOTECONTROL")
    End Function

    Private Shared Function GetSettingsFilePath() As String
        Return Path.Combine(GetBaseDirectory(), FileName)
    End Function

    Public Shared Function LoadCompact(key As String) As Boolean
        Dim normalizedKey = NormalizeKey(key)

        Try
            Dim filePath = GetSettingsFilePath()

            If Not File.Exists(filePath) Then
                Return False
            End If

            Dim state = JsonSerializer.Deserialize(Of ClassRotatorViewState)(File.ReadAllText(filePath), JsonOptions)
            Dim compact As Boolean

            ' A null state, a null dictionary or an absent key falls through to False, as does any
            ' read or parse error.
            If state IsNot Nothing AndAlso state.CompactByKey IsNot Nothing AndAlso state.CompactByKey.TryGetValue(normalizedKey, compact) Then
                Return compact
            End If
        Catch ex As Exception
        End Try

        Return False
    End Function

    Public Shared Sub SaveCompact(key As String, compact As Boolean)
        Dim normalizedKey = NormalizeKey(key)

        Try
            Dim filePath = GetSettingsFilePath()
            Dim state As ClassRotatorViewState = Nothing

            If File.Exists(filePath) Then
                state = JsonSerializer.Deserialize(Of ClassRotatorViewState)(File.ReadAllText(filePath), JsonOptions)
            End If

            If state Is Nothing Then
                state = New ClassRotatorViewState()
            End If

            If state.CompactByKey Is Nothing Then
                state.CompactByKey = New Dictionary(Of String, Boolean)()
            End If

            ' Assigning by key replaces an existing entry instead of throwing on a duplicate.
            state.CompactByKey(normalizedKey) = compact

            ' Creates the folder on the first save and does nothing if it already exists.
            Directory.CreateDirectory(GetBaseDirectory())
            File.WriteAllText(filePath, JsonSerializer.Serialize(state, JsonOptions))
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function NormalizeKey(key As String) As String
        ' Example: " rotor1 " becomes "ROTOR1", and a null or whitespace-only key becomes
        ' "DEFAULT".
        Dim normalized As String = If(key, "").Trim()

        If normalized.Length = 0 Then
            Return "DEFAULT"
        End If

        Return normalized.ToUpperInvariant()
    End Function

End Class

Public Class ClassRotatorViewState
    ''' <summary>
    ''' A new state gets an empty dictionary, but JSON with an explicit null can leave it Nothing,
    ''' so the callers check for that.
    ''' </summary>
    Public Property CompactByKey As Dictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)()
End Class
End Namespace
