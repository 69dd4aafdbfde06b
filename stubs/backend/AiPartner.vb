' Stand-in for the AI chat-completions server: answers a chat-completions request with a reply
' built from the last user message, in the response shape the caller reads
' (choices[0].message.content), within the 150 characters the system prompt asks for.
Imports Newtonsoft.Json.Linq

Public Module AiPartner

    Public Function Complete(request As JObject) As JObject
        Dim messages = TryCast(request("messages"), JArray)
        If messages Is Nothing Then Throw New RoomDirectory.FunctionError(400, "invalid_request", "messages is required.")
        Dim lastUser = messages.OfType(Of JObject)().LastOrDefault(Function(m) CStr(m("role")) = "user")
        Dim heard = If(CStr(lastUser?("content")), "").Trim().ToUpperInvariant()
        Dim words = heard.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim reply = If(words.Length = 0, "QRZ?", "R R " & String.Join(" ", words) & " ?")
        If reply.Length > 150 Then reply = reply.Substring(0, 150)
        Return New JObject(
            New JProperty("object", "chat.completion"),
            New JProperty("model", CStr(request("model"))),
            New JProperty("choices", New JArray(New JObject(
                New JProperty("index", 0),
                New JProperty("message", New JObject(New JProperty("role", "assistant"), New JProperty("content", reply))),
                New JProperty("finish_reason", "stop")))))
    End Function

End Module
