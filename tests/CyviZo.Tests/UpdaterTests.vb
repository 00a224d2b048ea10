Imports Autodesk.Revit.DB
Imports CyviZo
Imports Xunit

''' <summary>The parameter updater OnStartup registers records each keynoted element's clause link.</summary>
Public Class UpdaterTests
    Inherits HostedTest

    <Fact>
    Public Sub KeynotedElementModified_RecordsItsClause_OrCustom_NotWhileManRefresh()
        Dim doc = SpecProject("Modified")
        Dim elements = {"4611 3.1", "9999 1.1", "4611 3.1"}.Select(Function(v) Keyed(doc, New ElementType("type " & v), v, BuiltInParameter.KEYNOTE_PARAM, BuiltInParameter.SPECIFICATION_ID_ELEM_INST)).ToList()

        SharedCode.ManRefresh = False
        ' RunUpdaters fires the parameter updater for the listed ids. A value found in the spec
        ' links to its clause, a value not found is linked as custom with empty fields, and the
        ' element changed while ManRefresh is True gets no link.
        UpdaterRegistry.RunUpdaters(New UpdaterData(doc, Nothing, {elements(0).Id, elements(1).Id}))
        SharedCode.ManRefresh = True
        UpdaterRegistry.RunUpdaters(New UpdaterData(doc, Nothing, {elements(2).Id}))
        SharedCode.ManRefresh = False

        Assert.Equal("4611|c3|4611 3.1|Plasterboard", LinkOf(elements(0)))
        Assert.Equal("custom|||", LinkOf(elements(1)))
        Assert.Null(LinkOf(elements(2)))
    End Sub
End Class
