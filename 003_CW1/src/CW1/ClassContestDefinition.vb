Namespace CW1

    ''' <summary>A contest (or pile-up style) of the arena: its exchange, fields, bands and scoring
    ''' rules. The built-ins are the catalogue the arena and the QSO trainer offer.</summary>
    Public Class ClassContestDefinition

        ''' <summary>The contests' exchange kinds under their short names.</summary>
        Public NotInheritable Class ContestKind
            ''' <summary>RST plus a serial number (WPX and the other serial contests).</summary>
            Public Const Serial As ContestExchangeKind = ContestExchangeKind.WpxSerial
        End Class

        Private Shared ReadOnly AllBands As Integer() = {160, 80, 40, 30, 20, 17, 15, 12, 10}
        Private Shared ReadOnly ContestBands As Integer() = {160, 80, 40, 20, 15, 10}

        Public Property Id As String = ""
        Public Property DisplayName As String = ""
        Public Property Kind As ContestExchangeKind = ContestExchangeKind.SignalReport

        ''' <summary>The club roster whose members the contest's callers come from: CWops for the CWT; Nothing elsewhere.</summary>
        Public ReadOnly Property ClubRoster As ClassClubRosterService
            Get
                Return If(Kind = ContestExchangeKind.CwtNameNumber, ClassClubRosterService.Cwops, Nothing)
            End Get
        End Property
        Public Property Field1Label As String = ""
        Public Property Field2Label As String = ""
        Public Property Field1Numeric As Boolean
        Public Property Field2Numeric As Boolean
        ''' <summary>True when field 2 may stay empty (a DOK or IOTA reference not every station has).</summary>
        Public Property Field2Optional As Boolean
        ''' <summary>The sent exchange with macros, e.g. "{SENTRSTCUT} #".</summary>
        Public Property SentExchangeTemplate As String = "{SENTRSTCUT}"
        ''' <summary>The bands (meters) the contest runs on; empty for none of the HF bands.</summary>
        Public Property Bands As Integer() = ContestBands
        Public Property IsPileUp As Boolean
        ''' <summary>The DX side of a pile-up: the DX listens up, split.</summary>
        Public Property SplitDxSide As Boolean
        Public Property UsesDok As Boolean
        ''' <summary>"entity" (DXCC entities), "prefix" (WPX prefixes), "lastchar" (last suffix character) or "none".</summary>
        Public Property MultiplierKind As String = "entity"
        Public Property PointsPerQso As Integer = 1
        ''' <summary>Only UK and Crown Dependency stations may be worked.</summary>
        Public Property RequiresUkStation As Boolean
        ''' <summary>Only Commonwealth stations take part.</summary>
        Public Property CommonwealthOnly As Boolean

        Public ReadOnly Property IsFocContest As Boolean
            Get
                Return Kind = ContestExchangeKind.FocNameNumber
            End Get
        End Property

        Public ReadOnly Property UsesRst As Boolean
            Get
                Return Kind <> ContestExchangeKind.CwtNameNumber AndAlso Kind <> ContestExchangeKind.FocNameNumber AndAlso
                       Kind <> ContestExchangeKind.CwOpenSerialName
            End Get
        End Property

        Public ReadOnly Property UsesField1 As Boolean
            Get
                Return Field1Label.Length > 0
            End Get
        End Property

        Public ReadOnly Property UsesField2 As Boolean
            Get
                Return Field2Label.Length > 0
            End Get
        End Property

        Public ReadOnly Property UsesNumericExchange As Boolean
            Get
                Return (UsesField1 AndAlso Field1Numeric) OrElse (UsesField2 AndAlso Field2Numeric)
            End Get
        End Property

        ''' <summary>Whether the user's sent exchange carries the serial: a Russian (RDXC) or a German
        ''' (DOK contests) user sends his code in its place.</summary>
        Public Function SentExchangeHasSerial(userIsRussian As Boolean, userIsGerman As Boolean) As Boolean
            Select Case Kind
                Case ContestExchangeKind.Rdxc : Return Not userIsRussian
                Case ContestExchangeKind.WagDok, ContestExchangeKind.DarcDok : Return Not userIsGerman
                Case ContestExchangeKind.WpxSerial, ContestExchangeKind.CwOpenSerialName,
                     ContestExchangeKind.IotaSerialRef, ContestExchangeKind.VhfLocator
                    Return True
                Case Else : Return False
            End Select
        End Function

        ''' <summary>What a station with this persona puts in field 1 of the log (the uncut truth).</summary>
        Public Function ExpectedField1(p As QsoPersona) As String
            Dim serial = p.SerialGiven.ToString()
            Select Case Kind
                Case ContestExchangeKind.CqZone : Return p.CqZone.ToString()
                Case ContestExchangeKind.ItuZone : Return If(p.IaruHqText.Length > 0, p.IaruHqText, p.ItuZone.ToString())
                Case ContestExchangeKind.CwtNameNumber, ContestExchangeKind.FocNameNumber : Return p.OpName
                Case ContestExchangeKind.WagDok, ContestExchangeKind.DarcDok : Return If(p.Dok.Length > 0, p.Dok, serial)
                Case ContestExchangeKind.Rdxc : Return If(p.RdxcOblast.Length > 0, p.RdxcOblast, serial)
                Case ContestExchangeKind.ArrlDx : Return p.ArrlDxText
                Case ContestExchangeKind.SignalReport : Return ""
                Case Else : Return serial
            End Select
        End Function

        ''' <summary>What a station with this persona puts in field 2 of the log, or empty.</summary>
        Public Function ExpectedField2(p As QsoPersona) As String
            Select Case Kind
                Case ContestExchangeKind.CwtNameNumber
                    Return If(p.CwtNonMemberText.Length > 0, p.CwtNonMemberText, p.MemberNumber.ToString())
                Case ContestExchangeKind.FocNameNumber : Return p.MemberNumber.ToString()
                Case ContestExchangeKind.CwOpenSerialName : Return p.OpName
                Case ContestExchangeKind.IotaSerialRef : Return p.IotaRef
                Case ContestExchangeKind.VhfLocator : Return p.Locator
                Case Else : Return If(UsesDok AndAlso UsesField2, p.Dok, "")
            End Select
        End Function

        ''' <summary>Cut numbers back to digits (T and O 0, N 9, A 1, E 5) and leading zeros off, for
        ''' text made of digits and cut letters only; other text is returned upper-cased.</summary>
        Public Shared Function NormalizeNumeric(text As String) As String
            Dim t = If(text, "").Trim().ToUpperInvariant()
            If t.Length = 0 OrElse Not t.All(Function(ch) Char.IsDigit(ch) OrElse "TONAE".IndexOf(ch) >= 0) Then Return t
            If Not t.Any(AddressOf Char.IsDigit) AndAlso t.Length > 1 AndAlso Not t.All(Function(ch) ch = "T"c) Then Return t
            t = t.Replace("T"c, "0"c).Replace("O"c, "0"c).Replace("N"c, "9"c).Replace("A"c, "1"c).Replace("E"c, "5"c)
            Dim trimmed = t.TrimStart("0"c)
            Return If(trimmed.Length = 0, "0", trimmed)
        End Function

        ''' <summary>Whether a logged field matches the truth: case-insensitive, dashes ignored, and for a
        ''' numeric field cut numbers and leading zeros read as the number.</summary>
        Public Shared Function FieldMatches(logged As String, truth As String, numeric As Boolean) As Boolean
            Dim a = If(logged, "").Trim().ToUpperInvariant().Replace("-", "")
            Dim b = If(truth, "").Trim().ToUpperInvariant().Replace("-", "")
            If numeric Then
                a = NormalizeNumeric(a)
                b = NormalizeNumeric(b)
            End If
            Return a = b
        End Function

        ''' <summary>The Pile-Up 5NN style: a DX station working the pile, report only, all bands.</summary>
        Public Shared Function Dxpedition() As ClassContestDefinition
            Return New ClassContestDefinition With {.Id = "dxped", .DisplayName = "Pile-Up 5NN",
                .Kind = ContestExchangeKind.SignalReport, .IsPileUp = True, .Bands = AllBands,
                .SentExchangeTemplate = "{SENTRSTCUT}"}
        End Function

        ''' <summary>The Pile-Up 5NN DX side: as Dxpedition, but the DX listens up (split).</summary>
        Public Shared Function DxpeditionDxSide() As ClassContestDefinition
            Dim d = Dxpedition()
            d.Id = "dxpeddx"
            d.DisplayName = "Pile-Up 5NN DX Side"
            d.SplitDxSide = True
            Return d
        End Function

        ''' <summary>The arena's styles: the two pile-ups first, then the contests.</summary>
        Public Shared Function ArenaBuiltIns() As List(Of ClassContestDefinition)
            Dim r As New List(Of ClassContestDefinition) From {Dxpedition(), DxpeditionDxSide()}
            r.AddRange(BuiltIns())
            Return r
        End Function

        ''' <summary>The built-in contests, in catalogue order.</summary>
        Public Shared Function BuiltIns() As List(Of ClassContestDefinition)
            Dim serial = Function(id As String, name As String) New ClassContestDefinition With {
                .Id = id, .DisplayName = name, .Kind = ContestExchangeKind.WpxSerial,
                .Field1Label = "NR", .Field1Numeric = True, .MultiplierKind = "prefix", .SentExchangeTemplate = "{SENTRSTCUT} #"}
            Dim list As New List(Of ClassContestDefinition) From {
                New ClassContestDefinition With {.Id = "cqww", .DisplayName = "CQ WW", .Kind = ContestExchangeKind.CqZone,
                    .Field1Label = "ZONE", .Field1Numeric = True, .SentExchangeTemplate = "{SENTRSTCUT} {MYZONE}"},
                serial("wpx", "CQ WPX"),
                New ClassContestDefinition With {.Id = "iaru", .DisplayName = "IARU HF", .Kind = ContestExchangeKind.ItuZone,
                    .Field1Label = "ITU/HQ", .Field1Numeric = True, .SentExchangeTemplate = "{SENTRSTCUT} {MYITU}"},
                New ClassContestDefinition With {.Id = "arrldx", .DisplayName = "ARRL DX", .Kind = ContestExchangeKind.ArrlDx,
                    .Field1Label = "ST/PWR", .Field1Numeric = True, .SentExchangeTemplate = "{SENTRSTCUT} {MYSTATE} {MYPWR}"},
                New ClassContestDefinition With {.Id = "rdxc", .DisplayName = "Russian DX", .Kind = ContestExchangeKind.Rdxc,
                    .Field1Label = "NR/OBL", .Field1Numeric = True, .SentExchangeTemplate = "{SENTRSTCUT} {MYRDX}"},
                New ClassContestDefinition With {.Id = "wag", .DisplayName = "WAG", .Kind = ContestExchangeKind.WagDok,
                    .Field1Label = "DOK/NR", .Field1Numeric = True, .UsesDok = True, .SentExchangeTemplate = "{SENTRSTCUT} {MYDOKNR}"},
                New ClassContestDefinition With {.Id = "xmaseaster", .DisplayName = "Contest: DARC XMAS/Easter (no QSY)",
                    .Kind = ContestExchangeKind.DarcDok, .Field1Label = "NR/DOK", .Field1Numeric = True, .UsesDok = True,
                    .Bands = {80, 40}, .SentExchangeTemplate = "{SENTRSTCUT} {MYDOKNR}"},
                New ClassContestDefinition With {.Id = "darc10m", .DisplayName = "DARC 10m", .Kind = ContestExchangeKind.WpxSerial,
                    .Field1Label = "SERIAL", .Field1Numeric = True, .Field2Label = "DOK", .Field2Optional = True,
                    .UsesDok = True, .Bands = {10}, .SentExchangeTemplate = "{SENTRSTCUT} # {MYDOK}"},
                New ClassContestDefinition With {.Id = "cwt", .DisplayName = "CWops CWT", .Kind = ContestExchangeKind.CwtNameNumber,
                    .Field1Label = "NAME", .Field2Label = "NR", .Field2Numeric = True, .SentExchangeTemplate = "{MYNAME} {MYNR}"},
                New ClassContestDefinition With {.Id = "cwopen", .DisplayName = "CWops CW Open", .Kind = ContestExchangeKind.CwOpenSerialName,
                    .Field1Label = "NR", .Field1Numeric = True, .Field2Label = "NAME", .SentExchangeTemplate = "# {MYNAME}"},
                New ClassContestDefinition With {.Id = "focm", .DisplayName = "FOC Marathon", .Kind = ContestExchangeKind.FocNameNumber,
                    .Field1Label = "NAME", .Field2Label = "NR", .Field2Numeric = True, .SentExchangeTemplate = "{MYNAME} {MYNR}"},
                New ClassContestDefinition With {.Id = "focbw", .DisplayName = "FOC BW", .Kind = ContestExchangeKind.FocNameNumber,
                    .Field1Label = "NAME", .Field2Label = "NR", .Field2Numeric = True, .SentExchangeTemplate = "{MYNAME} {MYNR}"},
                New ClassContestDefinition With {.Id = "iota", .DisplayName = "RSGB IOTA", .Kind = ContestExchangeKind.IotaSerialRef,
                    .Field1Label = "NR", .Field1Numeric = True, .Field2Label = "IOTA", .Field2Optional = True,
                    .SentExchangeTemplate = "{SENTRSTCUT} #"},
                New ClassContestDefinition With {.Id = "marconi", .DisplayName = "IARU VHF", .Kind = ContestExchangeKind.VhfLocator,
                    .Field1Label = "NR", .Field1Numeric = True, .Field2Label = "LOC", .Bands = New Integer() {},
                    .SentExchangeTemplate = "{SENTRSTCUT} # {MYLOC}"}}
            Dim mwc = serial("mwc", "MWC")
            mwc.MultiplierKind = "lastchar"
            list.Add(mwc)
            Dim ukc = serial("rsgb80cc", "RSGB 80m Club Championship")
            ukc.MultiplierKind = "none"
            ukc.RequiresUkStation = True
            ukc.Bands = {80}
            list.Add(ukc)
            Dim cwz = serial("commonwealth", "Commonwealth Contest")
            cwz.CommonwealthOnly = True
            list.Add(cwz)
            Return list
        End Function

        ''' <summary>The built-in with this id (the arena's pile-ups included), or Nothing.</summary>
        Public Shared Function Builtin(id As String) As ClassContestDefinition
            Return ArenaBuiltIns().FirstOrDefault(Function(c) String.Equals(c.Id, id, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

End Namespace
