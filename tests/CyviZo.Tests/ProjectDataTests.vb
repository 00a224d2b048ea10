Imports CyviZo
Imports Xunit

''' <summary>Where the project's spec identity is stored: on ProjectInformation.</summary>
Public Class ProjectDataTests
    Inherits HostedTest

    ''' <summary>
    ''' The identity is an extensible-storage entity on ProjectInformation under a fixed schema
    ''' GUID. A write made outside a transaction leaves nothing to read back, while a write inside
    ''' one returns all four fields.
    ''' </summary>
    <Fact>
    Public Sub SpecIdentity_ReadsBackWhatWasWritten_OnlyWhenWrittenInATransaction()
        Dim schema = SharedCode.createPDataSchema()
        Assert.Equal(New Guid("2ba14d68-2d0b-44ee-b956-1fb29ac696d4"), schema.GUID)
        Dim doc = App.OpenDocument("Identity")
        Assert.Null(SharedCode.readPGUIDData(doc))

        SharedCode.writePGUIDData("spec-1", doc.ProjectInformation, "Hillside House", "practice-1", "Harbour Studio")
        Assert.Null(SharedCode.readPGUIDData(doc))

        InTransaction(doc, Sub() SharedCode.writePGUIDData("spec-1", doc.ProjectInformation, "Hillside House", "practice-1", "Harbour Studio"))
        Dim p = SharedCode.readPGUIDData(doc)
        Assert.Equal({"spec-1", "Hillside House", "practice-1", "Harbour Studio"}, {p.ProjectGUID, p.ProjectName, p.CompanyGUID, p.CompanyName})
    End Sub
End Class
