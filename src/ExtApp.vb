' Starts the add-in inside Revit: OnStartup sets up logging, the API address, the ribbon, an
' external resource server and a parameter updater, then hooks application, document and UI
' events. Most state lives in SharedCode, which every handler here reads or writes. Setup that
' needs a full UIApplication (dockable pane, schemas, keynote command bindings) waits for the
' ApplicationInitialized event in appIni. The resource server is removed before each document
' opens and added back once it has opened. Idling and DialogBoxShowing work together through
' SharedCode.isKeynoteBeingDropped to answer the keynote dialog only while a drop is under way.
Imports System.IO
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events
Imports Autodesk.Revit.DB.ExternalService
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events
Imports System.Windows.Forms
Imports System.Reflection

Partial Public Class ExtApp
    Implements IExternalApplication

    ''' <summary>
    ''' Any exception that reaches the outer Catch is logged and reported to Revit as Result.Failed.
    ''' Failures inside the inner Try blocks are swallowed and startup carries on.
    ''' </summary>
    Public Function OnStartup(uiApp As UIControlledApplication) As Result Implements IExternalApplication.OnStartup
        Try

            ' The resolver is hooked before anything else so that dependencies loaded by the later
            ' steps can be found in the support folder.
            Try
                AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyAssemblyResolveEventHandler
            Catch ex As Exception
            End Try

            ' Must be set before setupJournal, which writes this version into the journal header.
            SharedCode.revitVer = uiApp.ControlledApplication.VersionNumber
            setupJournal()
            APIAddress()
            '--- Keep the DevExpress xpf interface looking like Revit. ---
            DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName = "None"

            ' The ribbon is built before any handler below is hooked.
            setupRibbon(uiApp)

            ' One server instance is kept in SharedCode so the document open handlers can remove
            ' and re-add this same object by its server id.
            SharedCode.mkServer = New ExtKNServer
            Try
                Dim extRes As Autodesk.Revit.DB.ExternalService.ExternalService = ExternalServiceRegistry.GetService(ExternalServices.BuiltInExternalServices.ExternalResourceService)
                ' If Revit returns no resource service, startup returns Failed here. The updater
                ' setup and event hooks below are then skipped.
                If extRes Is Nothing Then
                    Return Result.Failed
                End If

                extRes.AddServer(SharedCode.mkServer)
            Catch ex As Exception
            End Try

            SharedCode.Logger("Setting up Updaters")
            setupUpdater.setUpUpdater()
            SharedCode.Logger("Finished setting up Updaters")

            Dim updater As KNParmUpdater = New KNParmUpdater()
            SharedCode.updaterId = updater.GetUpdaterId()

            ' Registration happens only once per session. Marking the updater optional and setting
            ' its triggers are part of that first registration.
            If Not UpdaterRegistry.IsUpdaterRegistered(SharedCode.updaterId) Then
                UpdaterRegistry.RegisterUpdater(updater, True)
                UpdaterRegistry.SetIsUpdaterOptional(SharedCode.updaterId, True)
                SharedCode.setUpdaterTriggers()
            End If

            SharedCode.Logger("Finished setting up Updaters2")

            ' DocumentOpening removes the resource server and DocumentOpened adds it back, so each
            ' document open passes through both handlers.
            AddHandler uiApp.ControlledApplication.DocumentOpened, AddressOf Application_DocumentOpened
            AddHandler uiApp.ControlledApplication.DocumentOpening, AddressOf Application_DocumentOpening
            ' appIni runs later, once Revit has finished initialising, and completes the setup
            ' that needs a UIApplication.
            AddHandler uiApp.ControlledApplication.ApplicationInitialized, AddressOf appIni

            AddHandler uiApp.ControlledApplication.DocumentSynchronizedWithCentral, AddressOf Application_DocumentSynchronizedWithCentral

            AddHandler uiApp.DialogBoxShowing, AddressOf AppDialogShowing
            AddHandler uiApp.Idling, AddressOf Application_Idling

            AddHandler uiApp.ControlledApplication.FamilyLoadedIntoDocument, AddressOf Application_FamilyLoadedIntoDocument

            SharedCode.Logger("Finshed StartUp")

            Return Result.Succeeded

        Catch ex As Exception
            SharedCode.Logger(ex.Message.ToString + vbCrLf + ex.StackTrace.ToString)
            Return Result.Failed
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the local application data folder exists, then uses the whole content of
    ''' APIServer.txt as the API address. The content is not trimmed, so a trailing newline stays
    ''' part of the address. An empty file or a missing file leaves SharedCode.mkAPIAddress
    ''' unchanged.
    ''' </summary>
    Private Sub APIAddress()
        If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\MasterKey") Then
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\MasterKey")
        End If

        If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\MasterKey\APIServer.txt") Then
            Dim reader As New StreamReader(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\MasterKey\APIServer.txt")
            Dim p As String = reader.ReadToEnd
            reader.Close()

            If p.Length > 0 Then
                SharedCode.mkAPIAddress = p
                SharedCode.Logger("API Address being used => " + SharedCode.mkAPIAddress)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on every idle tick but acts only once ProcessedIdle has been set. It then clears the
    ''' keynote-drop flag that AppDialogShowing checks, and clears ProcessedIdle so the reset
    ''' happens once per set.
    ''' </summary>
    Private Sub Application_Idling(sender As Object, e As Autodesk.Revit.UI.Events.IdlingEventArgs)
        If SharedCode.ProcessedIdle = True Then
            Try
                SharedCode.isKeynoteBeingDropped = False
                SharedCode.ProcessedIdle = False
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' After a family is loaded into a project that has a selected project record, collects the
    ''' Keynote values of the family's types and offers to overwrite them with "Orphaned". Family
    ''' documents and projects with no record are ignored.
    ''' </summary>
    Public Sub Application_FamilyLoadedIntoDocument(ByVal sender As Object, args As Autodesk.Revit.DB.Events.FamilyLoadedIntoDocumentEventArgs)

        Try
            Dim doc As Document = args.Document

            If doc.IsFamilyDocument Then Return


            Dim selectedProject As Cl_SelectedProject = SharedCode.readPGUIDData(doc)

            If selectedProject Is Nothing Then Return


            ' NewFamilyId may not resolve to a Family element. In that case nothing is reported.
            Dim fam As Family = TryCast(doc.GetElement(args.NewFamilyId), Family)

            If fam Is Nothing Then Return

            Dim KeyList As New List(Of String)

            ' Types without a Keynote parameter, or whose value is null, are skipped. An empty
            ' string is not null, so it is still listed.
            For Each fsid As ElementId In fam.GetFamilySymbolIds
                Dim fs As FamilySymbol = TryCast(doc.GetElement(fsid), FamilySymbol)

                If fs Is Nothing Then Continue For
                Dim param As Parameter = fs.LookupParameter("Keynote")

                If param Is Nothing Then Continue For
                Dim key As String = param.AsString
                If key Is Nothing Then Continue For
                KeyList.Add(key)
            Next

            ' The dialog is shown whenever at least one keynote value was found, whatever the
            ' values are.
            If KeyList.Count < 1 Then Return

            Dim message As String = "The following keynotes are currently assigned to this family." + vbCrLf + vbCrLf
            For Each key As String In KeyList
                message = message + key + vbCrLf
            Next

            Dim dialog As Autodesk.Revit.UI.TaskDialog = New Autodesk.Revit.UI.TaskDialog("MasterKey Warning")
            dialog.TitleAutoPrefix = False
            dialog.Id = "TaskDialog_MK4_Imported_Keynote"
            dialog.MainIcon = Autodesk.Revit.UI.TaskDialogIcon.TaskDialogIconWarning
            dialog.MainInstruction = "The loaded Family - " + fam.Name + " contains pre assigned keynote values that are not compatible with the currently selected MasterKey project." + vbCrLf + vbCrLf + "Do you want MasterKey to Orphan these keynotes?"
            dialog.CommonButtons = TaskDialogCommonButtons.Yes Or TaskDialogCommonButtons.No
            dialog.DefaultButton = TaskDialogResult.Yes
            ' The same id is used for the dialog and for its do-not-show-again setting, so a
            ' user's choice to hide it is keyed to that id.
            dialog.EnableDoNotShowAgain("TaskDialog_MK4_Imported_Keynote", True, "Do not show again.")

            dialog.MainContent = message

            If dialog.Show() = TaskDialogResult.Yes Then
                ' ManRefresh stays True for the length of the orphaning transaction and is set
                ' back to False after the commit.
                SharedCode.ManRefresh = True
                Dim orphanTrans As New Transaction(doc, "Orphan Keynotes")
                orphanTrans.Start()
                ' Reads the family's types again and applies the same skip rules as the first
                ' loop. The values set to "Orphaned" are therefore the same ones listed in the
                ' dialog.
                For Each fsid As ElementId In fam.GetFamilySymbolIds
                    Dim fs As FamilySymbol = TryCast(doc.GetElement(fsid), FamilySymbol)

                    If fs Is Nothing Then Continue For
                    Dim param As Parameter = fs.LookupParameter("Keynote")

                    If param Is Nothing Then Continue For
                    Dim key As String = param.AsString
                    If key Is Nothing Then Continue For
                    param.Set("Orphaned")

                Next
                orphanTrans.Commit()
                SharedCode.ManRefresh = False
            End If


        Catch ex As Exception
            SharedCode.Logger(ex.Message.ToString + vbCrLf + ex.StackTrace.ToString)
        End Try


    End Sub

    Private Function MyAssemblyResolveEventHandler(sender As Object, args As ResolveEventArgs) As Object
        Try
            If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Dortedex\MK3") Then
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Dortedex\MK3")
            End If
            Dim requestedName As String = New AssemblyName(args.Name).Name

            Dim objFileName As String = "C:\Program Files\Dortedex\MasterkeyVer3\2025\Support\" + requestedName + ".dll"

            If File.Exists(objFileName) Then Return Assembly.LoadFrom(objFileName)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Binds Revit's three keynote tagging commands and the keynoting settings command to this
    ''' add-in's handlers. A single Try surrounds all four bindings, so if one
    ''' CreateAddInCommandBinding throws, the bindings after it are not made.
    ''' </summary>
    Private Sub overrideCommands(uiApp As UIApplication)

        Dim elementKeynoteId As RevitCommandId = RevitCommandId.LookupCommandId("ID_KEYNOTE_ELEMENT")
        Dim materialKeynoteId As RevitCommandId = RevitCommandId.LookupCommandId("ID_KEYNOTE_MATERIAL")
        Dim userKeynoteId As RevitCommandId = RevitCommandId.LookupCommandId("ID_KEYNOTE_USER")

        Dim settingsID As RevitCommandId = RevitCommandId.LookupPostableCommandId(PostableCommand.KeynotingSettings)

        Try
            AddHandler uiApp.CreateAddInCommandBinding(elementKeynoteId).BeforeExecuted, AddressOf Application_KeynoteBindingBeforeExecute
            AddHandler uiApp.CreateAddInCommandBinding(materialKeynoteId).BeforeExecuted, AddressOf Application_KeynoteBindingBeforeExecute
            AddHandler uiApp.CreateAddInCommandBinding(userKeynoteId).BeforeExecuted, AddressOf Application_KeynoteBindingBeforeExecute
            AddHandler uiApp.CreateAddInCommandBinding(settingsID).BeforeExecuted, AddressOf Application_KeynoteSettingsDiaBeforeExecuted

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fetches the active document's keynote table and its external resource reference before the
    ''' settings dialog runs. The result is not otherwise used here.
    ''' </summary>
    Public Sub Application_KeynoteSettingsDiaBeforeExecuted(sender As Object, args As BeforeExecutedEventArgs)

        Dim knTable As KeynoteTable = KeynoteTable.GetKeynoteTable(args.ActiveDocument)
        Dim tableRef As ExternalResourceReference = knTable.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable)
    End Sub

    Public Sub Application_KeynoteBindingCanExecute(ByVal sender As Object, ByVal args As Autodesk.Revit.UI.Events.CanExecuteEventArgs)
        args.CanExecute = False
    End Sub

    ''' <summary>
    ''' Cancels the keynote command and explains why when the shared view model reports the user is
    ''' not logged in. Otherwise Revit runs its own command.
    ''' </summary>
    Public Sub Application_KeynoteBindingBeforeExecute(ByVal sender As Object, ByVal args As BeforeExecutedEventArgs)
        If Not SharedCode.SharedVM.LoggedIn Then
            args.Cancel = True
            userNotLoggedInMsg()
        End If
    End Sub

    Private Sub userNotLoggedInMsg()
        MessageBox.Show("Keynotes are disabled as your Dortedex login or password authentication is incorrect." + vbCrLf + vbCrLf +
                     "To enable this function again enter the correct email and password in the MasterKey settings. If this issue continues either update to a new password on dortedex.example or ask your administrator to check your account has not been locked or your MasterKey privileges changed.", "MasterKey Status.", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' After a sync with central, reloads the spec data for the document's selected project and
    ''' shows the progress bar while it works. Because this is an Async Sub, Revit's event returns
    ''' at the first Await and the rest runs later.
    ''' </summary>
    Public Async Sub Application_DocumentSynchronizedWithCentral(sender As Object, args As Autodesk.Revit.DB.Events.DocumentSynchronizedWithCentralEventArgs)
        Dim doc As Document = args.Document

        Dim VM As VM_Main = SharedCode.SharedVM

        If VM IsNot Nothing Then
            SharedCode.SharedVM.PBarVisibility = System.Windows.Visibility.Visible
            Dim selectedProject As Cl_SelectedProject = SharedCode.readPGUIDData(doc)

            If selectedProject IsNot Nothing Then
                ' The cache is used only when a cached file exists for the project. For example,
                ' project GUID "abc" looks for "abc.json".
                If SharedCode.readFromCache(selectedProject.ProjectGUID + ".json") IsNot Nothing Then
                    SharedCode.SharedVM.UseCache = True
                Else
                    SharedCode.SharedVM.UseCache = False
                End If

                Await SharedCode.SharedVM.GenerateSpecDetailSource
            End If
        End If

        ' Logged even when there is no view model or no selected project.
        SharedCode.Logger("Finshed Reloading Spec... ")

        If VM IsNot Nothing Then SharedCode.SharedVM.PBarVisibility = System.Windows.Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Removes the shared resource server before a document opens, if it is registered.
    ''' DocumentOpened adds it back. Exceptions are swallowed, and the return value is discarded
    ''' because the handler is attached to an event delegate.
    ''' </summary>
    Public Function Application_DocumentOpening(ByVal sender As Object, ByVal args As Autodesk.Revit.DB.Events.DocumentOpeningEventArgs) As Object

        Try
            'drop servers

            Dim extRes As Autodesk.Revit.DB.ExternalService.ExternalService = ExternalServiceRegistry.GetService(ExternalServices.BuiltInExternalServices.ExternalResourceService)
            If extRes Is Nothing Then
                Return ExternalDBApplicationResult.Failed
            End If
            If extRes.IsRegisteredServerId(SharedCode.mkServer.GetServerId()) Then
                extRes.RemoveServer(SharedCode.mkServer.GetServerId())
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Decodes the first frame of a PNG embedded as a manifest resource. A wrong resource path
    ''' gives a null stream, which the decoder rejects with an exception.
    ''' </summary>
    Private Function BmpImageSource(ByVal embeddedPath As String) As System.Windows.Media.ImageSource
        Dim stream As Stream = Me.[GetType]().Assembly.GetManifestResourceStream(embeddedPath)
        Dim decoder As System.Windows.Media.Imaging.BitmapDecoder = New System.Windows.Media.Imaging.PngBitmapDecoder(stream, System.Windows.Media.Imaging.BitmapCreateOptions.PreservePixelFormat, System.Windows.Media.Imaging.BitmapCacheOption.Default)
        Return decoder.Frames(0)
    End Function

    ''' <summary>
    ''' Completes startup once Revit is initialised. It wraps the sender as a UIApplication and
    ''' stores it for other code, registers the palette pane, creates the data schemas and then
    ''' binds the keynote commands.
    ''' </summary>
    Private Sub appIni(sender As Object, e As Autodesk.Revit.DB.Events.ApplicationInitializedEventArgs)
        Try
            Dim app As Autodesk.Revit.ApplicationServices.Application = TryCast(sender, Autodesk.Revit.ApplicationServices.Application)

            Dim uiApp As UIApplication = New UIApplication(app)
            SharedCode.SharedUIApplication = uiApp

            ' Create a dockable pane
            Dim dockablePaneId As DockablePaneId = New DockablePaneId(Guid.Parse("747d174f-331d-4474-aec9-a21e1be1818a"))

            ' Register the dockable pane
            uiApp.RegisterDockablePane(dockablePaneId, "MasterKey v4.0", New MKPalette())
            SharedCode.Logger("Past setting up Main Palette.")

            ' Schema failures are logged in their own Try so that the command bindings below are
            ' still made.
            Try
                SharedCode.createPDataSchema()
                SharedCode.createDataSchema()
            Catch ex As Exception
                SharedCode.Logger(ex.Message.ToString)
                SharedCode.Logger(ex.StackTrace.ToString)
            End Try

            overrideCommands(uiApp)

        Catch ex As Exception
            SharedCode.Logger(ex.Message + ex.StackTrace.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' No cleanup is done on shutdown. Handlers, the updater and the resource server are left as
    ''' they are.
    ''' </summary>
    Public Function OnShutdown(ByVal application As UIControlledApplication) As Result Implements IExternalApplication.OnShutdown

    End Function

    ''' <summary>
    ''' Counts the processes named Revit that run in the same Windows session as this process, so
    ''' instances in other users' sessions are not counted.
    ''' </summary>
    Private Function GetRevitProcessesNo() As Integer
        Dim RevitPs As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("Revit")
        Dim SessionId = Process.GetCurrentProcess().SessionId
        Return (From p As Process In RevitPs Where p.SessionId = SessionId).ToArray.Count
    End Function

    ''' <summary>
    ''' Keeps one journal file per day of the year in the roaming application data folder and
    ''' deletes files whose day number is more than seven below today's. For example, on day 10 the
    ''' cutoff is 3, so Journal_2.txt is deleted and Journal_3.txt is kept. A file name that is not
    ''' Journal_&lt;number&gt;.txt makes Convert.ToInt32 throw. That exception is not caught here,
    ''' so OnStartup's outer Catch handles it.
    ''' </summary>
    Private Sub setupJournal()

        If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\MasterKey\Journals") Then
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\MasterKey\Journals")
        End If

        Dim cutoffDay As Integer = DateTime.Today.DayOfYear - 7
        Dim TheDir As DirectoryInfo = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\MasterKey\Journals")
        Dim FileList As System.IO.FileInfo() = TheDir.GetFiles()
        Dim fInfo As System.IO.FileInfo
        Dim FilesToDelete As New List(Of String)

        For Each fInfo In FileList
            If Convert.ToInt32(Path.GetFileName(fInfo.FullName).Replace(".txt", "").Replace("Journal_", "")) < cutoffDay Then
                FilesToDelete.Add(fInfo.FullName)
            End If
        Next

        ' Any failed delete stops the loop, and the remaining old files stay until the next start.
        Try
            For Each fullname As String In FilesToDelete
                File.Delete(fullname)
            Next
        Catch e As Exception

        End Try

        ' Opened in append mode, so several Revit starts on the same day add their headers to one
        ' file.
        SharedCode.journalFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\MasterKey\Journals\Journal_" + DateTime.Today.DayOfYear.ToString + ".txt"

        Dim sr As New StreamWriter(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\MasterKey\Journals\Journal_" + DateTime.Today.DayOfYear.ToString + ".txt", True)

        sr.WriteLine("Starting Revit " + SharedCode.revitVer)
        sr.WriteLine("=================================")
        sr.WriteLine("Masterkey version Number => " + Assembly.GetExecutingAssembly().GetName().Version.ToString)
        sr.WriteLine("")
        sr.WriteLine("")
        sr.Close()
    End Sub

    ''' <summary>
    ''' Answers known Revit dialogs automatically, matched by the start of their dialog id, with
    ''' fixed result codes. Each check has its own Try, so a failing override is logged and the
    ''' checks after it still run.
    ''' </summary>
    Private Sub AppDialogShowing(ByVal sender As Object, ByVal args As DialogBoxShowingEventArgs)

        Try
            If args.IsValidObject Then



                SharedCode.Logger("================================================")
                SharedCode.Logger(("Dialog Showing -> " + args.DialogId.ToString))

                Try
                    If args.DialogId.StartsWith("TaskDialog_External_Resource_Missing_Addins") Then
                        Dim dres As Boolean = args.OverrideResult(1)
                        SharedCode.Logger("Dialog was closed => " + dres.ToString)
                    End If
                Catch ex As Exception
                    SharedCode.Logger("Dialog closing failed")
                    SharedCode.Logger(ex.Message.ToString)
                End Try

                Try
                    If args.DialogId.StartsWith("TaskDialog_Update_Resource") Then
                        Dim dres2 As Boolean = args.OverrideResult(1001)
                        SharedCode.Logger("Dialog TaskDialog_Update_Resource was closed => " + dres2.ToString)
                    End If
                Catch ex As Exception
                    SharedCode.Logger("Dialog closing failed")
                    SharedCode.Logger(ex.Message.ToString)
                End Try

                Try
                    ' The keynote data dialog is answered only while a keynote drop is flagged.
                    ' Otherwise it is shown to the user as normal. The idle handler clears that
                    ' flag afterwards.
                    If args.DialogId.StartsWith("Dialog_Revit_KeynoteData") Then
                        SharedCode.Logger("isKeynoteBeingDropped = " + SharedCode.isKeynoteBeingDropped.ToString)
                        If SharedCode.isKeynoteBeingDropped Then
                            Dim dres3 As Boolean = args.OverrideResult(2)
                            SharedCode.Logger("Dialog_Revit_KeynoteData => " + dres3.ToString)
                        End If
                    End If
                Catch ex As Exception
                    SharedCode.Logger("Dialog closing failed")
                    SharedCode.Logger(ex.Message.ToString)
                End Try

                Try
                    If args.DialogId.StartsWith("TaskDialog_Schema_Conflict") Then
                        Dim dres2 As Boolean = args.OverrideResult(1002)
                        SharedCode.Logger("TaskDialog_Schema_Conflict was closed => " + dres2.ToString)
                    End If
                Catch ex As Exception
                    SharedCode.Logger("Dialog closing failed")
                    SharedCode.Logger(ex.Message.ToString)
                End Try

                SharedCode.Logger("Dialog Showing Event Finished")
                SharedCode.Logger("=========================================================")
            End If
        Catch ex As Exception
            SharedCode.Logger(ex.Message.ToString + vbCrLf + ex.StackTrace.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the shared resource server back after a document has opened, pairing with the removal
    ''' in DocumentOpening. An AddServer failure is logged and the handler still returns Succeeded.
    ''' </summary>
    Public Function Application_DocumentOpened(ByVal sender As Object, ByVal args As Autodesk.Revit.DB.Events.DocumentOpenedEventArgs) As Object

        Try

            Try
                Dim extRes As Autodesk.Revit.DB.ExternalService.ExternalService = ExternalServiceRegistry.GetService(ExternalServices.BuiltInExternalServices.ExternalResourceService)
                If extRes Is Nothing Then Return ExternalDBApplicationResult.Failed
                extRes.AddServer(SharedCode.mkServer)
            Catch ex As Exception
                SharedCode.Logger(ex.Message.ToString + vbCrLf + ex.StackTrace.ToString)
            End Try

            Return Result.Succeeded
        Catch ex As Exception
            Return Result.Succeeded
        End Try


    End Function

End Class
