Imports System.Diagnostics.Eventing.Reader
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json.Nodes
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events
Imports DevExpress.XtraRichEdit.API.Native
Imports Microsoft.AspNetCore.SignalR.Client
Imports Newtonsoft.Json

Partial Public Class MKPalette
    Inherits UserControl
    Implements IDockablePaneProvider

    ''' <summary>
    ''' Signs in with the credentials held in the view model, then chooses which tab to show. A
    ''' failed request, a non-OK status or a state other than "1" leaves the user logged out on tab
    ''' 0 with a message. On success it stores the session key, opens the SignalR connection and
    ''' writes the activation file. For a project document it then loads the spec summary and
    ''' decides whether the cached spec for the linked project may be reused.
    ''' </summary>
    Private Async Sub Button_Click_Login(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The view model is the shared XAML resource instance. If it is missing or is not a
        ' VM_Main, the click does nothing.
        Dim vmResource = Me.FindResource("MyViewModelInstance")
        If vmResource IsNot Nothing Then
            Dim myVM As VM_Main = TryCast(vmResource, VM_Main)
            If myVM IsNot Nothing Then
                ' LoggedIn is cleared before the request, so it becomes True only once the server
                ' answers with state "1".
                myVM.LoggedIn = False
                Using client As HttpClient = New HttpClient()
                ' The password grant sends the email and password from the credentials as the
                ' request body. The two status fields are fixed strings.
                Dim restPWDAccount = New Account() With {
                    .grant_type = "password",
                    .username = myVM.Mk_Credentials.UserEmail,
                    .password = myVM.Mk_Credentials.UserPassword,
                    .userStatCADDesc = "string",
                    .userStatOS = "string"
                }
                Dim response As HttpResponseMessage
                Try
                    ' Any exception from the post, such as no network, is shown on the login tab
                    ' and ends the handler. So the response is read only when the post completed.
                    response = Await client.PostAsJsonAsync(SharedCode.mkAPIAddress + "/mk3/accounts", restPWDAccount)
                Catch eLogin As Exception
                    myVM.Mk_Credentials.Message = "Error" + vbCrLf + vbCrLf + eLogin.Message
                    myVM.SelectedTabIndex = 0
                    Exit Sub
                End Try
                ' Only HTTP 200 is parsed. Any other status shows its enum name, for example
                ' "Error" followed by "Unauthorized" for a 401.
                If response.StatusCode = System.Net.HttpStatusCode.OK Then
                    Dim account_ret As Account_Ret = JsonConvert.DeserializeObject(Of Account_Ret)(Await response.Content.ReadAsStringAsync())
                    ' Success is decided by the body's state field, not by the HTTP code. Any
                    ' state other than "1" shows the server's message title and display content.
                    If account_ret.state = "1" Then
                        ' SharedVM is set before the SignalR connection and the later requests,
                        ' which read the session token through it.
                        SharedCode.SharedVM = myVM
                        myVM.Mk_Credentials.SessionToken = account_ret.data.sessionkey

                        myVM.Mk_Credentials.Message = ""
                        myVM.LoggedIn = True
                        ' The hub connection is started with the fresh session key before the spec
                        ' data is fetched.
                        Me.connect2SignalRHub(account_ret.data.sessionkey)
                        ' The activation file in the roaming AppData Masterkey folder is
                        ' overwritten, because append is False. It holds one line of four
                        ' encrypted values: Windows user name, email, password and session key,
                        ' joined by "|##|".
                        Dim sw As IO.StreamWriter = New IO.StreamWriter(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Masterkey\activationR3.txt", False)
                        Dim myencrypt As New EncryptStr("MasterKey")
                        sw.WriteLine(myencrypt.EncryptData(Environment.UserName) & "|##|" & myencrypt.EncryptData(myVM.Mk_Credentials.UserEmail) & "|##|" & myencrypt.EncryptData(myVM.Mk_Credentials.UserPassword) & "|##|" & myencrypt.EncryptData(account_ret.data.sessionkey))
                        sw.Close()


                        'check for saved project guid
                        If SharedCode.SharedUIApplication.ActiveUIDocument.Document.IsFamilyDocument = False Then
                            ' readPGUIDData gives the project stored with this document. When it
                            ' returns Nothing, no project is linked and tab 1 is shown instead.
                            Dim currentSPecProject As Cl_SelectedProject = SharedCode.readPGUIDData(SharedCode.SharedUIApplication.ActiveUIDocument.Document)
                            If currentSPecProject IsNot Nothing Then
                                Dim mySpecSummaryResult As NS_SpecSummary.SpecSummary
                                Using clientMKSpecSummary As HttpClient = New HttpClient()
                                    ' The session key travels in a custom "sessionKey" header, and
                                    ' the version key goes in the query string.
                                    clientMKSpecSummary.DefaultRequestHeaders.Add("sessionKey", myVM.Mk_Credentials.SessionToken)
                                    mySpecSummaryResult = Nothing
                                    ' A failure of the first fetch is swallowed. The resulting
                                    ' Nothing is handled by the retry loop below.
                                    Try
                                        mySpecSummaryResult = Await clientMKSpecSummary.GetFromJsonAsync(Of NS_SpecSummary.SpecSummary)(SharedCode.mkAPIAddress + "/mk3/specs-summary?versionKey=" + myVM.Mk_Credentials.VersionKey)
                                    Catch eMkSpecSummary As Exception

                                    End Try

                                    ' Up to five more attempts follow, each after a one-second
                                    ' wait and with a new client. The counter runs from 0 to 4, so
                                    ' there are at most six requests and about five seconds of
                                    ' waiting. The loop stops as soon as one request returns a
                                    ' result.
                                    Dim intLoopStopper As Integer = 0
                                    While (mySpecSummaryResult Is Nothing)
                                        If intLoopStopper >= 5 Then
                                            Exit While
                                        End If
                                        Await Task.Delay(1000)
                                        Using clientMKSpecSummary2 As HttpClient = New HttpClient()
                                            clientMKSpecSummary2.DefaultRequestHeaders.Add("sessionKey", myVM.Mk_Credentials.SessionToken)
                                            Try
                                                mySpecSummaryResult = Await clientMKSpecSummary2.GetFromJsonAsync(Of NS_SpecSummary.SpecSummary)(SharedCode.mkAPIAddress + "/mk3/specs-summary?versionKey=" + myVM.Mk_Credentials.VersionKey)
                                            Catch eMkSpecSummary2 As Exception

                                            End Try
                                        End Using
                                        intLoopStopper = intLoopStopper + 1
                                    End While

                                    ' A summary with state "1" supplies the keynote display
                                    ' preferences and fills the specification tree. Any other
                                    ' state logs the user out with the server's message. If all
                                    ' six attempts failed, nothing changes here and the user stays
                                    ' logged in.
                                    If mySpecSummaryResult IsNot Nothing AndAlso mySpecSummaryResult.state = "1" Then
                                        myVM.Mk_SpecSummary = mySpecSummaryResult
                                        myVM.Mk_Credentials.KeynoteDisplayPrefID = mySpecSummaryResult.data.keynoteDisplayPrefID
                                        myVM.Mk_Credentials.KeynoteDisplayExceptions = mySpecSummaryResult.data.keynoteDisplayExceptions
                                        Me.populateCompanySpecTree(myVM)
                                    ElseIf mySpecSummaryResult IsNot Nothing Then
                                        myVM.LoggedIn = False
                                        myVM.Mk_Credentials.Message = mySpecSummaryResult.message.title + vbCrLf + vbCrLf + mySpecSummaryResult.message.desc

                                        myVM.SelectedTabIndex = 0
                                    End If
                                End Using
                                ' The linked project is selected even when the summary step failed
                                ' or was refused.
                                myVM.SelectedProjectInfo = currentSPecProject
                                myVM.SelectedSpecGUID = currentSPecProject.ProjectGUID
                                ' readFromCache gives Nothing when no cached JSON exists for this
                                ' spec GUID. In that case the cache cannot be used.
                                Dim strData As String = SharedCode.readFromCache(currentSPecProject.ProjectGUID + ".json")
                                If Not strData Is Nothing Then
                                    Dim specDataDeserial As NS_SpecData.SpecDataRoot = JsonConvert.DeserializeObject(Of NS_SpecData.SpecDataRoot)(strData)
                                    Using clientGetSpecLastUpdated As HttpClient = New HttpClient()
                                        clientGetSpecLastUpdated.DefaultRequestHeaders.Add("sessionKey", SharedCode.SharedVM.Mk_Credentials.SessionToken)
                                        Dim SpecLastUpdated As NS_SpecLastUpdated.SpecLastUpdated = Nothing
                                        Try
                                            SpecLastUpdated = Await clientGetSpecLastUpdated.GetFromJsonAsync(Of NS_SpecLastUpdated.SpecLastUpdated)(SharedCode.mkAPIAddress + "/mk3/specs-last-updated/" + currentSPecProject.ProjectGUID + "?versionKey=" + myVM.Mk_Credentials.VersionKey)
                                        Catch eSpecLastUpdated As Exception
                                        End Try
                                        ' The cache is reused only when the server's dateUpdated
                                        ' text equals the one in the cached file. A failed date
                                        ' request counts as changed. SpecGUIDHasChanged is set
                                        ' True in every branch, so only UseCache differs between
                                        ' them.
                                        If SpecLastUpdated Is Nothing OrElse SpecLastUpdated.data.dateUpdated.ToString <> specDataDeserial.data.specData.specification.dateUpdated.ToString Then
                                            myVM.UseCache = False
                                            SharedCode.SpecGUIDHasChanged = True

                                        Else
                                            myVM.UseCache = True
                                            SharedCode.SpecGUIDHasChanged = True
                                        End If
                                    End Using


                                Else
                                    myVM.UseCache = False
                                    SharedCode.SpecGUIDHasChanged = True
                                End If

                                myVM.IsNotFamilyDoc = True
                                ' With a linked project the palette opens tab 2. Tab 1 is shown
                                ' when no project is linked.
                                myVM.SelectedTabIndex = 2
                            Else
                                myVM.IsNotFamilyDoc = True
                                myVM.SelectedTabIndex = 1
                            End If
                        Else
                            myVM.IsNotFamilyDoc = False
                            myVM.SelectedTabIndex = 4
                        End If
                    Else
                        myVM.LoggedIn = False
                        ' The server's refusal text is built from its title and display content,
                        ' separated by a blank line.
                        myVM.Mk_Credentials.Message = account_ret.message.title + vbCrLf + vbCrLf + account_ret.message.display.content

                        myVM.SelectedTabIndex = 0
                    End If

                Else
                    ' Here the message uses the status code name, because the body is not read.
                    myVM.Mk_Credentials.Message = "Error" + vbCrLf + vbCrLf + response.StatusCode.ToString
                    myVM.LoggedIn = False
                    myVM.SelectedTabIndex = 0
                End If
                End Using

            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs when Revit switches views. It logs the view and the palette state, and only acts
    ''' further once the user is logged in. In a project document it repoints the palette to the
    ''' spec linked to the newly active document. A switch between views that share one document
    ''' path only logs.
    ''' </summary>
    Public Async Sub Application_ViewActivated(ByVal sender As Object, ByVal args As ViewActivatedEventArgs)
        SharedCode.Logger("View Activated => " & args.CurrentActiveView.Name & " in document " & args.CurrentActiveView.Document.Title)
        SharedCode.Logger("View is Family Document => " & args.CurrentActiveView.Document.IsFamilyDocument.ToString)
        Try
            ' The palette is looked up by this fixed pane id. A failed lookup is only logged and
            ' does not stop the rest of the handler.
            Dim paneId As DockablePaneId = New DockablePaneId(New Guid("747d174f-331d-4474-aec9-a21e1be1818a"))
            Dim pane As DockablePane = SharedCode.SharedUIApplication.GetDockablePane(paneId)
            If (pane.IsShown()) Then
                SharedCode.Logger("Palette Current State => Visible")
            Else
                SharedCode.Logger("Palette Current State => Hidden")
            End If
        Catch ex As Exception
            SharedCode.Logger(ex.Message)
        End Try
        Try
            ' The view model is found the same way as at login. Without it, the handler ends after
            ' logging.
            Dim vmResource = Me.FindResource("MyViewModelInstance")
            If vmResource IsNot Nothing Then
                Dim myVM As VM_Main = TryCast(vmResource, VM_Main)
                If myVM IsNot Nothing Then
                    If myVM.LoggedIn = True Then
                        ' A family document is sent to tab 4, as at login, and no spec data is
                        ' loaded.
                        If args.Document.IsFamilyDocument Then
                            myVM.IsNotFamilyDoc = False
                            myVM.SelectedTabIndex = 4
                        Else
                            ' A missing previous view, as on the first activation, or a different
                            ' PathName means another document was activated.
                            If args.PreviousActiveView Is Nothing OrElse args.PreviousActiveView.Document.PathName <> args.Document.PathName Then
                                'Export snap file
                                Dim jsonUtils As New MKJsonUtils()
                                ' The snap file is exported for the spec selected before the
                                ' switch, because SelectedSpecGUID is replaced only further down.
                                jsonUtils.ExportSnapFile(SharedCode.SharedVM.SelectedSpecGUID)
                                'End export snap file
                                'check for saved project guid
                                Dim currentSPecProject As Cl_SelectedProject = SharedCode.readPGUIDData(args.Document)
                                If currentSPecProject IsNot Nothing Then
                                    myVM.SelectedProjectInfo = currentSPecProject
                                    myVM.SelectedSpecGUID = currentSPecProject.ProjectGUID
                                    Dim strData As String = SharedCode.readFromCache(currentSPecProject.ProjectGUID + ".json")
                                    If Not strData Is Nothing Then
                                        Dim specDataDeserial As NS_SpecData.SpecDataRoot = JsonConvert.DeserializeObject(Of NS_SpecData.SpecDataRoot)(strData)
                                        Using clientGetSpecLastUpdated As HttpClient = New HttpClient()
                                            clientGetSpecLastUpdated.DefaultRequestHeaders.Add("sessionKey", SharedCode.SharedVM.Mk_Credentials.SessionToken)
                                            ' This date request has no Try of its own, so a
                                            ' failure falls to the outer Catch. That Catch logs it
                                            ' and hides the progress bar.
                                            Dim SpecLastUpdated As NS_SpecLastUpdated.SpecLastUpdated = Await clientGetSpecLastUpdated.GetFromJsonAsync(Of NS_SpecLastUpdated.SpecLastUpdated)(SharedCode.mkAPIAddress + "/mk3/specs-last-updated/" + currentSPecProject.ProjectGUID + "?versionKey=" + myVM.Mk_Credentials.VersionKey)
                                            ' The cached spec is reused only when both dateUpdated
                                            ' values give the same text.
                                            If SpecLastUpdated.data.dateUpdated.ToString <> specDataDeserial.data.specData.specification.dateUpdated.ToString Then
                                                myVM.UseCache = False
                                                SharedCode.SpecGUIDHasChanged = True

                                            Else
                                                myVM.UseCache = True
                                                SharedCode.SpecGUIDHasChanged = True
                                            End If
                                        End Using

                                    Else
                                        myVM.UseCache = False
                                        SharedCode.SpecGUIDHasChanged = True
                                    End If

                                    myVM.IsNotFamilyDoc = True
                                    ' The progress bar and status text stay visible while the spec
                                    ' data is gathered.
                                    myVM.PBarVisibility = Visibility.Visible
                                    myVM.Status = "Getting selected specification data"
                                    myVM.TopLabel = currentSPecProject.ProjectName
                                    ' When tab 2 is already showing, the detail source is
                                    ' regenerated here and awaited. Otherwise only the tab is
                                    ' switched. In both cases the progress bar is hidden right
                                    ' afterwards.
                                    If myVM.SelectedTabIndex = 2 Then
                                        Await myVM.GenerateSpecDetailSource()
                                    Else
                                        myVM.SelectedTabIndex = 2
                                    End If

                                    myVM.PBarVisibility = Visibility.Hidden

                                Else
                                    myVM.IsNotFamilyDoc = True
                                    myVM.SelectedTabIndex = 1
                                End If
                            End If

                        End If
                    End If

                End If

            End If


        Catch ex As Exception
            ' Any failure is logged with its stack trace. The progress bar is hidden so it is not
            ' left visible after an error.
            SharedCode.Logger(ex.Message & vbCrLf & ex.StackTrace)
            If SharedCode.SharedVM IsNot Nothing Then SharedCode.SharedVM.PBarVisibility = Visibility.Hidden
        End Try

    End Sub


End Class
