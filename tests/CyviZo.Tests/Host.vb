Imports System.IO
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.DB.ExternalService
Imports Autodesk.Revit.UI
Imports CyviZo
Imports Newtonsoft.Json
Imports Xunit

' Updaters, schemas, servers and SharedCode state are process-wide, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The Revit session all tests share: the add-in starts once (ExtApp.OnStartup) with its home
''' folders in a temporary directory. SharedUIApplication and the schemas are then set as
''' ExtApp.appIni sets them; appIni itself also builds the palette, which needs WPF.
''' </summary>
Public Module Host
    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "cyvizo-tests-" & Guid.NewGuid().ToString("N"))
    Public App As Application
    Public UiApp As UIControlledApplication
    Public Started As Result
    ''' <summary>The keynote server registered under ServerId right after OnStartup.</summary>
    Public ServerAtStart As IExternalServer
    Public Const ApiServerText As String = "http://localhost:5099"
    Public Const SpecGuid As String = "5bec0000-0000-4000-8000-00000000test"
    Public ReadOnly ServerId As New Guid("c0de18ec-d48b-4db5-9403-c3362db09fe9")

    ''' <summary>One work section repeated (3411), a deleted keynote, a soft-deleted clause and a
    ''' project keynote.</summary>
    Public ReadOnly SpecJson As String = "{""state"":1,""data"":{""specData"":{""specification"":{""specGUID"":""" & SpecGuid & """,""workSections"":[
 {""workSectionGUID"":""w1"",""workSectionCBINumber"":""3411"",""workSectionTitle"":""Concrete"",""clauses"":[
  {""clauseGUID"":""c1"",""clauseNumber"":""3411 3.1"",""clauseTitle"":""Slabs"",""keynotes"":[
   {""keynoteGUID"":""k1"",""keynoteID_Dortedex"":""3411_3.1.1"",""keynoteText"":""Slab 100mm""},
   {""keynoteGUID"":""k2"",""keynoteID_Dortedex"":""3411_3.1.2"",""keynoteText"":""Old slab"",""isDeleted"":true}]},
  {""clauseGUID"":""c2"",""clauseNumber"":""3411 3.2"",""clauseTitle"":""Withdrawn"",""isSoftDeleted"":""true"",""keynotes"":[
   {""keynoteGUID"":""k3"",""keynoteID_Dortedex"":""3411_3.2.1"",""keynoteText"":""Under withdrawn""}]}]},
 {""workSectionGUID"":""w2"",""workSectionCBINumber"":""4611"",""workSectionTitle"":""Linings"",""clauses"":[
  {""clauseGUID"":""c3"",""clauseNumber"":""4611 3.1"",""clauseTitle"":""Plasterboard""}]},
 {""workSectionGUID"":""w3"",""workSectionCBINumber"":""3411"",""workSectionTitle"":""Concrete again"",""clauses"":[
  {""clauseGUID"":""c4"",""clauseNumber"":""3411 9.1"",""clauseTitle"":""Copied""}]}]},
 ""keynotes_Custom"":[{""keynoteGUID_Custom"":""p1"",""keynoteID_Custom"":""A1"",""keynoteText_Custom"":""Driveway""}]}}}"

    ''' <summary>Called by every test class; the first call starts the add-in.</summary>
    Public Sub Start()
        If App IsNot Nothing Then Return
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) Directory.Delete(Home, True)
        For Each v In {"XDG_DATA_HOME", "XDG_CONFIG_HOME"}
            Dim dir = Path.Combine(Home, v)
            Directory.CreateDirectory(dir)
            Environment.SetEnvironmentVariable(v, dir)
        Next
        Directory.CreateDirectory(CacheDir)
        ' For start-up to find: an address file, and journals from eight and from seven days ago.
        Directory.CreateDirectory(Path.GetDirectoryName(ApiServerFile()))
        File.WriteAllText(ApiServerFile(), ApiServerText)
        Directory.CreateDirectory(JournalDir())
        For Each daysAgo In {8, 7}
            File.WriteAllText(OldJournal(daysAgo), "")
        Next
        App = New Application("Tester")
        UiApp = New UIControlledApplication(App)
        Started = New ExtApp().OnStartup(UiApp)
        ServerAtStart = ExternalServiceRegistry.GetService(ExternalServices.BuiltInExternalServices.ExternalResourceService).GetServer(ServerId)
        SharedCode.SharedUIApplication = New UIApplication(App)
        SharedCode.createPDataSchema()
        SharedCode.createDataSchema()
    End Sub

    ''' <summary>The cache folder as the add-in spells it.</summary>
    Public Function CacheDir() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Dortedex\MK3\Cache\"
    End Function

    ''' <summary>APIServer.txt as the add-in spells it.</summary>
    Public Function ApiServerFile() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\MasterKey\APIServer.txt"
    End Function

    ''' <summary>The folder start-up clears old journals from, as the add-in spells it.</summary>
    Public Function JournalDir() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MasterKey\Journals"
    End Function

    Public Function OldJournal(daysAgo As Integer) As String
        Return Path.Combine(JournalDir(), "Journal_" & (DateTime.Today.DayOfYear - daysAgo) & ".txt")
    End Function

    Public Sub InTransaction(doc As Document, work As Action)
        Using t As New Transaction(doc, "Test")
            t.Start()
            work()
            t.Commit()
        End Using
    End Sub

    ''' <summary>A new active project linked to the spec, with kn_NextGenDoc filled from it.</summary>
    Public Function SpecProject(title As String, Optional workshared As Boolean = False) As Document
        Dim doc = App.OpenDocument(title, False, workshared)
        InTransaction(doc, Sub() SharedCode.writePGUIDData(SpecGuid, doc.ProjectInformation, title, "pr1", "Practice"))
        SharedCode.LoadKnNextGenDoc(JsonConvert.DeserializeObject(Of NS_SpecData.SpecDataRoot)(SpecJson))
        Return doc
    End Function

    ''' <summary>Browses the registered keynote server as Revit's dialog does and loads its offer.</summary>
    Public Function LoadKeynoteTable(doc As Document) As ExternalResourceLoadStatus
        Dim server = CType(ExternalServiceRegistry.GetService(ExternalServices.BuiltInExternalServices.ExternalResourceService).GetServer(ServerId), IExternalResourceServer)
        Dim browse As New ExternalResourceBrowserData(doc, ServerId, "/", New ExternalResourceMatchOptions(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable))
        server.SetupBrowserData(browse)
        Dim status As ExternalResourceLoadStatus
        InTransaction(doc, Sub() status = KeynoteTable.GetKeynoteTable(doc).LoadFrom(browse.GetResources().Single(), New KeyBasedTreeEntriesLoadResults()))
        Return status
    End Function

    ''' <summary>An element type (or tag) in the document with these built-in parameters, all holding value.</summary>
    Public Function Keyed(Of T As Element)(doc As Document, el As T, value As String, ParamArray builtIns As BuiltInParameter()) As T
        el.Category = If(el.Category, New Category(BuiltInCategory.OST_Walls, "Walls"))
        For Each b In builtIns
            el.AddParameter(If(b = BuiltInParameter.ALL_MODEL_KEYNOTE, "Keynote", b.ToString()), value, b)
        Next
        Return doc.AddElement(el)
    End Function

    Public Sub Link(el As Element, wsGuid As String, clauseGuid As String, keyValue As String)
        InTransaction(el.Document, Sub() SharedCode.writeElementGUIDData(wsGuid, clauseGuid, el, keyValue, "text"))
    End Sub

    ''' <summary>The element's clause link as "WS|clause|value|text", or Nothing.</summary>
    Public Function LinkOf(el As Element) As String
        Dim linkSchema = Schema.Lookup(New Guid("985ab044-84d9-4a41-9fba-6da7025c8e4e"))
        Dim link = el.GetEntity(linkSchema)
        If Not link.IsValid() Then Return Nothing
        Return String.Join("|", {"WS_GUID", "Cluase_GUID", "Cluase_KeyValue", "Cluase_KeyText"}.Select(Function(f) link.Get(Of String)(linkSchema.GetField(f))))
    End Function

    Public Function Param(el As Element, b As BuiltInParameter) As String
        Return el.Parameter(b).AsString()
    End Function
End Module

''' <summary>Base of every test class: starts the shared session.</summary>
Public MustInherit Class HostedTest
    Protected Sub New()
        Host.Start()
    End Sub
End Class
