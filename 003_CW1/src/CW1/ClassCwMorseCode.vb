Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' The Morse code of letters, digits and signs as dot/dash strings (".-"), with the callsign and
''' common-word rules the decoders use.
''' </summary>
Public Module ClassCwMorseCode

    Private ReadOnly Codes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"A", ".-"}, {"B", "-..."}, {"C", "-.-."}, {"D", "-.."}, {"E", "."}, {"F", "..-."}, {"G", "--."},
        {"H", "...."}, {"I", ".."}, {"J", ".---"}, {"K", "-.-"}, {"L", ".-.."}, {"M", "--"}, {"N", "-."},
        {"O", "---"}, {"P", ".--."}, {"Q", "--.-"}, {"R", ".-."}, {"S", "..."}, {"T", "-"}, {"U", "..-"},
        {"V", "...-"}, {"W", ".--"}, {"X", "-..-"}, {"Y", "-.--"}, {"Z", "--.."},
        {"0", "-----"}, {"1", ".----"}, {"2", "..---"}, {"3", "...--"}, {"4", "....-"}, {"5", "....."},
        {"6", "-...."}, {"7", "--..."}, {"8", "---.."}, {"9", "----."},
        {".", ".-.-.-"}, {",", "--..--"}, {"?", "..--.."}, {"/", "-..-."}, {"=", "-...-"}, {"+", ".-.-."},
        {"-", "-....-"}, {":", "---..."}, {";", "-.-.-."}, {"!", "-.-.--"}, {"'", ".----."}, {"@", ".--.-."},
        {"(", "-.--."}, {")", "-.--.-"}, {"""", ".-..-."}, {"Ä", ".-.-"}, {"Ö", "---."}, {"Ü", "..--"}}

    Private ReadOnly Chars As Dictionary(Of String, String) =
        Codes.GroupBy(Function(p) p.Value).ToDictionary(Function(g) g.Key, Function(g) g.First().Key)

    ''' <summary>Words heard in everyday CW that can look like callsigns when run together.</summary>
    Private ReadOnly CommonWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "CQ", "DE", "K", "KN", "BK", "R", "RR", "TU", "TNX", "TKS", "73", "88", "5NN", "599", "559", "579",
        "UR", "RST", "ES", "ON", "AGN", "PSE", "QRZ", "QSL", "QRL", "QRS", "QRQ", "QTH", "OP", "NAME", "HR",
        "FB", "GM", "GA", "GE", "GN", "HI", "TEST", "SK", "AR", "BT", "DR", "OM", "YL", "WX", "RIG", "ANT",
        "PWR", "W", "CFM", "NR", "EE", "E", "T", "TT", "I", "IS", "AS", "SRI", "HW", "CPY", "ALL", "OK"}

    ''' <summary>The pattern of one character, or of a prosign written as "&lt;AR&gt;"; "" when there is none.</summary>
    Public Function PatternForChar(text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""
        Dim pattern As String = Nothing
        If Codes.TryGetValue(text, pattern) Then Return pattern
        If text.Length > 2 AndAlso text.StartsWith("<") AndAlso text.EndsWith(">") Then
            Dim parts = text.Substring(1, text.Length - 2).Select(Function(c) PatternForChar(c.ToString())).ToList()
            If parts.All(Function(p) p <> "") Then Return String.Concat(parts)
        End If
        Return ""
    End Function

    ''' <summary>The character with this pattern, or Nothing.</summary>
    Public Function CharForPattern(pattern As String) As String
        Dim result As String = Nothing
        If pattern IsNot Nothing Then Chars.TryGetValue(pattern, result)
        Return result
    End Function

    ''' <summary>
    ''' The callsign in a string such as "DL1ABC", "EA8/DL1ABC" or "DL1ABC/P": the part with the
    ''' prefix, the number and the suffix; Nothing when the string is no callsign.
    ''' </summary>
    Public Function ExtractCallsignBody(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        Dim best As String = Nothing
        For Each part In text.Trim().ToUpperInvariant().Split("/"c)
            If Regex.IsMatch(part, "^[A-Z0-9]{0,2}[A-Z][0-9]{1,4}[A-Z]{1,4}$") AndAlso
                (best Is Nothing OrElse part.Length > best.Length) Then best = part
        Next
        Return best
    End Function

    Public Function IsCommonCwWord(word As String) As Boolean
        Return Not String.IsNullOrEmpty(word) AndAlso CommonWords.Contains(word)
    End Function
End Module
End Namespace
