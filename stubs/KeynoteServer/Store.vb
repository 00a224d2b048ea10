' Stand-in for the keynote service's database: users, sessions, specs and snapshots kept as JSON files in a data folder.
Imports System.Globalization
Imports System.IO
Imports System.Text.Json.Nodes

''' <summary>Raised by a change that cannot be made; its message goes back to the add-in with state 0.</summary>
Public Class ApiError
    Inherits Exception
    Public Sub New(msg As String)
        MyBase.New(msg)
    End Sub
End Class

''' <summary>
''' All data lives in memory and is written back file by file (temp file, then rename). Every access goes
''' through SyncLock Gate.
''' </summary>
Public Module Store
    Public ReadOnly Gate As New Object
    Public Users As JsonArray
    Public Sessions As JsonObject
    Public ReadOnly Specs As New Dictionary(Of String, JsonObject)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly SpecFiles As New Dictionary(Of JsonObject, String)
    Private DataDir As String
    Private LastStamp As Date

    ''' <summary>Copies the seed on first start (no users.json yet), then loads everything.</summary>
    Public Sub Open(dataDir As String, seedDir As String)
        Store.DataDir = dataDir
        If Not File.Exists(FileIn("users.json")) Then
            For Each f In Directory.GetFiles(seedDir, "*.json", SearchOption.AllDirectories)
                Dim target = FileIn(Path.GetRelativePath(seedDir, f))
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.Copy(f, target, True)
            Next
        End If
        Directory.CreateDirectory(FileIn("snapshots"))
        Users = JsonNode.Parse(File.ReadAllText(FileIn("users.json"))).AsArray()
        Sessions = If(File.Exists(FileIn("sessions.json")), JsonNode.Parse(File.ReadAllText(FileIn("sessions.json"))).AsObject(), New JsonObject)
        For Each f In Directory.GetFiles(FileIn("specs"), "*.json")
            Dim spec = JsonNode.Parse(File.ReadAllText(f)).AsObject()
            Normalize(spec)
            Specs(S(spec("specification")("specGUID"))) = spec
            SpecFiles(spec) = f
            ' After a restart, stamps go on from the latest one stored.
            Dim stored = DateTimeOffset.Parse(S(spec("specification")("dateUpdated")), CultureInfo.InvariantCulture).UtcDateTime
            If stored > LastStamp Then LastStamp = stored
        Next
    End Sub

    Public Function FileIn(name As String) As String
        Return Path.Combine(DataDir, name)
    End Function

    Public Sub Save(fileName As String, node As JsonNode)
        Dim tmp = fileName & ".tmp"
        File.WriteAllText(tmp, node.ToJsonString())
        File.Move(tmp, fileName, True)
    End Sub

    Public Sub SaveSpec(spec As JsonObject)
        Save(SpecFiles(spec), spec)
    End Sub

    ''' <summary>Fills the keys the seed leaves out, and the alias keys the add-in may read.</summary>
    Private Sub Normalize(spec As JsonObject)
        Dim sp = spec("specification")
        Dim specUpdated = S(sp("dateUpdated"))
        Dim who = S(sp("userHistory")(0)("peopleGUID"))
        For Each ws In sp("workSections").AsArray()
            For Each cl As JsonObject In ws("clauses").AsArray()
                SetDefault(cl, "isSoftDeleted", "false")
                SetDefault(cl, "keynoteText2", Nothing)
                For Each k As JsonObject In cl("keynotes").AsArray()
                    SetDefault(k, "keynoteText2", "")
                    SetDefault(k, "dateLastUpdated", specUpdated)
                    SetDefault(k, "peopleGUID_UpdatedBy", who)
                    SetDefault(k, "isDeleted", False)
                    SetDefault(k, "isActive", True)
                    SetDefault(k, "isDortedexGenerated", True)
                    k("keynoteID_Masterspec") = S(k("keynoteID_Dortedex"))
                    k("isMasterspecGenerated") = k("isDortedexGenerated").GetValue(Of Boolean)()
                Next
            Next
        Next
        For Each k As JsonObject In spec("keynotes_Custom").AsArray()
            SetDefault(k, "keynoteText2_Custom", "")
            SetDefault(k, "dateLastUpdated_Custom", specUpdated)
            SetDefault(k, "peopleGUID_UpdatedBy_Custom", who)
            SetDefault(k, "isDeleted_Custom", False)
            SetDefault(k, "isActive_Custom", True)
        Next
    End Sub

    Private Sub SetDefault(o As JsonObject, key As String, value As JsonNode)
        If Not o.ContainsKey(key) Then o(key) = value
    End Sub

    ''' <summary>Text of a JSON value, or Nothing.</summary>
    Public Function S(n As JsonNode) As String
        Return n?.ToString()
    End Function

    ''' <summary>A UTC time written as this machine's local time with its offset, which the add-in's
    ''' JSON parsers read as a local time.</summary>
    Public Function Iso(t As Date) As String
        Return t.ToLocalTime().ToString("yyyy-MM-dd'T'HH:mm:sszzz", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Now in whole seconds, always later than the last stamp handed out, so dateUpdated only moves forward.</summary>
    Public Function NextStamp() As String
        Dim t = Date.UtcNow
        t = t.AddTicks(-(t.Ticks Mod TimeSpan.TicksPerSecond))
        If t <= LastStamp Then t = LastStamp.AddSeconds(1)
        LastStamp = t
        Return Iso(t)
    End Function

    Public Function UserByEmail(email As String) As JsonObject
        Return Users.Cast(Of JsonObject).FirstOrDefault(Function(u) String.Equals(S(u("email")), email, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function UserForKey(key As String) As JsonObject
        If String.IsNullOrEmpty(key) Then Return Nothing
        SyncLock Gate
            Dim sess = Sessions(key)
            Return If(sess Is Nothing, Nothing, UserByEmail(S(sess("email"))))
        End SyncLock
    End Function

    Public Function NewSession(user As JsonObject) As String
        Dim key = Guid.NewGuid().ToString("N")
        SyncLock Gate
            Sessions(key) = New JsonObject From {{"email", S(user("email"))}, {"created", Iso(Date.UtcNow)}}
            Save(FileIn("sessions.json"), Sessions)
        End SyncLock
        Return key
    End Function

    ''' <summary>Every clause of every spec, with the spec it belongs to.</summary>
    Public Iterator Function AllClauses() As IEnumerable(Of (Spec As JsonObject, Clause As JsonObject))
        For Each spec In Specs.Values
            For Each ws In spec("specification")("workSections").AsArray()
                For Each cl As JsonObject In ws("clauses").AsArray()
                    Yield (spec, cl)
                Next
            Next
        Next
    End Function

    Public Function Same(a As String, b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The add-in's data shape: specification plus keynotes_Custom, copied out of the store.</summary>
    Public Function SpecData(spec As JsonObject) As JsonObject
        Return New JsonObject From {{"specification", spec("specification").DeepClone()}, {"keynotes_Custom", spec("keynotes_Custom").DeepClone()}}
    End Function

    ''' <summary>Stamps the spec and the user's history row, then writes the spec file.</summary>
    Public Sub Touch(spec As JsonObject, user As JsonObject, stamp As String)
        Dim sp = spec("specification")
        sp("dateUpdated") = stamp
        Dim hist = sp("userHistory").AsArray()
        Dim row = hist.Cast(Of JsonObject).FirstOrDefault(Function(h) Same(S(h("peopleGUID")), S(user("peopleGUID"))))
        If row Is Nothing Then
            row = New JsonObject From {{"peopleGUID", S(user("peopleGUID"))}, {"peopleName", S(user("peopleName"))}, {"masterKeyVersion", "3.0"}}
            hist.Add(row)
        End If
        row("dateLastUsed") = stamp
        SaveSpec(spec)
    End Sub

    ''' <summary>Adds a keynote under a clause, numbered clause number (space as _) then . and the next free n.</summary>
    Public Function AddClauseKeynote(b As JsonObject, user As JsonObject, stamp As String) As JsonObject
        Dim hit = AllClauses().FirstOrDefault(Function(x) Same(S(x.Clause("clauseGUID")), Field(b, "clauseGUID")))
        If hit.Spec Is Nothing Then Throw New ApiError("Clause not found")
        Dim keynotes = hit.Clause("keynotes").AsArray()
        Dim n = keynotes.Select(Function(k) LastNumber(S(k("keynoteID_Dortedex")))).DefaultIfEmpty(0).Max() + 1
        Dim id = S(hit.Clause("clauseNumber")).Replace(" ", "_") & "." & n
        Dim guid = Field(b, "keynoteGUID")
        If String.IsNullOrEmpty(guid) Then guid = System.Guid.NewGuid().ToString()
        keynotes.Add(New JsonObject From {{"keynoteGUID", guid}, {"keynoteID_Dortedex", id}, {"keynoteID_Masterspec", id},
                {"keynoteText", If(Field(b, "keynoteText"), "")}, {"keynoteText2", If(Field(b, "keynoteText2"), "")},
                {"dateLastUpdated", stamp}, {"peopleGUID_UpdatedBy", S(user("peopleGUID"))}, {"isDeleted", False},
                {"isActive", True}, {"isDortedexGenerated", False}, {"isMasterspecGenerated", False}})
        Return hit.Spec
    End Function

    Private Function LastNumber(id As String) As Integer
        Dim n As Integer
        Integer.TryParse(If(id, "").Split("."c).Last(), n)
        Return n
    End Function

    ''' <summary>Edits, soft-deletes (isDelete true) or reinstates (isDelete false) a clause keynote; a null text is kept.</summary>
    Public Function EditClauseKeynote(guid As String, b As JsonObject, user As JsonObject, stamp As String) As JsonObject
        For Each x In AllClauses()
            For Each k As JsonObject In x.Clause("keynotes").AsArray()
                If Not Same(S(k("keynoteGUID")), guid) Then Continue For
                If Field(b, "keynoteText") IsNot Nothing Then k("keynoteText") = Field(b, "keynoteText")
                If Field(b, "keynoteText2") IsNot Nothing Then k("keynoteText2") = Field(b, "keynoteText2")
                k("isDeleted") = Flag(b, "isDelete")
                k("dateLastUpdated") = stamp
                k("peopleGUID_UpdatedBy") = S(user("peopleGUID"))
                Return x.Spec
            Next
        Next
        Throw New ApiError("Keynote not found")
    End Function

    ''' <summary>Sets the clause's own second line.</summary>
    Public Function EditClause(guid As String, b As JsonObject) As JsonObject
        Dim hit = AllClauses().FirstOrDefault(Function(x) Same(S(x.Clause("clauseGUID")), guid))
        If hit.Spec Is Nothing Then Throw New ApiError("Clause not found")
        hit.Clause("keynoteText2") = If(Field(b, "keynoteText2"), "")
        Return hit.Spec
    End Function

    ''' <summary>Adds a project keynote; its number must be new within the spec.</summary>
    Public Function AddProjectKeynote(b As JsonObject, user As JsonObject, stamp As String) As JsonObject
        Dim spec As JsonObject = Nothing
        If Not Specs.TryGetValue(If(Field(b, "specGUID"), ""), spec) Then Throw New ApiError("Specification not found")
        Dim id = CheckNumber(spec, Field(b, "keynoteID_Custom"), Nothing)
        Dim guid = Field(b, "keynoteGUID")
        If String.IsNullOrEmpty(guid) Then guid = System.Guid.NewGuid().ToString()
        spec("keynotes_Custom").AsArray().Add(New JsonObject From {{"keynoteGUID_Custom", guid}, {"keynoteID_Custom", id},
                {"keynoteText_Custom", If(Field(b, "keynoteText"), "")}, {"keynoteText2_Custom", If(Field(b, "keynoteText2"), "")},
                {"dateLastUpdated_Custom", stamp}, {"peopleGUID_UpdatedBy_Custom", S(user("peopleGUID"))},
                {"isDeleted_Custom", False}, {"isActive_Custom", True}})
        Return spec
    End Function

    ''' <summary>Renumbers, edits, soft-deletes or reinstates a project keynote.</summary>
    Public Function EditProjectKeynote(guid As String, b As JsonObject, user As JsonObject, stamp As String) As JsonObject
        For Each spec In Specs.Values
            For Each k As JsonObject In spec("keynotes_Custom").AsArray()
                If Not Same(S(k("keynoteGUID_Custom")), guid) Then Continue For
                If Not String.IsNullOrWhiteSpace(Field(b, "keynoteID_Custom")) Then k("keynoteID_Custom") = CheckNumber(spec, Field(b, "keynoteID_Custom"), k)
                If Field(b, "keynoteText") IsNot Nothing Then k("keynoteText_Custom") = Field(b, "keynoteText")
                If Field(b, "keynoteText2") IsNot Nothing Then k("keynoteText2_Custom") = Field(b, "keynoteText2")
                k("isDeleted_Custom") = Flag(b, "isDelete")
                k("dateLastUpdated_Custom") = stamp
                k("peopleGUID_UpdatedBy_Custom") = S(user("peopleGUID"))
                Return spec
            Next
        Next
        Throw New ApiError("Keynote not found")
    End Function

    Private Function CheckNumber(spec As JsonObject, id As String, self As JsonObject) As String
        id = If(id, "").Trim()
        If id = "" Then Throw New ApiError("Keynote number required")
        If spec("keynotes_Custom").AsArray().Any(Function(k) k IsNot self AndAlso Same(S(k("keynoteID_Custom")), id)) Then Throw New ApiError("Number already in use")
        Return id
    End Function

    ''' <summary>A request field by name, case-insensitive; JSON text for non-string values.</summary>
    Public Function Field(b As JsonObject, name As String) As String
        Dim v = b.FirstOrDefault(Function(p) Same(p.Key, name)).Value
        If v Is Nothing Then Return Nothing
        Return If(v.GetValueKind() = Text.Json.JsonValueKind.String, v.GetValue(Of String)(), v.ToJsonString())
    End Function

    Public Function Flag(b As JsonObject, name As String) As Boolean
        Dim v = Field(b, name)
        Return Same(v, "true") OrElse v = "1"
    End Function
End Module
