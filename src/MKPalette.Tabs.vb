' Handles tab changes and the refresh button on the palette. Selecting a tab recolours the old and
' new tab headers and sets the tab control's margins. Depending on the tab index, it then fetches
' the company specification summary over HTTP, loads the selected specification's detail, builds
' the treeViewNZBC tree, or creates a WebView2 browser once. State lives in the view model found
' under the resource key "MyViewModelInstance", in SharedVM, and in flags such as
' SpecGUIDHasChanged and the two browser-initialised fields, so each costly load runs only when
' its flag or missing data calls for it. The refresh handler reconnects the SignalR hub if needed,
' writes a snap file, reloads the specification detail and then raises a Revit external event.
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Runtime.CompilerServices
Imports System.Security
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events
Imports DevExpress
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpo.DB.Helpers
Imports irdi.JWT
Imports irdi.JWT.UnixEpochDateTimeConverter
Imports IWshRuntimeLibrary
Imports Microsoft.AspNetCore.Http.Connections
Imports Microsoft.AspNetCore.SignalR.Client
Imports Microsoft.Web.WebView2.Core
Imports MS.Internal
Imports Newtonsoft.Json
Imports Syncfusion.SfGrid.WPF
Imports Syncfusion.UI.Xaml.Grid
Imports Syncfusion.UI.Xaml.TreeView
Imports Syncfusion.UI.Xaml.TreeView.Engine
Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports system.windows.media

