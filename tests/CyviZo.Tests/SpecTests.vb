Imports System.IO
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExternalService
Imports CyviZo
Imports Newtonsoft.Json
Imports Xunit

''' <summary>The spec in memory, Revit's keynote table served from it and the audit of elements
''' whose keynote is not in that table.</summary>
Public Class SpecTests
    Inherits HostedTest

    <Fact>
    Public Sub CachedSpec_FillsKnNextGenDoc_WithParents_Deleted_AndDuplicateWS()
        ' The spec goes through the cache file <SpecGuid>.json and readFromCache before loading,
        ' so the cache path and the loader are tested together.
        File.WriteAllText(CacheDir() & SpecGuid & ".json", SpecJson)
        Dim cached = SharedCode.readFromCache(SpecGuid & ".json")
        SharedCode.LoadKnNextGenDoc(JsonConvert.DeserializeObject(Of NS_SpecData.SpecDataRoot)(cached))

        ' show joins number, parent, status and deleted flag. Sections have the parent Root,
        ' clauses have their section number, and keynotes have their clause number.
        Dim rec = Function(guid As String) SharedCode.kn_NextGenDoc.Single(Function(r) r.KeynoteGUID = guid)
        Dim show = Function(guid As String) String.Join("|", rec(guid).KeynoteNo, rec(guid).KeynoteParant, rec(guid).KeynoteStatus, rec(guid).KeynoteDeleted)
        Assert.Equal("3411|Root||False", show("w1"))
        Assert.Equal("3411 3.1|3411||False", show("c1"))
        Assert.Equal("3411_3.1.1|3411 3.1||False", show("k1"))
        ' k2 is deleted itself, while k3 counts as deleted because its clause c2 is soft-deleted.
        ' The second 3411 section, w3, and its clause c4 get the status DuplicateWS, and the
        ' custom keynote p1 sits under Root.
        Assert.Equal("3411_3.1.2|3411 3.1||True", show("k2"))
        Assert.Equal("3411_3.2.1|3411 3.2||True", show("k3"))
        Assert.Equal("3411|Root|DuplicateWS|False", show("w3"))
        Assert.Equal("3411 9.1|3411|DuplicateWS|False", show("c4"))
        Assert.Equal("A1|Root||False", show("p1"))
        Assert.Equal("Slab 100mm", rec("k1").KeynoteText)
        ' A cache file that does not exist gives Nothing.
        Assert.Null(SharedCode.readFromCache("no-such-spec.json"))
    End Sub

    <Fact>
    Public Sub KeynoteTable_LoadsTheSpecThroughTheRegisteredServer()
        Dim doc = SpecProject("Table")
        ' The server is browsed the way the keynote dialog does it, and Single() requires it to
        ' offer exactly one resource.
        Assert.Equal(ExternalResourceLoadStatus.Success, LoadKeynoteTable(doc))

        Dim table = KeynoteTable.GetKeynoteTable(doc)
        Assert.StartsWith("MasterKey ver 4://", table.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable).InSessionPath)
        Dim entries = table.GetKeyBasedTreeEntries().Select(Function(e) e.Key & "<" & e.ParentKey).ToList()
        ' Deleted k2, withdrawn c2 with k3, and the duplicate section w3 with c4 are left out of
        ' the table. Root entries have an empty parent key, and entries keep spec order.
        Assert.Equal({"3411<", "3411 3.1<3411", "3411_3.1.1<3411 3.1", "4611<", "4611 3.1<4611", "A1<"}, entries)

        ' A reference whose key is not "1" names the same table.
        Dim other As New ExternalResourceReference(ServerId, New Dictionary(Of String, String) From {{"DBKey", "A"}}, "", "")
        Dim status As ExternalResourceLoadStatus
        InTransaction(doc, Sub() status = table.LoadFrom(other, New KeyBasedTreeEntriesLoadResults()))
        Assert.Equal(ExternalResourceLoadStatus.Success, status)
        ' Loading a second time replaces the entries instead of adding to them, so the count
        ' matches the first load.
        Assert.Equal(entries.Count, table.GetKeyBasedTreeEntries().Count())
    End Sub

    <Fact>
    Public Sub Audit_ListsElementsWhoseKeynoteIsNotInTheTable_WithTheirOwner()
        ' The project is workshared so that each element has a checkout owner, and an element with
        ' no owner set shows the session user name Tester.
        Dim doc = SpecProject("Audit", workshared:=True)
        LoadKeynoteTable(doc)
        Keyed(doc, New ElementType("In table"), "3411_3.1.1", BuiltInParameter.KEYNOTE_PARAM)
        Keyed(doc, New ElementType("No keynote"), "", BuiltInParameter.KEYNOTE_PARAM)
        Keyed(doc, New ElementType("Mine"), "X 1", BuiltInParameter.KEYNOTE_PARAM)
        Dim door = Keyed(doc, New FamilySymbol("900", New Family("Door"), New Category(BuiltInCategory.OST_Doors, "Doors")), "3411_3.1.2", BuiltInParameter.KEYNOTE_PARAM)
        door.CheckoutOwner = "Bob"

        Dim audit As New VM_Audit()

        ' The listed elements are those whose keynote is set but missing from the loaded table. An
        ' empty value is skipped, as is a key that is in the table, while a deleted key such as
        ' 3411_3.1.2 is listed.
        Dim rows = audit.ElementAssignments.Select(Function(r) r.ElementName & "|" & r.ExistingKeynote & "|" & r.Owner).ToList()
        Assert.Equal({"Mine|X 1|Tester", "Door - 900|3411_3.1.2|Bob"}, rows)
        ' The reassignment choices start with two fixed actions, followed by the table's top-level
        ' keys.
        Assert.Equal({"REMOVE KEYNOTE", "LEAVE UNASSIGNED", "3411", "4611", "A1"}, audit.NodeInfo_AuditKeyNotes.Select(Function(n) n.KeyNoteNo))
    End Sub
End Class
