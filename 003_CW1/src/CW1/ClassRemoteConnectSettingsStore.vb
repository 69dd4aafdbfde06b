Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' Remote Station settings in %LOCALAPPDATA%\OpenShack\remote-connect.json. A damaged property
''' costs only that property; a file that is no settings object at all is kept aside as
''' remote-connect.json.&lt;stamp&gt;.corrupt and the defaults are used.
''' </summary>
Public NotInheritable Class ClassRemoteConnectSettingsStore

    Private Const CorruptBackupsKept As Integer = 5

    Public Shared ReadOnly Property FilePath As String
        Get
            Return Path.Combine(ClassAppDataPaths.GetRoot(), "remote-connect.json")
        End Get
    End Property

    ''' <summary>The stored settings, or fresh defaults when there are none or they are refused.</summary>
    Public Shared Function Load() As ClassRemoteConnectSettings
        Dim content As String = Nothing
        If Not File.Exists(FilePath) OrElse Not TryReadAllText(FilePath, 10, 100, content) Then
            Return New ClassRemoteConnectSettings()
        End If
        Dim problem As String = ""
        Dim settings = ParseSettings(content, Nothing, problem)
        If settings IsNot Nothing Then Return settings
        Try
            File.Copy(FilePath, FilePath & "." & DateTime.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".corrupt", True)
            PruneCorruptBackups(Path.GetDirectoryName(FilePath), CorruptBackupsKept)
        Catch
        End Try
        Return New ClassRemoteConnectSettings()
    End Function

    Public Shared Sub Save(settings As ClassRemoteConnectSettings)
        Directory.CreateDirectory(ClassAppDataPaths.GetRoot())
        Dim tmp = FilePath & ".tmp"
        File.WriteAllText(tmp, JsonConvert.SerializeObject(settings, Formatting.Indented))
        If File.Exists(FilePath) Then File.Delete(FilePath)
        File.Move(tmp, FilePath)
    End Sub

    ''' <summary>
    ''' Reads settings from JSON text. A property whose value does not fit its type keeps its
    ''' default and its path is added to skipped (when given); unknown keys are ignored. Text that
    ''' is not exactly one JSON object gives Nothing and a reason that repeats no value.
    ''' </summary>
    Public Shared Function ParseSettings(json As String, skipped As List(Of String), ByRef problem As String) As ClassRemoteConnectSettings
        problem = ""
        Dim root As JToken
        Try
            Using reader As New JsonTextReader(New StringReader(If(json, "")))
                root = JToken.ReadFrom(reader)
                If reader.Read() Then
                    problem = $"The settings file has extra content after line {reader.LineNumber}, position {reader.LinePosition}."
                    Return Nothing
                End If
            End Using
        Catch ex As JsonReaderException
            problem = $"The settings file is not complete JSON (line {ex.LineNumber}, position {ex.LinePosition})."
            Return Nothing
        End Try
        If root Is Nothing OrElse root.Type <> JTokenType.Object Then
            problem = "The settings file does not hold a settings object."
            Return Nothing
        End If
        Dim serializerSettings As New JsonSerializerSettings()
        serializerSettings.Error = Sub(sender, args)
                                       If skipped IsNot Nothing AndAlso Not skipped.Contains(args.ErrorContext.Path) Then skipped.Add(args.ErrorContext.Path)
                                       args.ErrorContext.Handled = True
                                   End Sub
        Return root.ToObject(Of ClassRemoteConnectSettings)(JsonSerializer.Create(serializerSettings))
    End Function

    ''' <summary>Copies the stored values that the settings form has no control for into the form's copy.</summary>
    Public Shared Sub CopySettingsWithoutControls(stored As ClassRemoteConnectSettings, target As ClassRemoteConnectSettings)
        If stored Is Nothing OrElse target Is Nothing OrElse stored.Waterfall Is Nothing OrElse target.Waterfall Is Nothing Then Return
        target.Waterfall.SpectrumPanelHeightPx = stored.Waterfall.SpectrumPanelHeightPx
        target.Waterfall.OperatorPreferredBandwidthHz = stored.Waterfall.OperatorPreferredBandwidthHz
        target.Waterfall.ShowAllSpots = stored.Waterfall.ShowAllSpots
        target.Waterfall.SpotOverlayMaxAgeMinutes = stored.Waterfall.SpotOverlayMaxAgeMinutes
        If stored.Waterfall.Flex IsNot Nothing AndAlso target.Waterfall.Flex IsNot Nothing Then
            target.Waterfall.Flex.DefaultBandwidthHz = stored.Waterfall.Flex.DefaultBandwidthHz
        End If
    End Sub

    ''' <summary>Reads the whole file, retrying while another program holds it locked.</summary>
    Public Shared Function TryReadAllText(fileName As String, attempts As Integer, delayMs As Integer, ByRef content As String) As Boolean
        For attempt As Integer = 1 To Math.Max(1, attempts)
            Try
                Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete),
                      reader As New StreamReader(stream)
                    content = reader.ReadToEnd()
                    Return True
                End Using
            Catch ex As IOException
                If attempt < attempts AndAlso delayMs > 0 Then Thread.Sleep(delayMs)
            End Try
        Next
        Return False
    End Function

    ''' <summary>Keeps the newest (by name) corrupt backups in the folder and deletes the rest.</summary>
    Public Shared Sub PruneCorruptBackups(folder As String, keep As Integer)
        Dim backups = Directory.GetFiles(folder, "*.corrupt").
            OrderByDescending(Function(f) Path.GetFileName(f), StringComparer.Ordinal).
            Skip(Math.Max(0, keep))
        For Each oldFile In backups
            Try
                File.Delete(oldFile)
            Catch
            End Try
        Next
    End Sub

End Class
End Namespace
