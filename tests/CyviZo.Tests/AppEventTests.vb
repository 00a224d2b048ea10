Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExternalService
Imports Autodesk.Revit.UI
Imports CyviZo
Imports Xunit

''' <summary>The Revit events and the command that OnStartup and the ribbon hook up.</summary>
Public Class AppEventTests
    Inherits HostedTest

    ''' <summary>
    ''' An empty dockable pane provider; the palette test only needs some provider so that the pane
    ''' id can be registered.
    ''' </summary>
    Private Class EmptyPane
        Implements IDockablePaneProvider
        Public Sub SetupDockablePane(data As DockablePaneProviderData) Implements IDockablePaneProvider.SetupDockablePane
        End Sub
    End Class

    ''' <summary>
    ''' A door family with a keynoted type is loaded into three documents; only the project linked
    ''' to the spec shows the imported-keynote dialog, and answering Yes sets the keynote to
    ''' "Orphaned".
    ''' </summary>
    <Fact>
    Public Sub LoadedFamilyKeynotes_BecomeOrphanedOnYes_FamilyDocAndUnlinkedProjectLeftAlone()
        ' LastShown is cleared before the raise so each assertion sees only this load's dialog,
        ' and Yes is queued as the answer; NextResult goes back to None afterwards so the queued
        ' answer cannot reach a later dialog.
        Dim loadInto = Function(doc As Document) As FamilySymbol
                           Dim fam = doc.AddElement(New Family("Door"))
                           Dim sym = doc.AddElement(New FamilySymbol("900", fam))
                           sym.AddParameter("Keynote", "3411 3.1")
                           TaskDialog.LastShown = Nothing
                           TaskDialog.NextResult = TaskDialogResult.Yes
                           App.RaiseFamilyLoadedIntoDocument(doc, fam.Id)
                           TaskDialog.NextResult = TaskDialogResult.None
                           Return sym
                       End Function

        ' A family document (second argument True) and a project without spec data both get no
        ' dialog, and the loaded keynote value stays as it was.
        Dim inFamilyDoc = loadInto(App.OpenDocument("Frame", True))
        Assert.Null(TaskDialog.LastShown)
        Dim inUnlinked = loadInto(App.OpenDocument("Unlinked"))
        Assert.Null(TaskDialog.LastShown)
        Assert.Equal("3411 3.1", inUnlinked.LookupParameter("Keynote").AsString())

        ' The dialog content names the loaded keynote "3411 3.1", and answering Yes rewrites the
        ' value without setting ManRefresh.
        Dim inProject = loadInto(SpecProject("Linked"))
        Assert.Equal("TaskDialog_MK4_Imported_Keynote", TaskDialog.LastShown.Id)
        Assert.Contains("3411 3.1", TaskDialog.LastShown.MainContent)
        Assert.Equal("Orphaned", inProject.LookupParameter("Keynote").AsString())
        Assert.False(SharedCode.ManRefresh)
    End Sub

    <Fact>
    Public Sub RevitDialogs_AreAnswered_KeynoteDataOnlyWhileDropping()
        ' The value returned is what the add-in's handler overrides the dialog with, and 0 means
        ' the dialog is left to the user; the three known ids get fixed answers and any other id
        ' gets 0.
        Assert.Equal(1, UiApp.RaiseDialogBoxShowing("TaskDialog_External_Resource_Missing_Addins"))
        Assert.Equal(1001, UiApp.RaiseDialogBoxShowing("TaskDialog_Update_Resource"))
        Assert.Equal(1002, UiApp.RaiseDialogBoxShowing("TaskDialog_Schema_Conflict"))
        Assert.Equal(0, UiApp.RaiseDialogBoxShowing("TaskDialog_Something_Else"))

        ' The keynote-data dialog is answered with 2 only while isKeynoteBeingDropped is set.
        SharedCode.isKeynoteBeingDropped = False
        Assert.Equal(0, UiApp.RaiseDialogBoxShowing("Dialog_Revit_KeynoteData"))
        SharedCode.isKeynoteBeingDropped = True
        Assert.Equal(2, UiApp.RaiseDialogBoxShowing("Dialog_Revit_KeynoteData"))
        ' The updater marks the drop processed; the next idle ends it.
        SharedCode.ProcessedIdle = True
        ' Once ProcessedIdle is set, a single idle ends the drop, so the same dialog goes
        ' unanswered again.
        UiApp.Idle()
        Assert.Equal(0, UiApp.RaiseDialogBoxShowing("Dialog_Revit_KeynoteData"))
    End Sub

    ''' <summary>In a session of its own so the pane can be registered.</summary>
    <Fact>
    Public Sub ShowCommand_TogglesThePalettePane()
        ' A separate Application and UIApplication are built because the pane has to be registered
        ' before GetDockablePane can find it.
        Dim session As New Application("Tester")
        Dim ui As New UIApplication(session)
        ui.RegisterDockablePane(New DockablePaneId(New Guid("747d174f-331d-4474-aec9-a21e1be1818a")), "Palette", New EmptyPane())
        Dim pane = ui.GetDockablePane(New DockablePaneId(New Guid("747d174f-331d-4474-aec9-a21e1be1818a")))
        Dim data As New ExternalCommandData With {.Application = ui}
        Dim cmd As New ExtCmd_Show()

        ' The first Execute leaves the pane hidden and the second shows it, so each call flips the
        ' pane's state.
        Assert.Equal(Result.Succeeded, cmd.Execute(data, "", New ElementSet()))
        Assert.False(pane.IsShown())
        cmd.Execute(data, "", New ElementSet())
        Assert.True(pane.IsShown())
    End Sub

    ''' <summary>The keynote server leaves while a document opens and comes back after.</summary>
    <Fact>
    Public Sub DocumentOpening_TakesTheKeynoteServerOut_DocumentOpened_PutsItBack()
        Dim doc = SpecProject("Reopen")
        Dim service = ExternalServiceRegistry.GetService(ExternalServices.BuiltInExternalServices.ExternalResourceService)
        Assert.Equal(ExternalResourceLoadStatus.Success, LoadKeynoteTable(doc))
        ' Reload has to run inside a transaction, so the status is passed out through the captured
        ' variable r.
        Dim reload = Function()
                         Dim r As ExternalResourceLoadStatus
                         InTransaction(doc, Sub() r = KeynoteTable.GetKeynoteTable(doc).Reload(New KeyBasedTreeEntriesLoadResults()))
                         Return r
                     End Function

        ' DocumentOpening unregisters the server under ServerId, so reloading the table that was
        ' already loaded fails; DocumentOpened registers it again and the same reload succeeds.
        App.RaiseDocumentOpening(doc.PathName)
        Assert.False(service.IsRegisteredServerId(ServerId))
        Assert.Equal(ExternalResourceLoadStatus.Failure, reload())
        App.RaiseDocumentOpened(doc)
        Assert.True(service.IsRegisteredServerId(ServerId))
        Assert.Equal(ExternalResourceLoadStatus.Success, reload())
    End Sub

    ''' <summary>The add-in's server replaces whatever holds its id, or takes the free id, at the idle after the raise.</summary>
    <Fact>
    Public Sub LoadMKServerEvent_PutsTheAddInsServerBack_AtTheNextIdle()
        ' A fresh ExtKNServer is put under ServerId, so the server held there is not the add-in's
        ' mkServer instance.
        Dim service = ExternalServiceRegistry.GetService(ExternalServices.BuiltInExternalServices.ExternalResourceService)
        service.RemoveServer(ServerId)
        service.AddServer(New ExtKNServer())

        ' Raise only queues the event and its handler runs at the next idle, which is why the
        ' other server is still registered until UiApp.Idle.
        ExternalEvent.Create(New ExtEvent_LoadMKServer()).Raise()
        Assert.NotSame(SharedCode.mkServer, service.GetServer(ServerId))
        UiApp.Idle()
        Assert.Same(SharedCode.mkServer, service.GetServer(ServerId))

        ' With nothing registered under ServerId, the handler adds mkServer instead of replacing a
        ' server.
        service.RemoveServer(ServerId)
        ExternalEvent.Create(New ExtEvent_LoadMKServer()).Raise()
        UiApp.Idle()
        Assert.Same(SharedCode.mkServer, service.GetServer(ServerId))
    End Sub
End Class
