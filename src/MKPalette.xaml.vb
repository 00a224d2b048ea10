' Hosts the WPF user control that Revit shows as a dockable pane, and ties it to Revit's events,
' themes and a login check. The constructor creates three external events and subscribes to view,
' document and idle events. It then binds context-menu commands on the VM_Main resource and
' registers the MK3Dark theme if it is missing. Last, it runs LogUserIn and then applies the
' current Revit theme. LogUserIn reads a saved activation file and checks its session key against
' a web API; on success it fills the view model's credentials and connects to a SignalR hub. State
' is shared with other code through SharedCode, mainly SharedVM and SharedUIApplication.
Imports System.ComponentModel
Imports System.Net
Imports System.IO
Imports CyviZo.NS_CreateNewSpec
Imports DevExpress.Xpf.Editors
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports CyviZo.NS_MKVersion
Imports System.IO.Compression
Imports System.Net.Http
Imports CyviZo.UpdateBIMcheck
Imports Syncfusion.UI.Xaml.TreeView
Imports Syncfusion.UI.Xaml.TreeView.Engine
Imports Microsoft.AspNetCore.SignalR.Client
Imports System.Windows.Threading
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports Microsoft.Web.WebView2.Core

Partial Public Class MKPalette
    Inherits System.Windows.Controls.UserControl
    Implements Autodesk.Revit.UI.IDockablePaneProvider

    ''' <summary>
    ''' Tree node that the spec-detail context-menu commands act on; the Add Keynote command reads
    ''' its Content, or its parent's Content when the node's raw data is not a Claus.
    ''' </summary>
    Private _rmcNode As TreeViewNode
    Private _webBrowserInitialized As Boolean = False
    Private _webBrowserMasterBIMInitialized As Boolean = False
    Private tokenListSpecDetail As New List(Of String)
    Private tokenListSpecLst As New List(Of String)
    Private NodeIsBeingDrgged As Boolean = False

    'autodesk interface
    Public Sub SetupDockablePane(data As Autodesk.Revit.UI.DockablePaneProviderData) Implements Autodesk.Revit.UI.IDockablePaneProvider.SetupDockablePane
        ' Revit calls this when the pane is registered and uses this control as the pane content:
        ' floating, at least 400 wide and 800 high, tabbed behind the Project Browser, and shown
        ' by default.
        data.FrameworkElement = Me
        data.InitialState = New Autodesk.Revit.UI.DockablePaneState
        data.InitialState.DockPosition = Autodesk.Revit.UI.DockPosition.Floating
        data.InitialState.MinimumHeight = 800
        data.InitialState.MinimumWidth = 400
        data.InitialState.TabBehind = Autodesk.Revit.UI.DockablePanes.BuiltInDockablePanes.ProjectBrowser
        data.VisibleByDefault = True
    End Sub

