Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' The app's general settings, one property each, kept as one JSON object in
''' %LOCALAPPDATA%\OpenShack\settings.json. The file is read once on first use; Save writes every
''' property back. A missing or unreadable file, or a value of the wrong type, leaves the default.
''' </summary>
Public NotInheritable Class ClassGeneralSettingsStore

    ' --- Box / hardware ---
    Public Shared Property DoNotUseRENREDEXBox As Boolean = False
    ''' <summary>The Box's COM port number as text, e.g. "5" for COM5.</summary>
    Public Shared Property ComboBoxLocalKeyerComPort As String = ""
    Public Shared Property HardwareConnectThroughNetwork As Boolean = False
    Public Shared Property HardwareIPAddress As String = ""
    Public Shared Property CwWorldAppsCwPttOutEnabled As Boolean = False
    Public Shared Property CwWinkeyProxyEnabled As Boolean = False
    Public Shared Property CwWinkeyProxyComPort As String = ""

    ' --- Audio ---
    Public Shared Property PCAudioOutputDeviceId As String = ""
    Public Shared Property PCAudioOutputDeviceName As String = ""
    Public Shared Property PCAudioExplicitDefault As Boolean = False
    Public Shared Property MorseFrequency As UInteger = 700UI
    Public Shared Property MicrophoneConsentPrimed As Boolean = False
    Public Shared Property AudioDecoderMyCall As String = ""

    ' --- Chat ---
    Public Shared Property ChatApiUrl As String = ""
    Public Shared Property ChatApiKey As String = ""
    Public Shared Property ChatModel As String = ""
    Public Shared Property ChatInitialPrompt As String = ""
    Public Shared Property ChatCallsign As String = ""
    Public Shared Property ChatTotalChats As Integer = 0
    Public Shared Property FormChatFrequency As UInteger = 700UI
    Public Shared Property FormChatWPM As UInteger = 20UI
    Public Shared Property FormChatFarnsworthWPM As UInteger = 0UI
    Public Shared Property FormChatPlayMessagesAsCw As Boolean = False

    ' --- Trainers ---
    Public Shared Property RecordingTimeSeconds As Integer = 60
    Public Shared Property TxIaruHstRules As Boolean = False
    Public Shared Property TxLiveResultsOnTop As Boolean = False
    Public Shared Property TxReferenceOnTop As Boolean = False
    Public Shared Property MetricsOnTop As Boolean = False
    Public Shared Property TxReplaySlowFactor As Integer = 1
    Public Shared Property RxGroupsCategory As String = ""
    Public Shared Property RxGroupsSpeed As Integer = 0
    Public Shared Property RxGroupsFarnsworthCpm As Integer = 0
    Public Shared Property RxGroupsUseBoxAudio As Boolean = False
    Public Shared Property WPMStartSpeed As UInteger = 0UI
    Public Shared Property RufzXPTXLastDuration As UInteger = 0UI
    Public Shared Property RufzXPTimeOut As UInteger = 0UI
    Public Shared Property RufzXPWaitTime As UInteger = 0UI
    Public Shared Property RufzXPcmbWPMplus As Integer = 0
    Public Shared Property RufzXPcmbWPMinus As Integer = 0
    Public Shared Property RufzXPcmbSuccessConsecutivePlus As Integer = 0
    Public Shared Property RufzXPcmbMissesConsecutiveMinus As Integer = 0
    Public Shared Property RufzXPcmbCallRepeats As Integer = 0

    ' --- Competition mode ---
    Public Shared Property CompetitionModeEnabled As Boolean = False
    Public Shared Property CompetitionCallsign As String = ""
    Public Shared Property CompEnableTx As Boolean = True
    Public Shared Property CompEnableQualityRx As Boolean = True
    Public Shared Property CompEnableListening As Boolean = True
    Public Shared Property CompEnableRufzXP As Boolean = True
    Public Shared Property CompEnablePileUp As Boolean = True
    Public Shared Property CompEnableNewcomer As Boolean = True
    Public Shared Property CompMaxAttempts As Integer = 2
    Public Shared Property CompPileUpDurationMinutes As Integer = 5
    Public Shared Property CompPileUpSimultaneous As Integer = 3
    Public Shared Property CompPileUpRepetitions As Integer = 1
    Public Shared Property CompPileUpBaseWpm As Integer = 25

    ''' <summary>The home screen's welcome card was closed with "don't show again".</summary>
    Public Shared Property WelcomeCardDismissed As Boolean = False

    ' --- Servers and data ---
    ''' <summary>Use the backend profile file in the app-data folder instead of the built-in one.</summary>
    Public Shared Property UseCustomServers As Boolean = False
    Public Shared Property RemoteRelayRegion As String = ""
    Public Shared Property RemoteVfoKnobEnabled As Boolean = True
    Public Shared Property ScpAutoUpdate As Boolean = False
    Public Shared Property ScpLastDownloadUtc As String = ""

    ''' <summary>While True, Save writes nothing, so tests leave the user's file alone.</summary>
    <JsonIgnore>
    Public Shared Property SuspendDiskWritesForTests As Boolean = False

    Public Shared ReadOnly Property FilePath As String
        Get
            Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "settings.json")
        End Get
    End Property

    Private Shared ReadOnly _sync As New Object()

    ''' <summary>Settings kept under a name of their own, such as the TX texts ("Text" and
    ''' "TrainingText" with the category); stored in the file under "Values".</summary>
    Private Shared _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The value kept under key, or Nothing.</summary>
    Friend Shared Function GetValue(key As String) As Object
        Dim value As Object = Nothing
        Return If(_values.TryGetValue(key, value), value, Nothing)
    End Function

    Friend Shared Sub SetValue(key As String, value As Object)
        _values(key) = value
    End Sub

    Private Shared Function StoredProperties() As IEnumerable(Of PropertyInfo)
        Return GetType(ClassGeneralSettingsStore).GetProperties(BindingFlags.Public Or BindingFlags.Static).
            Where(Function(p) p.CanWrite AndAlso p.GetCustomAttribute(Of JsonIgnoreAttribute)() Is Nothing)
    End Function

    Shared Sub New()
        Try
            If Not IO.File.Exists(FilePath) Then Return
            Dim data = JObject.Parse(IO.File.ReadAllText(FilePath))
            Dim values = TryCast(data("Values"), JObject)
            If values IsNot Nothing Then
                For Each entry In values.Properties()
                    _values(entry.Name) = entry.Value.ToObject(Of Object)()
                Next
            End If
            For Each p In StoredProperties()
                Dim token = data(p.Name)
                If token Is Nothing OrElse token.Type = JTokenType.Null Then Continue For
                Try
                    p.SetValue(Nothing, token.ToObject(p.PropertyType))
                Catch
                    ' A value of the wrong type keeps that setting's default.
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>Writes all settings; a failed write leaves the old file.</summary>
    Public Shared Sub Save()
        If SuspendDiskWritesForTests Then Return
        SyncLock _sync
            Try
                Dim data As New JObject()
                For Each p In StoredProperties()
                    Dim value = p.GetValue(Nothing)
                    data(p.Name) = If(value Is Nothing, JValue.CreateNull(), JToken.FromObject(value))
                Next
                data("Values") = JObject.FromObject(_values)
                IO.Directory.CreateDirectory(ClassAppDataPaths.GetRoot())
                Dim tmp = FilePath & ".tmp"
                IO.File.WriteAllText(tmp, data.ToString(Formatting.Indented))
                If IO.File.Exists(FilePath) Then IO.File.Delete(FilePath)
                IO.File.Move(tmp, FilePath)
            Catch
            End Try
        End SyncLock
    End Sub

End Class
End Namespace