Partial Public Class MKPalette
    Inherits UserControl
    Implements IDockablePaneProvider

    ''' <summary>
    ''' Runs on every tab change. Index 1 shows the specification list, 2 the selected
    ''' specification's detail, 4 the treeViewNZBC tree, and 5 and 6 embedded browsers. Indexes 0, 3
    ''' and any others fall to the final branch, which only clears the label and search flags. Any
    ''' exception is shown to the user instead of escaping this Async Sub, where no caller could
    ''' catch it.
    ''' </summary>
    Private Async Sub mk_Tabs_SelectionChanged(sender As Object, e As TabControlSelectionChangedEventArgs) Handles mk_Tabs.SelectionChanged
        Try


            ' Highlights the newly selected header, then returns the previous one to its normal
            ' colour.
            setTabTextColor(e.NewSelectedItem, True)
            setTabTextColor(e.OldSelectedItem, False)
            If e.NewSelectedIndex = 1 Then
                ' Thickness is left, top, right, bottom. This tab uses 32 on top and 84 below; the
                ' detail tab uses 74 on top, tab 4 and the default branch use 42 below, and the
                ' browser tabs use 10.
                Me.mk_Tabs.Margin = New Thickness(10, 32, 10, 84)
                ' FindResource throws when the key is missing, so that case reaches the outer
                ' Catch; the checks below only cover a resource that is Nothing or of another
                ' type.
                Dim O As Object = FindResource("MyViewModelInstance")
                If Not O Is Nothing Then
                    Dim VM_Main As VM_Main = TryCast(O, VM_Main)
                    If Not VM_Main Is Nothing Then
                        VM_Main.PBarVisibility = System.Windows.Visibility.Visible
                        VM_Main.Status = "Getting Company Specifications"
                        VM_Main.SpecSearch = True
                        VM_Main.SpecDetailSearch = False
                        SharedVM.StatusBarViz = System.Windows.Visibility.Visible
                        ' The summary is downloaded only while none is stored, so later visits
                        ' reuse it and only rebuild the top label.
                        If VM_Main.Mk_SpecSummary Is Nothing Then
                            Using client As New HttpClient()

                                ' Add a new Request Message
                                client.DefaultRequestHeaders.Add("sessionKey", VM_Main.Mk_Credentials.SessionToken)

                                Dim summaryRetrieved As NS_SpecSummary.SpecSummary = Nothing

                                Try

                                    ' A failed request or unreadable JSON is swallowed and leaves
                                    ' summaryRetrieved as Nothing, which the retry loop below
                                    ' treats as a failure.
                                    summaryRetrieved = Await client.GetFromJsonAsync(Of NS_SpecSummary.SpecSummary)(mkAPIAddress & "/mk3/specs-summary?versionKey=" & VM_Main.Mk_Credentials.VersionKey)

                                Catch ex As Exception
                                End Try
                                If summaryRetrieved Is Nothing Then
                                    ' Each pass waits one second and then retries with a fresh
                                    ' client. The check sits at the top of each pass, so after a
                                    ' failed first try there are up to five more requests: six in
                                    ' all, with about five seconds of waiting. A success on the
                                    ' last pass simply ends the loop.
                                    For i = 0 To 4
                                        If summaryRetrieved Is Nothing Then
                                            Await Task.Delay(1000)
                                        Else
                                            Exit For
                                        End If

                                        Using client2 As New HttpClient()
                                            client2.DefaultRequestHeaders.Add("sessionKey", VM_Main.Mk_Credentials.SessionToken)
                                            Try
                                                summaryRetrieved = Await client2.GetFromJsonAsync(Of NS_SpecSummary.SpecSummary)(mkAPIAddress & "/mk3/specs-summary?versionKey=" & VM_Main.Mk_Credentials.VersionKey)
                                            Catch ex As Exception
                                            End Try
                                        End Using
                                    Next
                                End If

                                ' A state of "1" counts as success. Any other state logs the user
                                ' out, shows the server's message and returns to tab 0. With no
                                ' answer after the retries, the summary stays unset for the next visit.
                                If summaryRetrieved IsNot Nothing AndAlso summaryRetrieved.state = "1" Then
                                    ' Storing the summary here is what makes later visits skip the
                                    ' download.
                                    VM_Main.Mk_SpecSummary = summaryRetrieved
                                    VM_Main.Mk_Credentials.KeynoteDisplayPrefID = summaryRetrieved.data.keynoteDisplayPrefID
                                    VM_Main.Mk_Credentials.KeynoteDisplayExceptions = summaryRetrieved.data.keynoteDisplayExceptions
                                    populateCompanySpecTree(VM_Main)
                                ElseIf summaryRetrieved IsNot Nothing Then
                                    VM_Main.LoggedIn = False
                                    ' The server's message title and description are joined with a
                                    ' blank line between them.
                                    VM_Main.Mk_Credentials.Message = summaryRetrieved.message.title & vbCrLf & vbCrLf & summaryRetrieved.message.desc
                                    VM_Main.SelectedTabIndex = 0
                                End If

                            End Using
                        Else
                            Dim SpecList = VM_Main.Mk_SpecSummary.data.specData.ToList()
                            ' The label uses the practice name of the first specification whose
                            ' type is "Internal"; with none, the name is left blank.
                            Dim practiceName = SpecList.Where(Function(x) x.spectype = "Internal").FirstOrDefault()?.practiceName
                            ' With no Internal entry, the label reads just " - Specifications".
                            VM_Main.TopLabel = practiceName & " - Specifications"

                        End If
                        ' This status and the hidden progress bar are set whether the summary
                        ' loaded, failed or came from the stored copy.
                        VM_Main.Status = "Double click Specification to select."
                        VM_Main.PBarVisibility = System.Windows.Visibility.Hidden
                    End If
                End If
            ElseIf e.NewSelectedIndex = 2 Then
                Me.mk_Tabs.Margin = New Thickness(10, 74, 10, 84)
                ' A fetch is considered only when arriving from tab 0 or 1. Coming from any other
                ' tab only restores the label and sync status from data already loaded.
                If e.OldSelectedIndex = 1 Or e.OldSelectedIndex = 0 Then

                    Dim O As Object = FindResource("MyViewModelInstance")
                    If Not O Is Nothing Then
                        Dim VM_Main As VM_Main = TryCast(O, VM_Main)
                        If Not VM_Main Is Nothing Then
                            VM_Main.SpecSearch = False
                            VM_Main.SpecDetailSearch = True
                            SharedVM.StatusBarViz = System.Windows.Visibility.Visible
                            ' With no specification chosen, the user is sent back to the list tab
                            ' instead.
                            If VM_Main.SelectedSpecGUID = "" Then
                                VM_Main.SelectedTabIndex = 1
                            Else

                                ' The flag is cleared before awaiting the load, so re-entering
                                ' this tab while the load runs does not start a second one for the
                                ' same selection.
                                If SpecGUIDHasChanged Then
                                    SpecGUIDHasChanged = False
                                    VM_Main.PBarVisibility = System.Windows.Visibility.Visible
                                    VM_Main.Status = "Getting selected specification data"
                                    Await VM_Main.GenerateSpecDetailSource()

                                    ' SpecDataRoot can still be Nothing after the load, so the
                                    ' label is replaced only when data exists.
                                    If Not VM_Main.SpecDataRoot Is Nothing Then
                                        VM_Main.TopLabel = VM_Main.SpecDataRoot.data.specData.specification.projectName & " - " & VM_Main.SpecDataRoot.data.specData.specification.specificationName
                                    End If

                                    VM_Main.PBarVisibility = System.Windows.Visibility.Hidden
                                    ' The status text follows IsUpToDate after the load completes.
                                    If VM_Main.IsUpToDate = False Then
                                        VM_Main.Status = "MasterKey and Revit are out of Sync"
                                    Else
                                        VM_Main.Status = "MasterKey and Revit are in Sync"
                                    End If
                                Else

                                    If Not VM_Main.SpecDataRoot Is Nothing Then
                                        VM_Main.TopLabel = VM_Main.SpecDataRoot.data.specData.specification.projectName & " - " & VM_Main.SpecDataRoot.data.specData.specification.specificationName
                                    End If

                                    If VM_Main.IsUpToDate = False Then
                                        VM_Main.Status = "MasterKey and Revit are out of Sync"
                                    Else
                                        VM_Main.Status = "MasterKey and Revit are in Sync"
                                    End If

                                End If


                            End If

                        End If
                    End If
                Else
                    Dim O As Object = FindResource("MyViewModelInstance")
                    If Not O Is Nothing Then
                        Dim VM_Main As VM_Main = TryCast(O, VM_Main)
                        If Not VM_Main Is Nothing Then
                            VM_Main.SpecSearch = False
                            VM_Main.SpecDetailSearch = True
                            ' In this path the label is set before the empty-GUID check.
                            If Not VM_Main.SpecDataRoot Is Nothing Then
                                VM_Main.TopLabel = VM_Main.SpecDataRoot.data.specData.specification.projectName & " - " & VM_Main.SpecDataRoot.data.specData.specification.specificationName
                            End If

                            ' Unlike the branch above, the sync status below is still written even
                            ' when the user is redirected to tab 1.
                            If VM_Main.SelectedSpecGUID = "" Then
                                VM_Main.SelectedTabIndex = 1
                            End If

                            If VM_Main.IsUpToDate = False Then
                                VM_Main.Status = "MasterKey and Revit are out of Sync"
                            Else
                                VM_Main.Status = "MasterKey and Revit are in Sync"
                            End If

                        End If
                    End If
                End If
            ElseIf e.NewSelectedIndex = 4 Then
                ' NZBC Search
                If Not SharedVM Is Nothing Then
                    SharedVM.TopLabel = ""

                    SharedVM.SpecSearch = False
                    SharedVM.SpecDetailSearch = False

                    SharedVM.Status = "Double click NZBC document to navigate to web page."
                    SharedVM.StatusBarViz = System.Windows.Visibility.Visible
                End If
                Me.mk_Tabs.Margin = New Thickness(10, 32, 10, 42)

                Dim O As Object = FindResource("MyViewModelInstance")
                If Not O Is Nothing Then
                    Dim VM_Main As VM_Main = TryCast(O, VM_Main)
                    If Not VM_Main Is Nothing Then
                        ' The tree is generated only while it has no nodes, so the first visit
                        ' builds it and later visits reuse it.
                        If Me.treeViewNZBC.Nodes.Count < 1 Then
                            VM_Main.GenerateNZBCDataSource(VM_Main)
                        End If
                    End If
                End If

            ElseIf e.NewSelectedIndex = 5 Then

                SharedVM.TopLabel = ""

                SharedVM.SpecSearch = False
                SharedVM.SpecDetailSearch = False

                ' Both browser tabs collapse the status bar and use a bottom margin of 10.
                SharedVM.StatusBarViz = System.Windows.Visibility.Collapsed

                Me.mk_Tabs.Margin = New Thickness(10, 32, 10, 10)

                ' The WebView2 environment is created on the first visit only. Both browsers share
                ' one user data folder under the local application data directory.
                ' EnsureCoreWebView2Async must finish before CoreWebView2 is touched, since that
                ' property is Nothing until then.
                If _webBrowserInitialized = False Then
                    Dim env = Await CoreWebView2Environment.CreateAsync(Nothing,
                        System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + "\Dortedex\MK3\webView2Data")
                    Await webview1.EnsureCoreWebView2Async(env)

                    webview1.Source = New Uri("http://mobile.example/mobile2")
                    webview1.CoreWebView2.Settings.AreDevToolsEnabled = False
                    ' The flag is set only after initialisation succeeds, so if any step throws,
                    ' the next visit tries again.
                    _webBrowserInitialized = True
                End If


            ElseIf e.NewSelectedIndex = 6 Then
                SharedVM.TopLabel = ""

                SharedVM.SpecSearch = False
                SharedVM.SpecDetailSearch = False

                SharedVM.StatusBarViz = System.Windows.Visibility.Collapsed

                Me.mk_Tabs.Margin = New Thickness(10, 32, 10, 10)

                ' Same once-only pattern as the browser above, with its own flag and the same data
                ' folder.
                If _webBrowserMasterBIMInitialized = False Then
                    Dim env = Await CoreWebView2Environment.CreateAsync(Nothing,
                        System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + "\Dortedex\MK3\webView2Data")
                    Await webview2.EnsureCoreWebView2Async(env)

                    webview2.Source = New Uri("https://bim.dortedex.co.nz/schema-browser/nze")
                    webview2.CoreWebView2.Settings.AreDevToolsEnabled = False

                    ' This hides the scrollbars on the page's root element, once each page
                    ' has loaded, since setting Source only starts the navigation.
                    Dim script As String = "document.documentElement.style.overflow = 'hidden';"
                    ' The handler is added inside the once-only guard, so it is attached a single
                    ' time yet runs after every navigation of this browser, not just the first.
                    AddHandler webview2.NavigationCompleted, Async Sub(s, a) Await webview2.ExecuteScriptAsync(script)

                    _webBrowserMasterBIMInitialized = True
                End If

            Else

                If Not SharedVM Is Nothing Then
                    SharedVM.TopLabel = ""

                    SharedVM.SpecSearch = False
                    SharedVM.SpecDetailSearch = False
                End If
                Me.mk_Tabs.Margin = New Thickness(10, 32, 10, 42)

            End If

        Catch ex As Exception
            ' Shows the message followed directly by the stack trace, with no separator between
            ' them.
            MsgBox(ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the selected specification on demand. Reconnection failures are ignored so the
    ''' local refresh still runs.
    ''' </summary>
    Private Async Sub Btn_Refresh_ItemClick(sender As Object, e As ItemClickEventArgs)
        Try
            If Me.signalRCon.State <> HubConnectionState.Connected Then
                Await Me.signalRCon.StartAsync()
            End If
        Catch ex As Exception
        End Try

        Dim O As Object = FindResource("MyViewModelInstance")
        If Not O Is Nothing Then
            Try

                ' ManRefresh is set before any work begins, marking this refresh as started by the
                ' user.
                ManRefresh = True
                Dim VM_Main As VM_Main = TryCast(O, VM_Main)
                VM_Main.PBarVisibility = System.Windows.Visibility.Visible
                Try

                    Dim jsonUtils As New MKJsonUtils
                    ' A failed snap export is logged but does not stop the reload below.
                    jsonUtils.ExportSnapFile(SharedVM.SelectedSpecGUID)

                Catch ex As Exception
                    Logger(ex.Message & ex.StackTrace)
                End Try
                'waiting for refresh to finish
                Await VM_Main.GenerateSpecDetailSource()
                ' Raised only after the detail data has been regenerated, so the handler, which
                ' Revit runs later in its own API context, works on the new data.
                extEventReloadSpec.Raise()
                VM_Main.PBarVisibility = System.Windows.Visibility.Hidden

            Catch ex As Exception
                ' Failures here are logged rather than shown, unlike the tab handler's message
                ' box.
                Logger(ex.Message & ex.StackTrace)
            End Try
        End If
    End Sub

End Class