#Region "Palette Initialize & Setup"

    Public Sub New()

        ' This call is required by the designer.

        InitializeComponent()

        ' Each external event is created inside its own Try, so a failure in one is logged while
        ' the other events and the subscriptions below still get set up. ExternalEvent.Create is
        ' how work started from this modeless UI is later run inside Revit's API context.
        Try
            Try
                SharedCode.ExtEventHandler_ChangeSpec = New ExtEvent_ChangeSpec
                SharedCode.extEventChangeSpec = Autodesk.Revit.UI.ExternalEvent.Create(SharedCode.ExtEventHandler_ChangeSpec)
            Catch ex As Exception
                SharedCode.Logger(ex.Message & vbNewLine & ex.StackTrace)
            End Try


            Try
                SharedCode.ExtEventHandler_ReloadSpec = New ExtEvent_ReloadSpec
                SharedCode.extEventReloadSpec = Autodesk.Revit.UI.ExternalEvent.Create(SharedCode.ExtEventHandler_ReloadSpec)
            Catch ex As Exception
                SharedCode.Logger(ex.Message & vbNewLine & ex.StackTrace)
            End Try


            Try
                SharedCode.ExtEventHandler_Audit = New ExtEvent_Audit
                SharedCode.extEventAudit = Autodesk.Revit.UI.ExternalEvent.Create(SharedCode.ExtEventHandler_Audit)
            Catch ex As Exception
                SharedCode.Logger(ex.Message & vbNewLine & ex.StackTrace)
            End Try


            ' The handlers attach to SharedCode.SharedUIApplication, so it must be set before this
            ' control is built; if it is Nothing, the outer Catch logs the error and skips the
            ' rest, including LogUserIn.
            AddHandler SharedCode.SharedUIApplication.ViewActivated, AddressOf Application_ViewActivated

            AddHandler SharedCode.SharedUIApplication.Application.DocumentOpened, AddressOf Application_DocumentOpened
            AddHandler SharedCode.SharedUIApplication.Application.DocumentClosing, AddressOf Application_DocumentClosing

            AddHandler SharedCode.SharedUIApplication.Idling, AddressOf Application_Idling


            ' The view model is the XAML resource MyViewModelInstance; LogUserIn later stores this
            ' same instance in SharedCode.SharedVM.
            Dim oVM As Object = Me.FindResource("MyViewModelInstance")
            If oVM IsNot Nothing Then
                Dim VM As VM_Main = TryCast(oVM, VM_Main)
                If VM IsNot Nothing Then
                    ' The spec-detail context menu runs the same paths as the menu handlers; Add
                    ' Keynote runs the "Add" row of the clicked clause, or of the keynote's parent.
                    VM.MkSpec_NewKeynoteBnd = New RelayCommand(Sub(p) addKeynoteFromRow(CType(If(TypeOf _rmcNode.Content.MkRawNodeData Is NS_SpecData.Claus, _rmcNode, _rmcNode.ParentNode).Content, NodeData_SpecDetail).SubNodes.FirstOrDefault(Function(n) n.MkRawNodeData Is Nothing)))
                    ' Edit, Delete and Reinstate pass the command parameter as the sender and
                    ' Nothing as the event args, so these handlers get the parameter where a menu
                    ' click would give the menu item.
                    VM.MkSpec_EditBnd = New RelayCommand(Sub(p) mi_Edit_Click(p, Nothing))
                    VM.MkSpec_DeleteBnd = New RelayCommand(Sub(p) mi_Delete_Click(p, Nothing))
                    VM.MkSpec_ReinstateBnd = New RelayCommand(Sub(p) mi_Reinstate_Click(p, Nothing))
                    ' Any Revit theme other than Light counts as dark mode.
                    If Autodesk.Revit.UI.UIThemeManager.CurrentTheme = Autodesk.Revit.UI.UITheme.Light Then
                        VM.RevitDarkMode = False
                    Else
                        VM.RevitDarkMode = True
                    End If
                End If
            End If


            Try
                ' The theme is registered only when FindTheme returns Nothing, so building the
                ' control a second time does not register the same name again.
                If Theme.FindTheme("MK3Dark") Is Nothing Then
                    'if the MK3Dark MasterKey Theme Doesnt exist then create one here
                    SharedCode.darkTheme = New Theme("MK3Dark", "DevExpress.Xpf.Themes.MK3Dark.v23.2", "Standard Themes")
                    SharedCode.darkTheme.AssemblyName = "DevExpress.Xpf.Themes.MK3Dark.v23.2"
                    Theme.RegisterTheme(SharedCode.darkTheme)
                End If
                AddHandler SharedCode.SharedUIApplication.ThemeChanged, AddressOf themeChanged

            Catch ex As Exception
                Logger("Dark Theme failed on startup.  Please contact Priravia Support for further help!")
                Logger(ex.Message & vbNewLine & ex.StackTrace)
                ' With this flag set, every later theme switch is turned off: themeChanged does
                ' nothing, and the first call after LogUserIn is skipped.
                SharedCode.darkThemeFailed = True
            End Try
            mk_Tabs.Margin = New System.Windows.Thickness(10, 32, 10, 42)

            ' LogUserIn runs first because themeChanged writes SharedCode.SharedVM.RevitDarkMode,
            ' and LogUserIn is what assigns SharedVM.
            LogUserIn()
            If SharedCode.darkThemeFailed = False Then
                themeChanged(Nothing, Nothing)
            End If

        Catch ex As Exception
            SharedCode.Logger(ex.Message & vbNewLine & ex.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Handles Revit's ThemeChanged event and is also called directly with Nothing arguments;
    ''' neither argument is read. Light mode gets Office2016White with a white background and black
    ''' label; any other theme gets MK3Dark with a #3B4453 background and a #8294B2 label.
    ''' </summary>
    Private Sub themeChanged(sender As Object, e As Autodesk.Revit.UI.Events.ThemeChangedEventArgs)
        If SharedCode.darkThemeFailed = False Then
            Try

                If Autodesk.Revit.UI.UIThemeManager.CurrentTheme = Autodesk.Revit.UI.UITheme.Light Then
                    SharedCode.SharedVM.RevitDarkMode = False
                    ThemeManager.SetThemeName(Me, "Office2016White")
                    mainGrid.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White)
                    Lbl_Top.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black)

                    ' Each single-element theme call has its own empty Catch, so one element that
                    ' fails does not stop the others from being themed.
                    Try
                        ThemeManager.SetThemeName(TopMenuBar, "Office2016White")
                    Catch ex As Exception
                    End Try

                    Try
                        ThemeManager.SetThemeName(devExpress_Tokin, "Office2016White")
                    Catch ex As Exception
                    End Try

                    Try
                        ThemeManager.SetThemeName(devExpress_Tokin2, "Office2016White")
                    Catch ex As Exception
                    End Try
                    ThemeManager.SetThemeName(txtBox_StatusBar, "Office2016White")
                    Try
                        ThemeManager.SetThemeName(txtBox_StatusBar, "Office2016White")
                    Catch ex As Exception
                    End Try

                    For Each tItem As DXTabItem In mk_Tabs.Items
                        setTabTextColor(tItem, tItem.IsSelected)
                    Next

                Else
                    SharedCode.SharedVM.RevitDarkMode = True
                    'Dark Theme
                    Dim darkBackground = System.Windows.Media.ColorConverter.ConvertFromString("#3B4453")
                    Dim col As System.Windows.Media.Color = If(darkBackground IsNot Nothing, CType(darkBackground, System.Windows.Media.Color), New System.Windows.Media.Color)
                    mainGrid.Background = New System.Windows.Media.SolidColorBrush(col)
                    ThemeManager.SetThemeName(Me, "MK3Dark")

                    Dim darkReg = System.Windows.Media.ColorConverter.ConvertFromString("#8294B2")
                    Dim darkCol = If(darkReg IsNot Nothing, CType(darkReg, System.Windows.Media.Color), New System.Windows.Media.Color)
                    Lbl_Top.Foreground = New System.Windows.Media.SolidColorBrush(darkCol)


                    Try
                        ThemeManager.SetThemeName(TopMenuBar, "MK3Dark")
                    Catch ex As Exception
                    End Try

                    Try
                        ThemeManager.SetThemeName(devExpress_Tokin, "MK3Dark")
                    Catch ex As Exception
                    End Try

                    Try
                        ThemeManager.SetThemeName(devExpress_Tokin2, "MK3Dark")
                    Catch ex As Exception
                    End Try
                    ThemeManager.SetThemeName(txtBox_StatusBar, "MK3Dark")
                    Try
                        ThemeManager.SetThemeName(txtBox_StatusBar, "MK3Dark")
                    Catch ex As Exception
                    End Try

                End If

                ' Runs after either branch so that each DXTabItem's text colour matches the new
                ' theme and whether that tab is selected.
                For Each tItem As DXTabItem In mk_Tabs.Items
                    setTabTextColor(tItem, tItem.IsSelected)
                Next

            Catch ex As Exception
                ' On any error the control and the status bar go back to the light theme, so the
                ' pane stays readable even when a dark theme was half applied.
                Logger(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
                'theme change failed.  Revert back to default light theme
                ThemeManager.SetThemeName(Me, "Office2016White")
                mainGrid.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White)
                ThemeManager.SetThemeName(txtBox_StatusBar, "Office2016White")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' ProcessedIdle works as a one-shot flag. Once it has been set True, the next Idling event
    ''' clears isKeynoteBeingDropped and the flag itself. Idle ticks while the flag is False do
    ''' nothing.
    ''' </summary>
    Private Sub Application_Idling(sender As Object, e As Autodesk.Revit.UI.Events.IdlingEventArgs)

        If SharedCode.ProcessedIdle = True Then
            Try
                SharedCode.isKeynoteBeingDropped = False
                SharedCode.ProcessedIdle = False
                Logger("=======================================revit Is now Idle===========================================")
            Catch
            End Try

        End If

    End Sub


    Private Sub Application_DocumentClosing(sender As Object, e As Autodesk.Revit.DB.Events.DocumentClosingEventArgs)

        ' The ?. operator lets a document with no active view still be logged, with an empty view
        ' name.
        Logger("DocumentClosing => " & e.Document.ActiveView?.Name & " in document " & e.Document.Title)

        Logger("View is Family Document => " & e.Document.ToString)

        Try
            ' Looks up the pane by a fixed DockablePaneId, which must match the id it was
            ' registered under. If the pane cannot be found, the exception is logged and the
            ' snapshot step below still runs.
            Dim dockWindow = SharedCode.SharedUIApplication.GetDockablePane(New Autodesk.Revit.UI.DockablePaneId(New Guid("747d174f-331d-4474-aec9-a21e1be1818a")))
            If dockWindow.IsShown = True Then
                SharedCode.Logger("Palette Current State => Visible")
            Else
                SharedCode.Logger("Palette Current State => Hidden")
            End If
        Catch ex As Exception
            SharedCode.Logger(ex.Message)
        End Try

        Try
            ' A snapshot is written only for a logged-in user. Errors are logged, not thrown, so
            ' that closing the document is never interrupted.
            If SharedCode.SharedVM.LoggedIn = True Then
                'close current document's palette data so its updated after reloading older or newer document if there is any.
                Dim jsonUtils As New MKJsonUtils
                ' The snapshot is exported for the spec that is still selected, before the
                ' selection is cleared. SpecGUIDHasChanged then signals that the selection changed
                ' for whichever document is opened next.
                jsonUtils.ExportSnapFile(SharedCode.SharedVM.SelectedSpecGUID)
                SharedCode.SharedVM.SelectedSpecGUID = ""
                SharedCode.SpecGUIDHasChanged = True
                SharedCode.SharedVM.SelectedTabIndex = 1
            End If
        Catch ex As Exception
            SharedCode.Logger(ex.Message & vbNewLine & ex.StackTrace)
        End Try

    End Sub

#End Region

#Region "Login Window & SignalR Connect/Disconnect to Server"
    ''' <summary>
    ''' Sets the view model's login state from the activation file in the user's ApplicationData
    ''' folder. The user ends up logged out with the login tab (index 0) selected when the file is
    ''' missing, the saved session key is empty, or the server reply has a state other than "1".
    ''' Only an OK reply with state "1" logs the user in and connects to the hub.
    ''' </summary>
    Private Sub LogUserIn()

        ' SharedVM is set on every path, also when the session check fails or throws, because
        ' themeChanged and DocumentClosing both read SharedCode.SharedVM.
        SharedCode.SharedVM = TryCast(Me.FindResource("MyViewModelInstance"), VM_Main)

        ' Makes sure the application folder exists, so a later write of the activation file into
        ' it does not fail for a missing directory.
        If System.IO.Directory.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\Masterkey") Then
        Else
            'create MasterKey folder
            System.IO.Directory.CreateDirectory(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\Masterkey")
        End If

        'this is the activation file and is going to run every single time
        If System.IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\Masterkey\activationR3.txt") Then
            'open the file and check the Masterkey user details
            Try
                ' Fields are split on "|##|"; index 0 is not read, and indexes 1 to 3 are the
                ' username, password and session key, each passed through DecryptData. A file with
                ' fewer than four fields throws, and the Catch below shows the message in a
                ' message box.
                Dim activationContents As String = System.IO.File.ReadAllText(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\Masterkey\activationR3.txt")
                Dim activationContentsArray() As String = Split(activationContents, "|##|")
                Dim ENCR As New EncryptStr("MasterKey")
                Dim loginfile As New UsersLoginInfo
                loginfile.username = ENCR.DecryptData(activationContentsArray(1))
                loginfile.password = ENCR.DecryptData(activationContentsArray(2))
                loginfile.sessionKey = ENCR.DecryptData(activationContentsArray(3))

                ' An empty session key is treated the same as no activation file.
                If loginfile.sessionKey <> "" Then
                    ' The session key goes in a request header, and .Result waits synchronously
                    ' for the reply, so the constructor does not go on until the server answers or
                    ' the request fails.
                    Using client As New HttpClient()
                        client.DefaultRequestHeaders.Add("sessionKey", loginfile.sessionKey)

                        Dim response As HttpResponseMessage = client.GetAsync(mkAPIAddress & "/mk3/mk-version/Get-current-mk-version-message?versionKey=78b87ccc-2090-4E06-8254-0E186358823F").Result
                        ' Any status other than OK leaves LoggedIn untouched. No login tab is
                        ' selected in that case either.
                        If response.StatusCode = HttpStatusCode.OK Then
                            ' The reply body is read as an MK_Version; its state field decides the
                            ' result: "1" accepts the stored session, and any other value drops to
                            ' the logged-out state.
                            Dim versionReply = Newtonsoft.Json.JsonConvert.DeserializeObject(Of MK_Version)(response.Content.ReadAsStringAsync().Result)
                            If versionReply.state = "1" Then
                                Dim oVM As Object = Me.FindResource("MyViewModelInstance")
                                If oVM IsNot Nothing Then
                                    Dim VM As VM_Main = TryCast(oVM, VM_Main)
                                    If VM IsNot Nothing Then
                                        VM.Mk_Credentials.SessionToken = loginfile.sessionKey
                                        VM.Mk_Credentials.UserEmail = loginfile.username
                                        VM.Mk_Credentials.UserPassword = loginfile.password

                                        ' Tab index 1 is chosen once logged in, and the hub
                                        ' connection reuses the same session key that the version
                                        ' check accepted.
                                        VM.LoggedIn = True
                                        VM.SelectedTabIndex = 1

                                        connect2SignalRHub(loginfile.sessionKey)
                                        SharedCode.LoggedInDomainEmail = loginfile.username
                                    End If
                                End If

                            Else
                                ' The server answered but rejected the session, so the credentials
                                ' prompt is shown on tab 0.
                                Dim oVM As Object = Me.FindResource("MyViewModelInstance")
                                If oVM IsNot Nothing Then
                                    Dim VM As VM_Main = TryCast(oVM, VM_Main)
                                    If VM IsNot Nothing Then
                                        VM.LoggedIn = False
                                        VM.Mk_Credentials.Message = "Please enter your MasterKey credentials To login."
                                        VM.SelectedTabIndex = 0
                                        SharedCode.SharedVM = VM
                                    End If
                                End If
                            End If
                        End If
                    End Using
                Else
                    Dim oVM As Object = Me.FindResource("MyViewModelInstance")
                    If oVM IsNot Nothing Then
                        Dim VM As VM_Main = TryCast(oVM, VM_Main)
                        If VM IsNot Nothing Then
                            VM.LoggedIn = False
                            VM.Mk_Credentials.Message = "Please enter your MasterKey credentials To login."
                            VM.SelectedTabIndex = 0
                            SharedCode.SharedVM = VM
                        End If
                    End If
                End If
            Catch ex As Exception
                ' File, decryption, network and parsing errors all end here; they are shown to the
                ' user instead of logged, and no login state is set on this path.
                MsgBox(ex.Message)
            End Try
        Else
            ' No activation file: the user has to log in by hand from tab 0.
            Dim oVM As Object = Me.FindResource("MyViewModelInstance")
            If oVM IsNot Nothing Then
                Dim VM As VM_Main = TryCast(oVM, VM_Main)
                If VM IsNot Nothing Then
                    VM.LoggedIn = False
                    VM.Mk_Credentials.Message = "Please enter your MasterKey credentials To login."
                    VM.SelectedTabIndex = 0
                    SharedCode.SharedVM = VM
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Has the shape of a SignalR HubConnection.Closed handler. The exception is Nothing when the
    ''' connection closed without an error, so ?. keeps the message blank in that case. A completed
    ''' Task is returned because the handler must return a Task and has nothing left to await.
    ''' </summary>
    Private Function HubConnection_Closed(ByVal exception As System.Exception) As System.Threading.Tasks.Task
        System.Windows.Forms.MessageBox.Show(String.Format("Connection closed: {0}", exception?.Message))
        Return System.Threading.Tasks.Task.CompletedTask
    End Function


#End Region

End Class
