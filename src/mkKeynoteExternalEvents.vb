' Revit external event handlers whose Execute runs on Revit's API thread when the matching
' ExternalEvent is raised. ExtEvent_Audit opens an audit dialog on the active document.
' ExtEvent_ChangeSpec fetches a specification over HTTP and caches it. It then stores the spec
' GUID in Project Information, regenerates the shared view model's spec source and reloads the
' keynote table. It also rewrites the keynote parameters of the current user's tagged elements and
' reconciles elements. ExtEvent_LoadMKServer re-registers SharedCode.mkServer with Revit's
' external resource service. The handlers share state only through SharedCode and
' SharedCode.SharedVM, toggling ManRefresh around groups of document changes.
Imports System.Windows

Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Threading
Imports System.Net.Http
Imports System.Net.Http.Json
Imports CyviZo.NS_SpecData

Public Class ExtEvent_Audit
    Implements IExternalEventHandler

    Public _data As String
    Private _isCompleted As Boolean
    Public Property Test As String = ""

    ''' <summary>
    ''' Opens the audit form modally on the active document, so Execute returns only when the form
    ''' closes.
    ''' </summary>
    Public Sub Execute(ByVal app As Autodesk.Revit.UI.UIApplication) Implements Autodesk.Revit.UI.IExternalEventHandler.Execute
        Dim frm As New Frm_Audit(app.ActiveUIDocument.Document)
        frm.ShowDialog()
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName

    End Function
