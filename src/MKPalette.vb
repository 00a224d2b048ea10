' Drives the palette's three server-facing jobs: reloading the company specification list, routing
' the palette when Revit opens a document, and reacting to live SignalR update messages. Each
' handler fetches the shared VM_Main from the "MyViewModelInstance" resource and works only
' through it and SharedCode, so the view model is the state they share. The HTTP calls send the
' session token in a "sessionKey" header and the version key in the query string. A document-open
' compares the cached spec's update date with the server's to decide whether the cache is reused.
' Hub messages are written to file, and the detail view is regenerated only for the selected spec.
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.Revit.UI
Imports CyviZo.NS_SpecDetail
Imports CyviZo.NS_SpecSummary
Imports Microsoft.AspNetCore.Connections
Imports Microsoft.AspNetCore.SignalR.Client
Imports Newtonsoft.Json
Imports Syncfusion.UI.Xaml.TreeView.Engine
Imports Syncfusion.UI.Xaml.TreeView.Editing

Partial Public Class MKPalette
    Inherits UserControl

    ''' <summary>
    ''' Set only by connect2SignalRHub, which builds it with automatic reconnect and registers the
    ''' message handler on it.
    ''' </summary>
    Private signalRCon As HubConnection

    ''' <summary>
    ''' Requests the spec summary, stores it on the view model and rebuilds the company spec tree;
    ''' the progress bar and status are reset at the end whatever the outcome.
    ''' </summary>
    Private Async Sub mi_ReloadSpecs_Click(sender As Object, e As RoutedEventArgs)
        Dim myVM = TryCast(FindResource("MyViewModelInstance"), VM_Main)
        If myVM Is Nothing Then
            Exit Sub
        End If

        ' SpecSearch on and SpecDetailSearch off are set before the request so the search mode
        ' matches the list being loaded.
        myVM.PBarVisibility = Visibility.Visible
        myVM.Status =  "Getting Company Specifications"
        myVM.SpecSearch = True
        myVM.SpecDetailSearch = False
        SharedCode.SharedVM.StatusBarViz = Visibility.Visible

        ' Get List of Spces available (from back-end API).
        Dim client = New HttpClient()
        client.DefaultRequestHeaders.Add("sessionKey", myVM.Mk_Credentials.SessionToken)

        Dim obj_Specs As SpecSummary = Nothing
        Try
            ' GetFromJsonAsync throws on a non-success status code, so any failed call lands in
            ' the Catch and leaves obj_Specs as Nothing.
            obj_Specs = Await client.GetFromJsonAsync(Of SpecSummary)(SharedCode.mkAPIAddress & "/mk3/specs-summary?versionKey=" & myVM.Mk_Credentials.VersionKey)
        Catch ex As Exception
            Logger(ex.Message & vbCrLf & ex.StackTrace)
        End Try

        ' Only state "1" counts as success; any other value logs the user out and shows the server
        ' message on tab 0. A failed request is logged and leaves the tree as it was.
        If obj_Specs IsNot Nothing AndAlso obj_Specs.state = "1" Then
            myVM.Mk_SpecSummary = obj_Specs
            ' The keynote display preference and exceptions travel with the summary payload and
            ' are copied onto the credentials object.
            myVM.Mk_Credentials.KeynoteDisplayPrefID = obj_Specs.data.keynoteDisplayPrefID
            myVM.Mk_Credentials.KeynoteDisplayExceptions = obj_Specs.data.keynoteDisplayExceptions

            ' The tree is built only after the summary and keynote settings are stored, because it
            ' reads them from the view model.
            populateCompanySpecTree(myVM)
        ElseIf obj_Specs IsNot Nothing Then
            myVM.LoggedIn = False
            myVM.Mk_Credentials.Message = obj_Specs.message.title & vbCrLf & vbCrLf & obj_Specs.message.desc
            myVM.SelectedTabIndex = 0
        End If

        myVM.Status =  "Double click Specification to select."
        myVM.PBarVisibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Handles Revit's DocumentOpened event; any exception in the body is logged and leaves the
    ''' selected tab unchanged.
    ''' </summary>
    Private Async Sub Application_DocumentOpened(sender As Object, e As Autodesk.Revit.DB.Events.DocumentOpenedEventArgs)
        Try
            ' Check if command run from family Document
            Logger("DocumentOpened => " & e.Document.ActiveView?.Name & " in document " & e.Document.Title)
            Logger("View is Family Document => " & e.Document.ToString)

            Try
                ' The pane lookup has its own Try, so a failure only logs the message and the
                ' routing below still runs; the shown/hidden state is only logged.
                Dim palDock As DockablePane = SharedUIApplication.GetDockablePane(New DockablePaneId(New Guid("747d174f-331d-4474-aec9-a21e1be1818a")))
                If (palDock.IsShown) Then
                    Logger("Palette Current State => Visible")
                Else
                    Logger("Palette Current State => Hidden")
                End If

            Catch ex As Exception
                Logger(ex.Message)
            End Try

            Dim myVM = TryCast(FindResource("MyViewModelInstance"), VM_Main)
            ' Without a view model or a logged-in user the handler stops here and the tab
            ' selection is left alone.
            If myVM Is Nothing OrElse myVM.LoggedIn = False Then Exit Sub

            ' Family documents skip project and cache handling entirely and go straight to tab 4.
            If e.Document.IsFamilyDocument Then
                myVM.IsNotFamilyDoc = False
                myVM.SelectedTabIndex = 4 ' Family Doc Selected
                Exit Sub
            End If

            ' Reached only for non-family documents when the user is logged in.
            docOpenedStillProcessed = True

            Dim reReadPguid As Cl_SelectedProject = readPGUIDData(e.Document)
            If reReadPguid IsNot Nothing Then
                ' If the Cl_SelectedProject returned is Nothing => No saved PGUID in doc
                myVM.SelectedProjectInfo = reReadPguid
                myVM.SelectedSpecGUID = reReadPguid.ProjectGUID


                ' If Spec has been updated => ensure we do not use the cache'd spec
                Dim strSpec  As String = readFromCache(reReadPguid.ProjectGUID & ".json")
                ' The cache file is named after the project GUID plus ".json", so each project has
                ' its own cached spec.
                If strSpec IsNot Nothing Then ' Cache'd spec file exists 
                    Dim mySpecData = JsonConvert.DeserializeObject(Of NS_SpecData.SpecDataRoot)(strSpec)

                    Using client = New HttpClient()

                        ' The token comes from SharedCode.SharedVM's credentials, while the
                        ' version key in the URL comes from myVM.
                        client.DefaultRequestHeaders.Add("sessionKey", SharedCode.SharedVM.Mk_Credentials.SessionToken)

                        ' If this call fails, it throws and the outer Catch logs it, so neither
                        ' UseCache nor the tab is changed.
                        Dim lastUpdated = Await client.GetFromJsonAsync(Of NS_SpecLastUpdated.SpecLastUpdated)(SharedCode.mkAPIAddress & "/mk3/specs-last-updated/" & reReadPguid.ProjectGUID & "?versionKey=" & myVM.Mk_Credentials.VersionKey)

                        ' Dates are compared as text, so any difference, formatting included,
                        ' counts as an update and forces a fresh fetch. SpecGUIDHasChanged is set
                        ' True on every branch after a saved GUID is found.
                        If lastUpdated.data.dateUpdated.ToString <> mySpecData.data.specData.specification.dateUpdated.ToString Then
                            myVM.UseCache = False
                            SharedCode.SpecGUIDHasChanged = True
                        Else
                            ' stick with cache
                            myVM.UseCache = True
                            SharedCode.SpecGUIDHasChanged = True
                        End If
                    End Using
                Else
                    ' No spec in cache
                    myVM.UseCache = False
                    SharedCode.SpecGUIDHasChanged = True
                End If

                ' A saved project GUID leads to tab 2; a document without one goes to tab 1 below
                ' so a project can be picked.
                myVM.IsNotFamilyDoc = True
                myVM.SelectedTabIndex = 2 ' Output Tab
            Else
                myVM.IsNotFamilyDoc = True
                myVM.SelectedTabIndex = 1 ' Projects Tab
            End If
        Catch ex As Exception
            Logger(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Connect to SignalR Hub using Async code
    ''' </summary>
    Private Sub connect2SignalRHub(sessionKey As String)
        Try
            Logger("Session Key being used => " & sessionKey)
            ' The session key travels in the hub URL's query string.
            Dim hubURL = SharedCode.mkAPIAddress & "/messagehub?sessionKey=" & sessionKey
            signalRCon = New HubConnectionBuilder().WithUrl(hubURL).WithAutomaticReconnect().Build

            ' Each "ReceiveMessage" payload is a JSON string deserialized into SignalRMsg.
            signalRCon.On(Of String)("ReceiveMessage", Async Function(message)
                                                           ' Hub messages arrive on a background thread; the
                                                           ' resource lookup runs on the palette's own thread.
                                                           Dim vmResource = Dispatcher.Invoke(Function() FindResource("MyViewModelInstance"))
                                                           If vmResource Is Nothing Then
                                                               Exit Function
                                                           End If
                                                           Dim myVM = TryCast(vmResource, VM_Main)

                                                           Dim m As SignalRMsg = JsonConvert.DeserializeObject(Of SignalRMsg)(message)
                                                           Dim jsonUtils As New MKJsonUtils
                                                           ' Every message is exported to file, whether or not
                                                           ' it concerns the selected spec.
                                                           jsonUtils.ExportSignalRMsgFile(m)

                                                           ' Only an update to the currently selected spec
                                                           ' refreshes the view; other specs are just recorded
                                                           ' above.
                                                           If myVM.SelectedSpecGUID = m.SpecGUID Then
                                                               ' Update Snapshot file so it is not processed again
                                                               jsonUtils.ExportSnapFile(m.SpecGUID)

                                                               myVM.PBarVisibility = Visibility.Visible
                                                               myVM.StatusTxt2 = "  Updated - " & m.Name_UpdatedBy & " at " & m.DateLastUpdated.ToShortTimeString & ". Click For more info."

                                                               ' The progress bar stays visible until the
                                                               ' regenerated detail source has been awaited.
                                                               Await myVM.GenerateSpecDetailSource()
                                                               myVM.PBarVisibility = Visibility.Hidden
                                                           End If
                                                       End Function)

            signalRCon.StartAsync()
        Catch ex As Exception
            ' do nothing with error - do not want to annoy users if signalrhub is not active at start up
        End Try
    End Sub

End Class
