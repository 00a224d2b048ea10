Imports Autodesk.Revit.DB
Imports CyviZo
Imports Xunit

''' <summary>Reconcile brings linked elements in line with the current spec.</summary>
Public Class ReconcileTests
    Inherits HostedTest

    ''' <summary>
    ''' Each element holds one value in three keynote parameters and has a clause link.
    ''' reconcileElements looks up the link's clause GUID in kn_NextGenDoc and rewrites the three
    ''' parameters together with the link.
    ''' </summary>
    <Fact>
    Public Sub Reconcile_Renumbers_MarksRemovedAndDuplicateWS_KeepsOrphaned()
        Dim doc = SpecProject("Reconcile")
        Dim keynoteParams = {BuiltInParameter.ALL_MODEL_KEYNOTE, BuiltInParameter.SPECIFICATION_ID_ELEM_TYPE, BuiltInParameter.SPECIFICATION_ID_ELEM_INST}
        Dim make = Function(name As String, value As String, clause As String) As ElementType
                       Dim el = Keyed(doc, New ElementType(name), value, keynoteParams)
                       ' An Orphaned element gets a link value that differs from its parameters,
                       ' so the test can see that the link is left as it was.
                       Link(el, "ws", clause, If(value = "Orphaned", "3411 1.1", value))
                       Return el
                   End Function
        Dim orphaned = make("orphaned", "Orphaned", "gone")
        Dim renumbered = make("renumbered", "4611 2.1", "c3")
        Dim gone = make("gone", "9999 1.1", "gone")
        Dim withdrawn = make("withdrawn", "3411 3.2", "c2")
        Dim duplicate = make("duplicate", "3411 9.1", "c4")
        Dim dotted = make("dotted", "4611 3.5.", "c5")
        ' An extra record c5, whose number ends in a dot, shows that the trailing dot survives
        ' when 4611 3.5. is renumbered to 4611 3.6.
        SharedCode.kn_NextGenDoc.Add(New cl_kn_NextGenDoc With {.KeynoteNo = "4611 3.6.", .KeynoteText = "Battens", .KeynoteParant = "4611", .KeynoteGUID = "c5"})

        SharedCode.reconcileElements(doc)

        Dim values = Function(el As Element) String.Join(",", keynoteParams.Select(Function(b) Param(el, b)))
        ' c3 is now 4611 3.1 in the spec, so the stale 4611 2.1 is replaced and the link takes the
        ' section number, the new value and the clause title. A GUID missing from the spec (gone)
        ' or under a soft-deleted clause (c2) becomes Removed. Clause c4, under the repeated
        ' section 3411, becomes Duplicate WS.
        Assert.Equal("4611 3.1,4611 3.1,4611 3.1", values(renumbered))
        Assert.Equal("4611|c3|4611 3.1|Plasterboard", LinkOf(renumbered))
        Assert.Equal("4611 3.6.,4611 3.6.,4611 3.6.", values(dotted))
        Assert.Equal("4611|c5|4611 3.6.|Battens", LinkOf(dotted))
        Assert.Equal("Removed,Removed,Removed", values(gone))
        Assert.Equal("ws|gone|Removed|", LinkOf(gone))
        Assert.Equal("Removed,Removed,Removed", values(withdrawn))
        Assert.Equal("Duplicate WS,Duplicate WS,Duplicate WS", values(duplicate))
        Assert.Equal("Orphaned,Orphaned,Orphaned", values(orphaned))
        Assert.Equal("ws|gone|3411 1.1|text", LinkOf(orphaned))
    End Sub

    ''' <summary>The element scan reconcile's audit rests on; a type without a category is passed over.</summary>
    <Fact>
    Public Sub ExistingElements_LinkedListed_UnlinkedKeynotedGathered_UncategorisedSkipped()
        Dim doc = SpecProject("Scan")
        Dim linked = Keyed(doc, New ElementType("linked"), "4611 3.1", BuiltInParameter.ALL_MODEL_KEYNOTE)
        Link(linked, "4611", "c3", "4611 3.1")
        Keyed(doc, New ElementType("unlinked"), "X 1", BuiltInParameter.ALL_MODEL_KEYNOTE)
        doc.AddElement(New ElementType("uncategorised")).AddParameter("Keynote", "X 2", BuiltInParameter.ALL_MODEL_KEYNOTE)

        ' Only linked elements are returned, keyed by clause GUID. Keynoted elements without a
        ' link go to UnrelatedKNElements, and the type with no category is in neither list.
        Dim found = SharedCode.getExistingMKRevitElements()

        Assert.Equal({"linked|c3"}, found.Select(Function(e) e.ElementName & "|" & e.KeynoteClauseGUID))
        Assert.Equal({"unlinked|X 1"}, SharedCode.UnrelatedKNElements.Select(Function(e) e.ElementName & "|" & e.KeynoteNo))
    End Sub
End Class
