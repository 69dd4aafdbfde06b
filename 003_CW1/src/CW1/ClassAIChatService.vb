' Sends a chat history to an OpenAI-style chat completions endpoint and returns either the reply
' text or a string starting with "Error:". GetResponseAsync first asks GetApiKey for a key. It
' then reads URL, model and system prompt overrides from ClassGeneralSettingsStore. It builds the
' JSON body by hand, adding reasoning_effort when GetReasoningEffort asks for it, and pulls the
' answer out of the response with a regular expression. Callers tell failures apart by the
' "Error:" prefix, because every exception inside the request block is turned into such a string.
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions

Namespace CW1
Public Class ClassAIChatService

    ''' <summary>
    ''' Used as the system message whenever no initial prompt is set in the settings, and exposed
    ''' read-only through DefaultSystemPrompt.
    ''' </summary>
    Private Const DEFAULT_SYSTEM_PROMPT As String =
        "You are a witty chat partner and we throw questions back and forth. " &
        "Reply in at most 150 characters. " &
        "Write normal words and always put a single space between words — never run words together. " &
        "Avoid emojis and unusual symbols. " &
        "Speak the language of the user. If you're not 100% sure about the language ask in english. " &
        "Be funny, creative and very quick."

    Public Shared ReadOnly Property DefaultSystemPrompt As String
        Get
            Return DEFAULT_SYSTEM_PROMPT
        End Get
    End Property

    ''' <summary>
    ''' Double-quote character used to assemble both the JSON text and the regex pattern.
    ''' </summary>
    Private ReadOnly Q As String = Chr(34)

    ''' <summary>
    ''' One HttpClient per service instance, reused for every request it sends.
    ''' </summary>
    Private ReadOnly _client As New HttpClient
    Private Const DEMO_KEY As String = "YOUR_API_KEY"

    Private Const MAX_COMPLETION_TOKENS As Integer = 300

    ''' <summary>
    ''' Settings errors are swallowed, so a failure to read the user key falls through to the demo
    ''' path. GetResponseAsync relies on the "Error:" prefix of the expiry text to stop before
    ''' sending anything.
    ''' </summary>
    Private Function GetApiKey() As String
        ' User key overrides demo key - if empty or missing, fall back to demo key
        Dim userKey As String = ""
        Try
            If Not String.IsNullOrEmpty(ClassGeneralSettingsStore.ChatApiKey) Then userKey = ClassGeneralSettingsStore.ChatApiKey
        Catch
        End Try
        If Not String.IsNullOrWhiteSpace(userKey) Then Return userKey
        ' Demo key limited to 100 chats
        Dim totalChats As Integer = 0
        Try : totalChats = CInt(ClassGeneralSettingsStore.ChatTotalChats) : Catch : End Try
        ' The check is strictly greater than 100, so a count of 100 still returns the demo key and
        ' 101 returns the expiry message.
        If totalChats > 100 Then Return "Error: Demo chats expired - get your own key!"
        Return DEMO_KEY
    End Function

    ''' <summary>
    ''' Returns the reasoning_effort value a model needs: 'minimal' for gpt-5 / gpt-5-mini /
    ''' gpt-5-nano, 'low' for gpt-5.1 and later and for the o1-o9 reasoning models.
    ''' Returns Nothing when the model has no special requirements.
    ''' </summary>
    Private Shared Function GetReasoningEffort(model As String) As String
        ' A null model becomes empty and yields Nothing. For example, " GPT-5-mini" trims and
        ' lowers to "gpt-5-mini" and returns "minimal", "gpt-5.1" returns "low", "o3-mini" matches
        ' ^o\d and returns "low", and "gpt-4.1-nano" returns Nothing.
        Dim m As String = If(model, "").Trim.ToLowerInvariant
        ' Anything in the gpt-5 family uses reasoning tokens; gpt-5 / gpt-5-mini / gpt-5-nano
        ' accept 'minimal' while the .1+ models use 'low' (their native default)
        If m = "gpt-5" OrElse m.StartsWith("gpt-5-") Then Return "minimal"
        If m.StartsWith("gpt-5.") Then Return "low"
        ' o1, o3, o4, o-mini etc.
        If Regex.IsMatch(m, "^o\d") Then Return "low"
        Return Nothing
    End Function

    ''' <summary>
    ''' Role is written into the JSON "role" field as given, while Content is escaped before
    ''' sending.
    ''' </summary>
    Public Class ChatMessage
        Public Property Role As String
        Public Property Content As String
        Public Sub New(r As String, c As String)
            Role = r
            Content = c
        End Sub
    End Class

    Public Async Function GetResponseAsync(history As List(Of ChatMessage)) As Task(Of String)
        Dim model As String = "gpt-4.1-nano"
        Dim url As String = "https://api.openai.com/v1/chat/completions"
        Dim apiKey As String = GetApiKey()
        If apiKey.StartsWith("Error:") Then Return apiKey
        Dim systemPrompt As String = DEFAULT_SYSTEM_PROMPT
        ' If reading the settings throws, the defaults assigned above stay in place.
        Try
            If Not String.IsNullOrEmpty(ClassGeneralSettingsStore.ChatApiUrl) Then url = ClassGeneralSettingsStore.ChatApiUrl
            If Not String.IsNullOrEmpty(ClassGeneralSettingsStore.ChatModel) Then model = ClassGeneralSettingsStore.ChatModel
            If Not String.IsNullOrEmpty(ClassGeneralSettingsStore.ChatInitialPrompt) Then systemPrompt = ClassGeneralSettingsStore.ChatInitialPrompt
        Catch
        End Try
        If String.IsNullOrWhiteSpace(url) Then Return "Error: No API URL configured."
        Try
            Dim request As New HttpRequestMessage(HttpMethod.Post, url)
            request.Headers.Add("Authorization", "Bearer " & apiKey)

            Dim messagesArray As New List(Of String)
            ' Backslashes are escaped first so the backslashes added before quotes are not
            ' doubled. Line breaks become \n and the remaining control characters, such as tabs,
            ' are removed. For example, He said "hi" followed by CRLF becomes He said \"hi\"\n.
            Dim escapedSystem As String = systemPrompt.Replace("\", "\\").Replace(Q, "\" & Q)
            escapedSystem = escapedSystem.Replace(vbCrLf, "\n").Replace(vbCr, "\n").Replace(vbLf, "\n")
            escapedSystem = Regex.Replace(escapedSystem, "[\x00-\x1F]", "")
            messagesArray.Add("{" & Q & "role" & Q & ":" & Q & "system" & Q & "," & Q & "content" & Q & ":" & Q & escapedSystem & Q & "}")

            ' Include the 6 most recent past messages (3 exchanges) in API requests
            Const MAX_HISTORY_MESSAGES As Integer = 6
            ' With 10 messages the loop starts at index 4 and sends items 4 to 9. With fewer than
            ' 6 it starts at 0 and sends all of them.
            Dim historyStart As Integer = Math.Max(0, history.Count - MAX_HISTORY_MESSAGES)
            For i As Integer = historyStart To history.Count - 1
                Dim msg As ChatMessage = history(i)
                Dim content As String = If(msg.Content, "")
                content = content.Replace("\", "\\")
                content = content.Replace(Q, "\" & Q)
                content = content.Replace(vbCrLf, "\n").Replace(vbCr, "\n").Replace(vbLf, "\n")
                content = Regex.Replace(content, "[\x00-\x1F]", "")
                messagesArray.Add("{" & Q & "role" & Q & ":" & Q & msg.Role & Q & "," & Q & "content" & Q & ":" & Q & content & Q & "}")
            Next

            Dim json As New StringBuilder
            json.Append("{")
            json.Append(Q & "model" & Q & ":" & Q & model & Q & ",")
            json.Append(Q & "max_completion_tokens" & Q & ":" & MAX_COMPLETION_TOKENS.ToString & ",")
            ' The optional field is appended before "messages", so its trailing comma always
            ' precedes another key.
            Dim effort As String = GetReasoningEffort(model)
            ' gpt-5 uses reasoning tokens - reasoning_effort='minimal' leaves room for actual answer
            If effort IsNot Nothing Then
                json.Append(Q & "reasoning_effort" & Q & ":" & Q & effort & Q & ",")
            End If
            json.Append(Q & "messages" & Q & ": [")
            json.Append(String.Join(",", messagesArray))
            json.Append("]")
            json.Append("}")

            request.Content = New StringContent(json.ToString, Encoding.UTF8, "application/json")
            Dim response As HttpResponseMessage = Await _client.SendAsync(request)
            Dim bodyBytes As Byte() = Await response.Content.ReadAsByteArrayAsync
            ' The body is decoded as UTF-8 whatever charset the response declares.
            Dim body As String = Encoding.UTF8.GetString(bodyBytes)
            If Not response.IsSuccessStatusCode Then
                Return "Error: (model=" & model & ")" & vbCrLf & response.StatusCode.ToString & " - " & body
            End If
            ' Captures the string value of the first "content" key in the body, allowing escaped
            ' characters inside it. If content is not a quoted string, there is no match and the
            ' parse error is returned.
            Dim pattern As String = Q & "content" & Q & "\s*:\s*" & Q & "((?:\\.|[^" & Q & "\\])*)" & Q
            Dim match As Match = Regex.Match(body, pattern, RegexOptions.Singleline)
            If match.Success Then
                Dim answer As String = match.Groups(1).Value
                answer = Regex.Replace(answer, "\\([\\" & Q & "n])", Function(mm) If(mm.Groups(1).Value = "n", vbCrLf, mm.Groups(1).Value))
                Return answer
            End If
            Return "Error: Could not parse response."
        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try
    End Function

End Class
End Namespace