End Class
''' <summary>
''' Switches the project to SharedVM.SelectedSpecGUID and refreshes everything that depends on the
''' spec, reporting progress through SharedVM.Status and PBarVisibility.
''' </summary>
Public Class ExtEvent_ChangeSpec
    Implements IExternalEventHandler

    Public _data As String
    ''' <summary>
    ''' Cleared by SetData and set only at the very end of Execute, so it stays False when the HTTP
    ''' request fails and Execute exits early.
    ''' </summary>
    Private _isCompleted As Boolean
    Public Property Test As String = ""
    Public Sub Execute(ByVal app As Autodesk.Revit.UI.UIApplication) Implements Autodesk.Revit.UI.IExternalEventHandler.Execute
        SharedCode.SharedVM.Status = "Changing Spec... "
        SharedCode.SharedVM.PBarVisibility = Visibility.Visible
        Dim updatedSpecData As SpecDataRoot = Nothing

        Using httpClient As HttpClient = New HttpClient()
            ' Each request authenticates with the current session token sent as a "sessionKey"
            ' header.
            httpClient.DefaultRequestHeaders.Add("sessionKey", SharedCode.SharedVM.Mk_Credentials.SessionToken)
            ' Result blocks Revit's thread until the response arrives. A failed request is shown,
            ' the progress bar hidden and Execute left before the project is touched.
            Try
                updatedSpecData = httpClient.GetFromJsonAsync(Of SpecDataRoot)(SharedCode.mkAPIAddress & "/mk3/specs-detail/" & SharedCode.SharedVM.SelectedSpecGUID & "?versionKey=" & SharedCode.SharedVM.Mk_Credentials.VersionKey, CancellationToken.None).Result
                SharedCode.exportToCache(updatedSpecData)
            Catch ex As Exception
                SharedCode.SharedVM.PBarVisibility = Visibility.Hidden
                MsgBox(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString, MsgBoxStyle.ApplicationModal)
                Exit Sub
            End Try
        End Using
        ' ManRefresh is set to True before each block of document changes and cleared after the
        ' last two blocks, so SharedCode can tell that these changes come from this handler.
        SharedCode.ManRefresh = True

        SharedCode.SharedVM.UseCache = True
        SharedCode.SpecGUIDHasChanged = True

        ' The spec GUID written to the project is the one in the server response, together with
        ' the project and company details from SelectedProjectInfo.
        setSpecGUIDtoProject(app.ActiveUIDocument.Document, updatedSpecData.data.specData.specification.specGUID, SharedCode.SharedVM.SelectedProjectInfo.ProjectName, SharedCode.SharedVM.SelectedProjectInfo.CompanyGUID, SharedCode.SharedVM.SelectedProjectInfo.CompanyName)

        ' Wait blocks here until the async regeneration finishes, so the keynote reload below runs
        ' only after it.
        SharedCode.SharedVM.GenerateSpecDetailSource().Wait()

        SharedCode.SharedVM.PBarVisibility = Visibility.Visible

        SharedCode.ManRefresh = True
        changeResource(app.ActiveUIDocument.Document)

        SharedCode.RevitMKElements.Clear()
        ' The element list is rebuilt from the document, keeping elements that carry the
        ' extensible storage schema with this GUID.
        SharedCode.RevitMKElements = SharedCode.GetElementsWithSchema(app.ActiveUIDocument.Document, New Guid("985ab044-84d9-4a41-9fba-6da7025c8e4e"))

        SharedCode.ManRefresh = True
        ' A single Transaction object is passed to orphanElements, which starts and commits it
        ' once per element. Each element therefore becomes its own committed change.
        Using t As New Transaction(app.ActiveUIDocument.Document, "Orphan Elements")

            For Each mkElement As cl_ExistingRevitElements In SharedCode.RevitMKElements
                ' Only elements whose recorded owner equals the current Revit user name are
                ' rewritten; other users' elements are left as they are.
                If mkElement.OwnerName = app.ActiveUIDocument.Document.Application.Username Then
                    orphanElements(mkElement, t, app.ActiveUIDocument.Document)
                End If
            Next
        End Using
        SharedCode.ManRefresh = False

        SharedCode.ManRefresh = True
        SharedCode.reconcileElements(app.ActiveUIDocument.Document)
        SharedCode.ManRefresh = False

        SharedCode.SharedVM.UseCache = True
        SharedCode.SpecGUIDHasChanged = True
        ' Selects the third tab (index 2), hides the progress bar and marks the run complete for
        ' IsCompleted.
        SharedCode.SharedVM.SelectedTabIndex = 2
        SharedCode.SharedVM.PBarVisibility = Visibility.Hidden
        _isCompleted = True
    End Sub
    ''' <summary>
    ''' Writes one keynote number into the element's model keynote, keynote and Uniformat code
    ''' parameters. The number comes from the kn_NextGenDoc entry whose KeynoteGUID matches the
    ''' element's clause GUID; otherwise "Orphaned" is written.
    ''' </summary>
    Private Sub orphanElements(ByVal mkElement As cl_ExistingRevitElements, t As Transaction, doc As Document)
        Try
            Dim elem As Element = doc.GetElement(mkElement.ElementID)

            Dim keyNo As String = "Orphaned"
            Dim queryDocs = From vp As cl_kn_NextGenDoc In SharedCode.kn_NextGenDoc Where vp.KeynoteGUID = mkElement.KeynoteClauseGUID Select vp
            ' Exactly one match is required. With zero matches, or two entries sharing the same
            ' GUID, keyNo stays "Orphaned".
            If queryDocs.Count = 1 Then
                keyNo = queryDocs.FirstOrDefault.KeynoteNo
            End If

            ' Each parameter is written in its own Try, so a failure on one (shown as message 1, 2
            ' or 3) does not stop the others. The transaction is still committed.
            t.Start()
            Try
                ' Parameters that are absent or not stored as strings are skipped.
                If elem.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE) IsNot Nothing Then
                    If elem.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).StorageType = StorageType.String Then
                        elem.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).Set(keyNo)
                    End If
                End If
            Catch ex As Exception
                MsgBox("1. " & ex.Message.ToString & vbNewLine & ex.StackTrace.ToString, MsgBoxStyle.ApplicationModal)
            End Try

            Try
                If elem.Parameter(BuiltInParameter.KEYNOTE_PARAM) IsNot Nothing Then
                    If elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).StorageType = StorageType.String Then
                        elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).Set(keyNo)
                    End If
                End If
            Catch ex As Exception
                MsgBox("2. " & ex.Message.ToString & vbNewLine & ex.StackTrace.ToString, MsgBoxStyle.ApplicationModal)
            End Try

            Try
                If elem.Parameter(BuiltInParameter.UNIFORMAT_CODE) IsNot Nothing Then
                    If elem.Parameter(BuiltInParameter.UNIFORMAT_CODE).StorageType = StorageType.String Then
                        elem.Parameter(BuiltInParameter.UNIFORMAT_CODE).Set(keyNo)
                    End If
                End If
            Catch ex As Exception
                MsgBox("3. " & ex.Message.ToString & vbNewLine & ex.StackTrace.ToString, MsgBoxStyle.ApplicationModal)
            End Try
            t.Commit()
        Catch ex As Exception
            MsgBox(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString, MsgBoxStyle.ApplicationModal)
        End Try
    End Sub
    ''' <summary>
    ''' Reloads the document's keynote table from an external resource named after the current
    ''' project, "&lt;ProjectName&gt;.txt", found under the root "/" of the browser data.
    ''' </summary>
    Private Sub changeResource(ByVal doc As Autodesk.Revit.DB.Document)
        Dim Keynote_table As KeyBasedTreeEntryTable = KeynoteTable.GetKeynoteTable(doc)
        Dim table As KeyBasedTreeEntryTable = Nothing
        Dim results As KeyBasedTreeEntriesLoadResults = New KeyBasedTreeEntriesLoadResults()
        Dim ProjectKey As String

        ' The match options limit the browser data to keynote-table resources.
        Dim matchOptions As ExternalResourceMatchOptions = New Autodesk.Revit.DB.ExternalResourceMatchOptions(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable)

        Dim extResourceBrowserData As ExternalResourceBrowserData = New Autodesk.Revit.DB.ExternalResourceBrowserData(doc, New Guid("c0de18ec-d48b-4db5-9403-c3362db09fe9"), "/", matchOptions)


        Dim metaData As Dictionary(Of String, String) = New Dictionary(Of String, String)()

        ' The project name is read back from the data that setSpecGUIDtoProject has just written
        ' to the document.
        Dim curProject As Cl_SelectedProject = SharedCode.readPGUIDData(doc)


        Try
            ProjectKey = 1
            metaData("DBKey") = ProjectKey
            ' Registers the project file with "DBKey" metadata. Any exception here is swallowed,
            ' so the lookup below still runs.
            extResourceBrowserData.AddResource(curProject.ProjectName + ".txt", KeynotesDatabase.CurrentVersion, metaData)
        Catch ex As Exception

        End Try

        Try

            'get the resource using values from metaData as guide lines

            Dim myResources As List(Of ExternalResourceReference) = extResourceBrowserData.GetResources

            For Each e As ExternalResourceReference In myResources

                ' Only the first resource whose short display name equals the project file name is
                ' loaded; Exit For stops the search after it.
                If e.GetResourceShortDisplayName = curProject.ProjectName + ".txt" Then

                    table = KeynoteTable.GetKeynoteTable(doc)

                    results = New Autodesk.Revit.DB.KeyBasedTreeEntriesLoadResults()

                    ' Disposing the transaction rolls it back when LoadFrom throws before Commit.
                    Using te As Transaction = New Transaction(doc, "Reload")
                        te.Start()

                        ' LoadFrom records any per-entry load problems in results rather than
                        ' throwing for each entry.
                        table.LoadFrom(e, results)

                        te.Commit()
                    End Using

                    For Each failureMsg In results.GetFailureMessages()

                    Next

                    Exit For
                End If
            Next

        Catch ex As Exception

        End Try

    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName

    End Function
    ''' <summary>
    ''' Stores the payload and resets completion, so a caller polling IsCompleted sees False until
    ''' the next Execute finishes.
    ''' </summary>
    Public Sub SetData(ByVal data As String)
        _data = data
        _isCompleted = False
    End Sub
    Public Function IsCompleted() As Boolean
        Return _isCompleted
    End Function

    ''' <summary>
    ''' Writes the spec GUID, project name and practice details into Project Information inside its
    ''' own transaction. Errors are shown as two message boxes: the message, then the stack trace.
    ''' </summary>
    Public Sub setSpecGUIDtoProject(doc As Document, specGUID As String, docName As String, practiceGUID As String, practiceName As String)
        Try

            Dim info As ProjectInfo = doc.ProjectInformation

            Dim t As Transaction = New Transaction(doc, "Set Spec GUID")
            t.Start()
            SharedCode.writePGUIDData(specGUID, info, docName, practiceGUID, practiceName)

            t.Commit()
        Catch ex As Exception
            MsgBox(ex.Message.ToString)
            MsgBox(ex.StackTrace.ToString)
        End Try
    End Sub
End Class
''' <summary>
''' Registers SharedCode.mkServer with Revit's external resource service. Any registration under the
''' same id is removed first, so running this again does not register that id twice.
''' </summary>
Public Class ExtEvent_LoadMKServer
    Implements IExternalEventHandler

    Public _data As String
    Private _isCompleted As Boolean
    Public Property Test As String = ""
    Public Sub Execute(ByVal app As Autodesk.Revit.UI.UIApplication) Implements Autodesk.Revit.UI.IExternalEventHandler.Execute
        Try
            ' The built-in external resource service is looked up from the registry each time this
            ' runs.
            Dim service As ExternalService.ExternalService = ExternalService.ExternalServiceRegistry.GetService(ExternalService.ExternalServices.BuiltInExternalServices.ExternalResourceService)

            If service.IsRegisteredServerId(SharedCode.mkServer.GetServerId) Then service.RemoveServer(SharedCode.mkServer.GetServerId)
            service.AddServer(SharedCode.mkServer)

        Catch ex As Exception
            MsgBox(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString, MsgBoxStyle.ApplicationModal)
        End Try
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName

    End Function
End Class
