' Stand-in for the keynote web API (/mk3/...) and its SignalR hub (/messagehub) that CyviZo calls: only the endpoints the add-in uses.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json.Nodes
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.SignalR
Imports Microsoft.Extensions.DependencyInjection

''' <summary>The add-in invokes nothing on the hub; the server pushes ReceiveMessage to every connection.</summary>
Public Class MessageHub
    Inherits Hub
End Class

Public Module Program
    Private HubCtx As IHubContext(Of MessageHub)

    ''' <summary>Options: --urls http://127.0.0.1:PORT (only the port is used), --data FOLDER or KEYNOTE_DATA.</summary>
    Public Sub Main(args As String())
        Dim builder = WebApplication.CreateBuilder(args)
        Dim port = 5080
        Dim urls = builder.Configuration("urls")
        If Not String.IsNullOrEmpty(urls) Then port = New Uri(urls.Split(";"c)(0).Replace("://*", "://localhost").Replace("://+", "://localhost")).Port
        builder.WebHost.UseUrls($"http://127.0.0.1:{port}")
        builder.Services.AddSignalR()
        Dim app = builder.Build()
        Dim dataDir = If(builder.Configuration("data"), Environment.GetEnvironmentVariable("KEYNOTE_DATA"))
        If String.IsNullOrEmpty(dataDir) Then dataDir = Path.Combine(AppContext.BaseDirectory, "data")
        Store.Open(Path.GetFullPath(dataDir), Path.Combine(AppContext.BaseDirectory, "Seed"))
        HubCtx = app.Services.GetRequiredService(Of IHubContext(Of MessageHub))()

        app.Use(Function(ctx As HttpContext, nxt As RequestDelegate) HubGate(ctx, nxt))
        app.MapHub(Of MessageHub)("/messagehub")
        app.MapPost("/mk3/accounts", Function(ctx As HttpContext) Login(ctx))
        app.MapGet("/mk3/mk-version/Get-current-mk-version-message", Function(ctx As HttpContext) Version(ctx))
        app.MapGet("/mk3/specs-summary", Function(ctx As HttpContext) Summary(ctx))
        app.MapGet("/mk3/specs-last-updated/{guid}", Function(ctx As HttpContext) LastUpdated(ctx))
        app.MapGet("/mk3/specs-detail/{guid}", Function(ctx As HttpContext) Detail(ctx))
        app.MapPost("/mk3/spec-snapshot", Function(ctx As HttpContext) Snapshot(ctx))
        app.MapGet("/snapshots/{id}/{**rest}", Function(ctx As HttpContext) SnapshotPage(ctx))
        app.MapPost("/mk3/keynote-clause-sub", Function(ctx As HttpContext) Change(ctx, Function(b, u, t) AddClauseKeynote(b, u, t)))
        app.MapPost("/mk3/keynote-project", Function(ctx As HttpContext) Change(ctx, Function(b, u, t) AddProjectKeynote(b, u, t)))
        app.MapPut("/mk3/keynote-clause/{guid}", Function(ctx As HttpContext) Change(ctx, Function(b, u, t) EditClause(RouteGuid(ctx), b)))
        app.MapPut("/mk3/keynote-clause-sub/{guid}", Function(ctx As HttpContext) Change(ctx, Function(b, u, t) EditClauseKeynote(RouteGuid(ctx), b, u, t)))
        app.MapPut("/mk3/keynote-project/{guid}", Function(ctx As HttpContext) Change(ctx, Function(b, u, t) EditProjectKeynote(RouteGuid(ctx), b, u, t)))
        app.Run()
    End Sub

    ''' <summary>Refuses negotiate and connect on the hub unless the sessionKey query names a live session.</summary>
    Private Function HubGate(ctx As HttpContext, nxt As RequestDelegate) As Task
        If ctx.Request.Path.StartsWithSegments("/messagehub") AndAlso UserForKey(ctx.Request.Query("sessionKey").ToString()) Is Nothing Then
            ctx.Response.StatusCode = 401
            Return ctx.Response.WriteAsync("Unknown session key")
        End If
        Return nxt(ctx)
    End Function

    Private Function RouteGuid(ctx As HttpContext) As String
        Return CStr(ctx.Request.RouteValues("guid"))
    End Function

    ''' <summary>The envelope: always HTTP 200, state, message with display, version as text, data.</summary>
    Private Function Reply(ctx As HttpContext, state As Integer, title As String, content As String, data As JsonNode) As Task
        Dim envelope As New JsonObject From {{"state", state},
            {"message", New JsonObject From {{"title", title}, {"desc", content}, {"display", New JsonObject From {{"title", If(state = 1, "", title)}, {"content", content}}}}},
            {"version", "3.0"}, {"data", data}}
        ctx.Response.ContentType = "application/json; charset=utf-8"
        Return ctx.Response.WriteAsync(envelope.ToJsonString())
    End Function

    Private Function Ok(ctx As HttpContext, data As JsonNode) As Task
        Return Reply(ctx, 1, "OK", "", data)
    End Function

    Private Function Expired(ctx As HttpContext, Optional data As JsonNode = Nothing) As Task
        Return Reply(ctx, 0, "Session expired", "Please log in again.", data)
    End Function

    Private Function CurrentUser(ctx As HttpContext) As JsonObject
        Return UserForKey(ctx.Request.Headers("sessionKey").ToString())
    End Function

    Private Async Function Body(ctx As HttpContext) As Task(Of JsonObject)
        Try
            Return JsonNode.Parse(Await New StreamReader(ctx.Request.Body).ReadToEndAsync()).AsObject()
        Catch ex As Exception
            Return New JsonObject
        End Try
    End Function

    Private Function FindSpec(guid As String) As JsonObject
        Dim spec As JsonObject = Nothing
        Specs.TryGetValue(If(guid, ""), spec)
        Return spec
    End Function

    Private Async Function Login(ctx As HttpContext) As Task
        Dim b = Await Body(ctx)
        Dim user = UserByEmail(Field(b, "username"))
        If user Is Nothing OrElse S(user("password")) <> Field(b, "password") Then
            Await Reply(ctx, 0, "Login failed", "Invalid email or password", Nothing)
        Else
            Await Ok(ctx, New JsonObject From {{"sessionkey", NewSession(user)}})
        End If
    End Function

    Private Function Version(ctx As HttpContext) As Task
        If CurrentUser(ctx) Is Nothing Then Return Expired(ctx)
        Return Ok(ctx, New JsonObject From {{"mkVersionMessageHeading", "Up to date"}, {"mkVersionMessage", "You have the current version."},
                                              {"mkVersionMessageLink", ""}, {"mkVersionMessageLinkText", ""}})
    End Function

    Private Function Summary(ctx As HttpContext) As Task
        Dim user = CurrentUser(ctx)
        If user Is Nothing Then Return Expired(ctx)
        Dim rows As New JsonArray
        SyncLock Gate
            For Each spec In Specs.Values.OrderBy(Function(x) S(x("specification")("projectName")))
                Dim sp = spec("specification")
                Dim row As New JsonObject
                For Each key In {"specGUID", "projectName", "projectRef", "specificationName", "isUseKeynoteText2"}
                    row(key) = sp(key).DeepClone()
                Next
                row("specStatus") = S(spec("specStatus"))
                row("dateCreated") = S(spec("dateCreated"))
                row("dateUpdated") = S(sp("dateUpdated"))
                For Each key In {"msSubSpecVersionID", "practiceGUID", "practiceName", "spectype"}
                    row(key) = S(spec(key))
                Next
                rows.Add(row)
            Next
        End SyncLock
        Return Ok(ctx, New JsonObject From {{"peopleGUID_User", S(user("peopleGUID"))}, {"peopleName_User", S(user("peopleName"))},
            {"peopleEmail", S(user("email"))}, {"keynoteDisplayPrefID", user("keynoteDisplayPrefID").DeepClone()},
            {"keynoteDisplayExceptions", If(user("keynoteDisplayExceptions")?.DeepClone(), New JsonArray)}, {"specData", rows}})
    End Function

    Private Function LastUpdated(ctx As HttpContext) As Task
        Dim guid = RouteGuid(ctx)
        Dim data As New JsonObject From {{"specGUID", guid}, {"dateUpdated", "0001-01-01T00:00:00"}}
        If CurrentUser(ctx) Is Nothing Then Return Expired(ctx, data)
        SyncLock Gate
            Dim spec = FindSpec(guid)
            If spec Is Nothing Then Return Reply(ctx, 0, "Specification not found", "No specification has this GUID.", data)
            data("specGUID") = S(spec("specification")("specGUID"))
            data("dateUpdated") = S(spec("specification")("dateUpdated"))
        End SyncLock
        Return Ok(ctx, data)
    End Function

    Private Function Detail(ctx As HttpContext) As Task
        Dim user = CurrentUser(ctx)
        If user Is Nothing Then Return Expired(ctx)
        Dim data As JsonObject
        SyncLock Gate
            Dim spec = FindSpec(RouteGuid(ctx))
            If spec Is Nothing Then Return Reply(ctx, 0, "Specification not found", "No specification has this GUID.", Nothing)
            data = New JsonObject From {{"peopleGUID_User", S(user("peopleGUID"))}, {"peopleName_User", S(user("peopleName"))}, {"specData", SpecData(spec)}}
        End SyncLock
        Return Ok(ctx, data)
    End Function

    ''' <summary>Runs one keynote change under the lock, stamps and saves the spec, answers with the whole spec and tells the hub.</summary>
    Private Async Function Change(ctx As HttpContext, act As Func(Of JsonObject, JsonObject, String, JsonObject)) As Task
        Dim user = CurrentUser(ctx)
        If user Is Nothing Then
            Await Expired(ctx)
            Return
        End If
        Dim b = Await Body(ctx)
        Dim data As JsonObject = Nothing, msg As String = Nothing, err As String = Nothing
        Try
            SyncLock Gate
                Dim stamp = NextStamp()
                Dim spec = act(b, user, stamp)
                Touch(spec, user, stamp)
                data = SpecData(spec)
                msg = New JsonObject From {{"SpecGUID", S(spec("specification")("specGUID"))}, {"Email_UpdatedBy", S(user("email"))},
                                           {"Name_UpdatedBy", S(user("peopleName"))}, {"DateLastUpdated", stamp}}.ToJsonString()
            End SyncLock
        Catch ex As ApiError
            err = ex.Message
        End Try
        If err IsNot Nothing Then
            Await Reply(ctx, 0, "Not saved", err, Nothing)
            Return
        End If
        Await HubCtx.Clients.All.SendAsync("ReceiveMessage", msg)
        Await Ok(ctx, data)
    End Function

    ''' <summary>Freezes the spec (all or the chosen work sections) into snapshots/{id}.json and returns a link to its page.</summary>
    Private Async Function Snapshot(ctx As HttpContext) As Task
        Dim user = CurrentUser(ctx)
        If user Is Nothing Then
            Await Expired(ctx)
            Return
        End If
        Dim b = Await Body(ctx)
        Dim id = Guid.NewGuid().ToString()
        Dim snapshotVersion As Integer
        SyncLock Gate
            Dim spec = FindSpec(Field(b, "specGUID"))
            If spec IsNot Nothing Then
                Dim frozen = SpecData(spec)
                If Not Flag(b, "includeAllWorkSections") Then
                    Dim chosen = If(Field(b, "selectedWorkSections"), "").Split(","c).Select(Function(x) x.Trim().ToLowerInvariant()).ToList()
                    Dim workSections = frozen("specification")("workSections").AsArray()
                    For Each ws In workSections.Where(Function(w) Not chosen.Contains(S(w("workSectionGUID")).ToLowerInvariant())).ToList()
                        workSections.Remove(ws)
                    Next
                End If
                snapshotVersion = Directory.GetFiles(FileIn("snapshots"), "*.json").Count(Function(f) Same(S(JsonNode.Parse(File.ReadAllText(f))("specGUID")), Field(b, "specGUID"))) + 1
                Save(FileIn(Path.Combine("snapshots", id & ".json")), New JsonObject From {{"specSnapshotID", id}, {"specVersionID", snapshotVersion},
                    {"specGUID", S(frozen("specification")("specGUID"))}, {"created", Iso(Date.UtcNow)}, {"createdBy", S(user("email"))},
                    {"options", b}, {"specData", frozen}})
            End If
        End SyncLock
        If snapshotVersion = 0 Then
            Await Reply(ctx, 0, "Specification not found", "No specification has this GUID.", Nothing)
        Else
            Await Ok(ctx, New JsonObject From {{"specVersionID", snapshotVersion}, {"specSnapshotID", id},
                                               {"linkURL", $"{ctx.Request.Scheme}://{ctx.Request.Host}/snapshots/{id}"}})
        End If
    End Function

    ''' <summary>HTML of a frozen spec; the clause or keynote whose GUID or number equals the rest of the path is marked and scrolled to.</summary>
    Private Function SnapshotPage(ctx As HttpContext) As Task
        Dim id = CStr(ctx.Request.RouteValues("id"))
        Dim rest = If(CStr(ctx.Request.RouteValues("rest")), "")
        Dim f = FileIn(Path.Combine("snapshots", Path.GetFileName(id) & ".json"))
        ctx.Response.ContentType = "text/html; charset=utf-8"
        If Not Guid.TryParse(id, Nothing) OrElse Not File.Exists(f) Then
            ctx.Response.StatusCode = 404
            Return ctx.Response.WriteAsync("<!DOCTYPE html><html><body><h1>Snapshot not found</h1></body></html>")
        End If
        Dim snap = JsonNode.Parse(File.ReadAllText(f))
        Dim sp = snap("specData")("specification")
        Dim page As New StringBuilder
        Dim Encode = Function(n As JsonNode) WebUtility.HtmlEncode(S(n))
        Dim HitClass = Function(a As String, n As String) If(rest <> "" AndAlso {a, n}.Any(Function(k) Same(k, rest) OrElse Same(If(k, "").Replace(" ", "_"), rest)), " class=""hit""", "")
        page.Append($"<!DOCTYPE html><html><head><meta charset=""utf-8""><title>{Encode(sp("projectName"))} - {Encode(sp("specificationName"))}</title>")
        page.Append("<style>body{font-family:sans-serif;margin:2em}.hit{background:#ffe680}small{color:#666}</style></head><body>")
        page.Append($"<h1>{Encode(sp("projectName"))} - {Encode(sp("specificationName"))}</h1><p><small>Snapshot {Encode(snap("specVersionID"))}, {Encode(snap("created"))}</small></p>")
        For Each ws In sp("workSections").AsArray()
            page.Append($"<h2 id=""{Encode(ws("workSectionGUID"))}""{HitClass(S(ws("workSectionGUID")), S(ws("workSectionCBINumber")))}>{Encode(ws("workSectionCBINumber"))} {Encode(ws("workSectionTitle"))}</h2>")
            For Each cl In ws("clauses").AsArray().Where(Function(c) Not Same(S(c("isSoftDeleted")), "true"))
                page.Append($"<h3 id=""{Encode(cl("clauseGUID"))}""{HitClass(S(cl("clauseGUID")), S(cl("clauseNumber")))}>{Encode(cl("clauseNumber"))} {Encode(cl("clauseTitle"))}</h3><ul>")
                For Each k In cl("keynotes").AsArray().Where(Function(x) Not x("isDeleted").GetValue(Of Boolean)())
                    page.Append($"<li id=""{Encode(k("keynoteGUID"))}""{HitClass(S(k("keynoteGUID")), S(k("keynoteID_Dortedex")))}><b>{Encode(k("keynoteID_Dortedex"))}</b> {Encode(k("keynoteText"))} <small>{Encode(k("keynoteText2"))}</small></li>")
                Next
                page.Append("</ul>")
            Next
        Next
        page.Append("<h2>Project Keynotes</h2><ul>")
        For Each k In snap("specData")("keynotes_Custom").AsArray().Where(Function(x) Not x("isDeleted_Custom").GetValue(Of Boolean)())
            page.Append($"<li id=""{Encode(k("keynoteGUID_Custom"))}""{HitClass(S(k("keynoteGUID_Custom")), S(k("keynoteID_Custom")))}><b>{Encode(k("keynoteID_Custom"))}</b> {Encode(k("keynoteText_Custom"))} <small>{Encode(k("keynoteText2_Custom"))}</small></li>")
        Next
        page.Append("</ul><script>var e=document.querySelector('.hit');if(e)e.scrollIntoView();</script></body></html>")
        Return ctx.Response.WriteAsync(page.ToString())
    End Function
End Module
