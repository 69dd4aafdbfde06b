Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' An immutable snapshot of one &lt;BATTERY ...&gt; line, plus a shared last known status.
''' </summary>
Public NotInheritable Class ClassBoxBatteryStatus

    ''' <summary>
    ''' Each value is either double-quoted, which allows spaces, or runs until whitespace or '&gt;'.
    ''' For example, text="On battery" level=LOW&gt; gives text "On battery" and level "LOW".
    ''' </summary>
    Private Shared ReadOnly FieldPattern As New Regex("(\w+)=(?:""([^""]*)""|([^\s>]*))",
        RegexOptions.CultureInvariant)

    Private Shared ReadOnly SyncRoot As New Object()
    Private Shared _current As ClassBoxBatteryStatus

    ' Parsed from the Box's unsolicited <BATTERY ...> line. Fields stay
    ' forward-compatible: unknown ones are ignored, missing ones default.
    Public ReadOnly Property State As String = ""
    Public ReadOnly Property Level As String = ""
    Public ReadOnly Property BatteryMilliVolts As Integer
    Public ReadOnly Property Warn As Boolean
    Public ReadOnly Property Act As Boolean
    Public ReadOnly Property Source As String = ""
    Public ReadOnly Property InputMilliAmps As Integer
    Public ReadOnly Property Text As String = ""
    Public ReadOnly Property Detail As String = ""

    Private Sub New(ByVal fields As Dictionary(Of String, String))
        ' State, level and source are upper-cased, so the comparisons below ignore the case the
        ' Box sends.
        _State = Field(fields, "state").ToUpperInvariant()
        _Level = Field(fields, "level").ToUpperInvariant()
        ' Missing or non-numeric numbers become 0. The text builders treat 0 millivolts as no
        ' reading.
        _BatteryMilliVolts = Number(Field(fields, "battery_mv"))
        ' Only the exact value "1" sets a flag.
        _Warn = Field(fields, "warn") = "1"
        _Act = Field(fields, "act") = "1"
        _Source = Field(fields, "source").ToUpperInvariant()
        _InputMilliAmps = Number(Field(fields, "input_ma"))
        _Text = Field(fields, "text").Trim()
        _Detail = Field(fields, "detail").Trim()
    End Sub

    ' True when state and text were present; old firmware omits them.
    Public ReadOnly Property IsKnown() As Boolean
        Get
            ' UNKNOWN counts as not known even when text is present.
            Return State <> "" AndAlso State <> "UNKNOWN" AndAlso Text <> ""
        End Get
    End Property

    Public ReadOnly Property IsCharged() As Boolean
        Get
            Return State = "CHARGED"
        End Get
    End Property

    Public ReadOnly Property IsOnBattery() As Boolean
        Get
            Return State = "ON_BATTERY"
        End Get
    End Property

    Public Shared Function Parse(ByVal line As String) As ClassBoxBatteryStatus
        If line Is Nothing Then Return Nothing
        Dim body As String = line.Trim()
        ' The prefix check is case-sensitive and needs a space after BATTERY.
        If Not body.StartsWith("<BATTERY ", StringComparison.Ordinal) Then Return Nothing

        ' Keys match regardless of case, and a repeated key keeps its last value.
        Dim fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each m As Match In FieldPattern.Matches(body.Substring("<BATTERY ".Length))
            fields(m.Groups(1).Value) = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
        Next
        ' A line without a state is rejected, so every parsed status has a non-empty State.
        If Field(fields, "state") = "" Then Return Nothing

        Return New ClassBoxBatteryStatus(fields)
    End Function

    ' One line for the main window, with the voltage when on battery.
    Public Function HeaderText() As String
        Dim s As String = "Battery: " & Text
        If IsOnBattery AndAlso BatteryMilliVolts > 0 Then
            s &= String.Format(" ({0})", VoltageText())
        End If
        Return s
    End Function

    ' Speech/notice sentence; it always names the radio so a screen reader
    ' user does not mistake it for a desktop battery message.
    Public Function NoticeText() As String
        Dim s As String = "OpenShack Solo Plus battery: " & Text
        If Detail <> "" Then s &= ". " & Detail
        Return s
    End Function

    ' Main-window battery tooltip.
    Public Function ToolTipText() As String
        Dim b As New StringBuilder()
        b.Append("Battery: " & Text & vbCrLf)
        If Detail <> "" Then b.Append(Detail & vbCrLf)
        Dim power As String = PowerText()
        If power <> "" Then b.Append("Power: " & power & vbCrLf)
        Return b.ToString().TrimEnd()
    End Function

    ' On battery: "battery, 3.83 V". Otherwise: source and input current.
    Public Function PowerText() As String
        If IsOnBattery Then
            Return If(BatteryMilliVolts > 0,
                "battery, " & VoltageText(),
                "battery")
        End If
        If Source = "" Then Return ""
        ' The input current is shown even when it is 0, for example "USB charger or power bank (0
        ' mA)".
        Return String.Format("{0} ({1} mA)", DescribeSource(Source), InputMilliAmps)
    End Function

    ' One place that owns the wording of these short source tokens.
    Public Shared Function DescribeSource(ByVal token As String) As String
        Select Case If(token, "").ToUpperInvariant()
            Case "USB" : Return "Computer USB port, not set up yet or asleep"
            Case "HOST" : Return "Computer USB port"
            Case "CHARGER" : Return "USB charger or power bank"
            Case "TYPEC" : Return "USB-C power source"
            ' Unrecognised tokens pass through as given. When called from an instance, the token
            ' is already upper-case.
            Case Else : Return token
        End Select
    End Function

    ' Battery facts for the log; the charger is an event matter that the
    ' caller logs only on change.
    Public Function LogText() As String
        Dim parts As New List(Of String)
        parts.Add(String.Format("state={0}", State))
        If Level <> "" Then parts.Add(String.Format("level={0}", Level))
        If BatteryMilliVolts > 0 Then parts.Add(String.Format("battery={0}", VoltageText()))
        If Source <> "" Then parts.Add(String.Format("source={0} {1} mA", Source, InputMilliAmps))
        If Warn Then parts.Add("warn")
        If Act Then parts.Add("act")
        ' Text and Detail follow the colon. Detail is added after " - " only when present.
        Return String.Join(" ", parts) & String.Format(": {0}{1}", Text, If(Detail <> "", " - " & Detail, ""))
    End Function

    Private Function VoltageText() As String
        ' Millivolts are shown as volts with two decimals in invariant culture, so 3834 gives
        ' "3.83 V".
        Return (BatteryMilliVolts / 1000.0R).ToString("0.00", CultureInfo.InvariantCulture) & " V"
    End Function

    Private Shared Function Field(ByVal fields As Dictionary(Of String, String),
                                  ByVal key As String) As String
        Dim value As String = Nothing
        If Not fields.TryGetValue(key, value) Then Return ""
        Return value
    End Function

    Private Shared Function Number(ByVal numberText As String) As Integer
        Dim value As Integer
        If Not Integer.TryParse(numberText, NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then
            Return 0
        End If
        Return value
    End Function

    ' Published from the Box idle link's background read thread; subscribers
    ' must marshal UI work themselves.
    Public Shared Event Changed As EventHandler

    Public Shared ReadOnly Property Current() As ClassBoxBatteryStatus
        Get
            SyncLock SyncRoot
                Return _current
            End SyncLock
        End Get
    End Property

    ' Replaces the last known state, raising Changed only when the summary
    ' actually changes.
    Public Shared Sub Report(ByVal status As ClassBoxBatteryStatus, ByVal origin As String)
        Dim hasChanged As Boolean
        SyncLock SyncRoot
            ' The comparison and the replacement share one lock, so each report is compared with
            ' the status stored just before it.
            hasChanged = Not SameSummary(_current, status)
            _current = status
        End SyncLock

        ' Changed carries Nothing as sender and no data, so listeners read Current.
        If hasChanged Then RaiseEvent Changed(Nothing, EventArgs.Empty)
    End Sub

    Private Shared Function SameSummary(ByVal first As ClassBoxBatteryStatus,
                                        ByVal second As ClassBoxBatteryStatus) As Boolean
        ' Nothing equals only Nothing, so both the first report and a reset to Nothing count as
        ' changes.
        If first Is Nothing OrElse second Is Nothing Then Return first Is second
        Return first.State = second.State AndAlso
               first.Level = second.Level AndAlso
               first.BatteryMilliVolts = second.BatteryMilliVolts AndAlso
               first.Warn = second.Warn AndAlso
               first.Act = second.Act AndAlso
               first.Source = second.Source AndAlso
               first.InputMilliAmps = second.InputMilliAmps AndAlso
               first.Text = second.Text AndAlso
               first.Detail = second.Detail
    End Function

    ' Test isolation only: a per-test worker must not inherit a battery
    ' state reported by an earlier test.
    Friend Shared Sub ResetForTests()
        SyncLock SyncRoot
            _current = Nothing
        End SyncLock
    End Sub

End Class
End Namespace
