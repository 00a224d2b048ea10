' Builds and filters the trees of the MKPalette dockable pane, and handles picking a specification
' from the summary tree. populateCompanySpecTree turns the view model's spec records into a
' summary tree. A double-click on a spec leaf stores the choice on SharedVM and raises an external
' event that changes the document's specification. The two token editors narrow the trees by
' case-insensitive title matches. The view model is looked up as the resource
' "MyViewModelInstance", and each tree keeps an unfiltered snapshot so that clearing an editor
' restores the full tree.
Imports System.Collections.ObjectModel
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExternalService
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events
Imports DevExpress.Xpf.Editors
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Syncfusion.UI.Xaml.TreeView

Imports System.IO.Compression
Imports System.Windows.Markup
Imports Syncfusion.UI.Xaml.Grid
Imports CyviZo.NS_SpecSummary
Imports System.Text.Json


Partial Public Class MKPalette
    Inherits System.Windows.Controls.UserControl
    Implements IDockablePaneProvider



    ''' <summary>
    ''' Builds the tree as root, then status (Being Edited, Completed, Shared), then project, then
    ''' spec leaves that carry MkData. Shared adds a practice level above project. Any exception is
    ''' logged and leaves the tree as it was.
    ''' </summary>
    Private Sub populateCompanySpecTree(myViewModel As VM_Main)
        ' Everything is built in a local collection and only handed to the view model at the end,
        ' so a failure part way through never publishes a half-built tree.
        Try
            'Populate Spec Summary Tree Data
            Dim MkNodeInfo_SpecSummary As ObservableCollection(Of NodeData_SpecSummary) = New ObservableCollection(Of NodeData_SpecSummary)

            ' OrderBy is stable and GroupBy keeps the order of first appearance, so projects come
            ' out alphabetically and specs within a project keep their source order; for example,
            ' projects "B", "A", "B" yield groups A then B, with B's two specs in their original
            ' order.
            Dim groupEditData_projectName = myViewModel.Mk_SpecSummary.data.specData.ToList.Where(Function(e) e.spectype = "Internal" AndAlso e.specStatus = "Editing").OrderBy(Function(e) e.projectName).ToList.GroupBy(Function(e) e.projectName)
            ' Same selection as the Being Edited groups, but for Internal specs whose status is
            ' "Complete".
            Dim groupCompleteData_projectName = myViewModel.Mk_SpecSummary.data.specData.ToList.Where(Function(e) e.spectype = "Internal" AndAlso e.specStatus = "Complete").OrderBy(Function(e) e.projectName).ToList.GroupBy(Function(e) e.projectName)

            'Update Top Text
            Dim perData_practice As String = myViewModel.Mk_SpecSummary.data.specData.ToList.Where(Function(d) d.spectype = "Internal").FirstOrDefault?.practiceName
            ' When no Internal spec exists, the practice name is left blank.
            myViewModel.TopLabel = perData_practice & " - Specifications"

            'Create Node Data for TreeView
            Dim specNode_specSummary As New NodeData_SpecSummary With {.Id = Guid.NewGuid().ToString(), .Title = "Specifications (Double click to select and Link Specifications)", .SubNodes = New ObservableCollection(Of NodeData_SpecSummary), .ParentNode = Nothing, .Level = 0}
            ' The root is the collection's only top-level item; every other node hangs below it
            ' through SubNodes, with ParentNode holding the parent's Id.
            MkNodeInfo_SpecSummary.Add(specNode_specSummary)

            ' The three status nodes are added unconditionally, so they appear even when no spec
            ' falls under them.
            Dim specNode_SpecEdit As New NodeData_SpecSummary With {.Id = Guid.NewGuid().ToString(), .Title = "Being Edited", .SubNodes = New ObservableCollection(Of NodeData_SpecSummary), .ParentNode = specNode_specSummary.Id, .Level = 1}
            specNode_specSummary.SubNodes.Add(specNode_SpecEdit)
            Dim specNode_SpecComplete As New NodeData_SpecSummary With {.Id = Guid.NewGuid().ToString(), .Title = "Completed", .SubNodes = New ObservableCollection(Of NodeData_SpecSummary), .ParentNode = specNode_specSummary.Id, .Level = 1}
            specNode_specSummary.SubNodes.Add(specNode_SpecComplete)
            Dim specNode_SpecShared As New NodeData_SpecSummary With {.Id = Guid.NewGuid().ToString(), .Title = "Shared", .SubNodes = New ObservableCollection(Of NodeData_SpecSummary), .ParentNode = specNode_specSummary.Id, .Level = 1}
            specNode_specSummary.SubNodes.Add(specNode_SpecShared)


            For Each itm In groupEditData_projectName
                Dim projectNode_SpecSummary As New NodeData_SpecSummary With {.Id = Guid.NewGuid().ToString(), .Title = itm.Key.ToString(), .SubNodes = New ObservableCollection(Of NodeData_SpecSummary), .ParentNode = specNode_SpecEdit.Id, .Level = 2}

                For Each itmSpecData In itm
                    ' Only these leaf nodes get MkData and no SubNodes collection; the
                    ' double-click handler relies on MkData to tell a spec from a grouping node.
                    Dim specItem As New NodeData_SpecSummary With {.Id = Guid.NewGuid().ToString(), .Title = itmSpecData.specificationName, .MkData = itmSpecData, .ParentNode = projectNode_SpecSummary.Id, .Level = 3}
                    projectNode_SpecSummary.SubNodes.Add(specItem)
                Next
                specNode_SpecEdit.SubNodes.Add(projectNode_SpecSummary)
            Next

            For Each itm In groupCompleteData_projectName
                Dim projectNode_SpecSummary As New NodeData_SpecSummary With {.Id = Guid.NewGuid().ToString(), .Title = itm.Key.ToString(), .SubNodes = New ObservableCollection(Of NodeData_SpecSummary), .ParentNode = specNode_SpecComplete.Id, .Level = 2}

                For Each itmSpecData In itm
                    Dim specItem As New NodeData_SpecSummary With {.Id = Guid.NewGuid().ToString(), .Title = itmSpecData.specificationName, .MkData = itmSpecData, .ParentNode = projectNode_SpecSummary.Id, .Level = 3}
                    projectNode_SpecSummary.SubNodes.Add(specItem)
                Next
                specNode_SpecComplete.SubNodes.Add(projectNode_SpecSummary)
            Next

            'Add Shared nodes
            Dim groupSharedData_Practice = myViewModel.Mk_SpecSummary.data.specData.ToList.Where(Function(e) e.spectype = "External" AndAlso e.specStatus = "Editing").OrderBy(Function(e) e.practiceName).ToList.GroupBy(Function(e) e.practiceName)
            For Each itmPractice In groupSharedData_Practice
                ' The practice node sits between Shared and the project nodes and, unlike the
                ' other grouping nodes, is given no Level.
                Dim companyNode_SpecSummary As New NodeData_SpecSummary With {.Id = Guid.NewGuid().ToString(), .Title = itmPractice.Key.ToString(), .SubNodes = New ObservableCollection(Of NodeData_SpecSummary), .ParentNode = specNode_SpecShared.Id}
                specNode_SpecShared.SubNodes.Add(companyNode_SpecSummary)

                ' Looks the current practice group up again by its first record's practice name,
                ' then regroups its records by project and sorts the projects by name.
                Dim groupSharedData_projectName = groupSharedData_Practice.Where(Function(e) e.First.practiceName = itmPractice.Key.ToString).FirstOrDefault.ToList.GroupBy(Function(e) e.projectName).OrderBy(Function(e) e.Key)

                For Each itmProject In groupSharedData_projectName
                    Dim projectNode_SpecSummary As New NodeData_SpecSummary With {.Id = Guid.NewGuid().ToString(), .Title = itmProject.Key.ToString(), .Level = 2, .SubNodes = New ObservableCollection(Of NodeData_SpecSummary), .ParentNode = companyNode_SpecSummary.Id}


                    For Each itmSpecData In itmProject
                        Dim specItem As New NodeData_SpecSummary With {.Id = Guid.NewGuid().ToString(), .Title = itmSpecData.specificationName, .MkData = itmSpecData, .ParentNode = projectNode_SpecSummary.Id, .Level = 3}
                        projectNode_SpecSummary.SubNodes.Add(specItem)
                    Next
                    companyNode_SpecSummary.SubNodes.Add(projectNode_SpecSummary)
                Next
            Next

            ' Assigning the new collection replaces what the bound tree shows; this method does
            ' not set MkNodeInfo_SpecSummaryUnFiltered.
            myViewModel.MkNodeInfo_SpecSummary = MkNodeInfo_SpecSummary
            ' Expanding after the assignment makes every status, practice and project node open on
            ' the new data.
            treeView.ExpandAll()

        Catch ex As Exception
            Logger(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub


    Private Sub devExpress_Tokin_Initialized(sender As Object, e As EventArgs)

    End Sub


    Private Sub txtBox_StatusBar_Initialized(sender As Object, e As EventArgs)
    End Sub


    Private Sub treeView_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)


        Try
            ' With nothing selected, this yields Nothing and the next line throws, which the Catch
            ' turns into a handled event.
            Dim myTreeNode As NodeData_SpecSummary = CType(CType(sender, SfTreeView).SelectedItem, NodeData_SpecSummary)
            ' Only spec leaves carry MkData, so double-clicking the root, a status, a practice or
            ' a project node just marks the event handled.
            If myTreeNode.MkData IsNot Nothing Then
                Dim myViewModel As Object = FindResource("MyViewModelInstance")
                If myViewModel IsNot Nothing Then

                    ' Without edit permission, the handler returns before any prompt or state
                    ' change.
                    Dim hasPermission = doYouHavePermissiontoEditPInfo()
                    If Not hasPermission Then
                        Exit Sub
                    End If

                    ' This combined name is compared with the current keynote table's display
                    ' name; for example, project "Tower A" and spec "Arch" give "Tower A - Arch".
                    Dim newSpec As String = myTreeNode.MkData.projectName & " - " & myTreeNode.MkData.specificationName
                    ' Reads the keynote table's external reference for the active document to
                    ' learn which specification it currently loads.
                    Dim extRef As ExternalResourceReference = KeynoteTable.GetKeynoteTable(SharedUIApplication.ActiveUIDocument.Document).GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable)
                    ' A warning is shown only when the current reference uses one of the three
                    ' MasterKey path prefixes and names a different specification; any other
                    ' reference switches without a prompt.
                    If extRef.InSessionPath.StartsWith("MasterKey ver 2://") Then
                        ' Replace strips every ".txt", so a current display name of "Tower A -
                        ' Arch.txt" matches "Tower A - Arch" and no warning is shown.
                        If extRef.GetResourceShortDisplayName.Replace(".txt", "") <> newSpec Then
                            If System.Windows.Forms.MessageBox.Show("This will Orphan all previous MasterKey Keynotes.  Are you sure you want to contine?", "Change Masterspec Specification.", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Warning) = System.Windows.Forms.DialogResult.Cancel Then Exit Sub
                        End If
                    ElseIf extRef.InSessionPath.StartsWith("MasterKey ver 3://") Then
                        If extRef.GetResourceShortDisplayName.Replace(".txt", "") <> newSpec Then
                            If System.Windows.Forms.MessageBox.Show("This will Orphan all previous MasterKey Keynotes.  Are you sure you want to contine?", "Change Masterspec Specification.", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Warning) = System.Windows.Forms.DialogResult.Cancel Then Exit Sub
                        End If
                    ElseIf extRef.InSessionPath.StartsWith("MasterKey ver 4://") Then
                        If extRef.GetResourceShortDisplayName.Replace(".txt", "") <> newSpec Then
                            If System.Windows.Forms.MessageBox.Show("This will Orphan all previous MasterKey Keynotes.  Are you sure you want to contine?", "Change Masterspec Specification.", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Warning) = System.Windows.Forms.DialogResult.Cancel Then Exit Sub
                        End If

                    End If

                    ' The selection is stored on shared state before Raise, because Raise only
                    ' queues the external event for Revit to run later.
                    SharedVM.SelectedSpecGUID = myTreeNode.MkData.specGUID


                    ' ProjectName gets the combined project and spec name, and ProjectGUID gets
                    ' the spec's GUID, not a project GUID.
                    Dim myCompanyInfo = New Cl_SelectedProject With {.ProjectName = newSpec, .CompanyGUID = myTreeNode.MkData.practiceGUID, .CompanyName = myTreeNode.MkData.practiceName, .ProjectGUID = myTreeNode.MkData.specGUID}
                    SharedVM.SelectedProjectInfo = myCompanyInfo


                    ' Queues the spec-change external event, which Revit runs in its own API
                    ' context after this handler returns.
                    extEventChangeSpec.Raise()
                End If

            Else
                e.Handled = True
            End If
        Catch ex As Exception
            ' Any failure in the steps above ends silently with the event marked handled.
            e.Handled = True
        End Try

    End Sub
    Private Sub devExpress_Tokin2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles devExpress_Tokin2.EditValueChanged


        ' A Nothing value means the detail token editor was cleared, so every token is dropped at
        ' once.
        If e.NewValue Is Nothing Then
            tokenListSpecDetail.Clear()
            Dim myViewModel As Object = FindResource("MyViewModelInstance")
            If myViewModel IsNot Nothing Then
                ' Puts back the snapshot taken by the first filtering pass in
                ' tokenEditorBehavior2_TokensChanged.
                TryCast(myViewModel, VM_Main).MkNodeInfo_SpecDetail = TryCast(myViewModel, VM_Main).MkNodeInfo_SpecDetailUnFiltered

            End If
        End If

    End Sub
    Private Sub tokenEditorBehavior2_TokensChanged(sender As Object, e As TokensChangedEventArgs) Handles tokenEditorBehavior2.TokensChanged
        Try
            ' Only the first added token is recorded, lower-cased; when none were added, Item(0)
            ' throws and the empty Catch ignores it.
            tokenListSpecDetail.Add(e.AddedTokens.Item(0).ToString.ToLower)
        Catch ex As Exception

        End Try
        Try
            ' Removes the first matching entry for the first removed token; as above, an event
            ' with no removals throws and is ignored.
            tokenListSpecDetail.Remove(e.RemovedTokens.Item(0).ToString.ToLower)
        Catch ex As Exception

        End Try

        Dim myViewModel As Object = FindResource("MyViewModelInstance")
        If myViewModel IsNot Nothing Then
            Dim myVM As VM_Main = TryCast(myViewModel, VM_Main)

            ' The first filtering pass snapshots the tree as it stands; later passes keep using
            ' that snapshot as the full tree.
            If myVM.MkNodeInfo_SpecDetailUnFiltered Is Nothing Then
                myVM.MkNodeInfo_SpecDetailUnFiltered = myVM.MkNodeInfo_SpecDetail
            End If

            ' Every change starts again from the full tree, so removing a token widens the result
            ' instead of filtering an already narrowed one.
            myVM.MkNodeInfo_SpecDetail = myVM.MkNodeInfo_SpecDetailUnFiltered

            If tokenListSpecDetail.Count > 0 Then

                ' The result of each token is assigned back to MkNodeInfo_SpecDetail, and the next
                ' token iterates that result, so several tokens narrow the tree together.
                For Each tItm In tokenListSpecDetail
                    Dim newFilteredNodes As New List(Of NodeData_SpecDetail)
                    Dim newFilteredNodesAll As New List(Of NodeData_SpecDetail)
                    ' Only the top-level nodes are visited here; deeper matches are left to
                    ' filterSpecDetailSubNodes.
                    For Each uItm In myVM.MkNodeInfo_SpecDetail

                        ' Both sides are lower-cased, so the match ignores case; for example, the
                        ' token "door" matches the title "Wood Doors".
                        If uItm.Title.ToString.ToLower.Contains(tItm) Then
                            ' The match is copied with a fresh, empty SubNodes collection, so it
                            ' shows without its original children.
                            Dim tItm2 As New NodeData_SpecDetail With {.Number = uItm.Number, .Title = uItm.Title, .LineTwoText = uItm.LineTwoText, .DetailNoteViz = uItm.DetailNoteViz, .NodeStyle = uItm.NodeStyle, .UpToDate = uItm.UpToDate, .IsSoftDeleted = uItm.IsSoftDeleted, .pNodeNumber = uItm.pNodeNumber, .MkRawNodeData = uItm.MkRawNodeData, .cl_kn_NextGenDoc = uItm.cl_kn_NextGenDoc, .SubNodes = New ObservableCollection(Of NodeData_SpecDetail)}
                            newFilteredNodes.Add(tItm2)
                        End If

                        'Find subclassifications
                        filterSpecDetailSubNodes(tItm, uItm, newFilteredNodes, newFilteredNodesAll)

                        ' Every visited node goes into the lookup list used below to find a
                        ' match's parent, whether or not it matched.
                        newFilteredNodesAll.Add(uItm)
                    Next

                    Dim MkNodeInfo_SpecDetail As ObservableCollection(Of NodeData_SpecDetail) = New ObservableCollection(Of NodeData_SpecDetail)

                    ' Rebuilds a tree in which each match sits under a copy of its parent; matches
                    ' with no pNodeNumber, or whose parent is not in the lookup list, are left
                    ' out.
                    For Each itm In newFilteredNodes

                        If itm.pNodeNumber IsNot Nothing Then
                            Dim parentNumber As String = itm.pNodeNumber
                            ' The "ProjectKeynote" marker is turned into the number that
                            ' formatCaseString gives for "Project Keynotes" before the parent is
                            ' looked up.
                            If itm.pNodeNumber = "ProjectKeynote" Then
                                parentNumber = CStr(formatCaseString("Project Keynotes"))
                            End If
                            Dim parentMatch = (From n In newFilteredNodesAll Where parentNumber = n.Number).FirstOrDefault

                            If parentMatch IsNot Nothing Then
                                ' Reuses a parent copy already in the new collection, so siblings
                                ' that match end up under a single parent node.
                                Dim parentCopy As NodeData_SpecDetail = getParentSpecDetailNode(parentMatch.Number, MkNodeInfo_SpecDetail)

                                If parentCopy Is Nothing Then
                                    ' The new parent copy keeps only the number, title and
                                    ' pNodeNumber of its source, with the match as its first
                                    ' child.
                                    Dim newNode = New NodeData_SpecDetail With {.Number = parentMatch.Number, .Title = parentMatch.Title, .pNodeNumber = parentMatch.pNodeNumber, .SubNodes = New ObservableCollection(Of NodeData_SpecDetail)}
                                    newNode.SubNodes.Add(itm)
                                    MkNodeInfo_SpecDetail.Add(newNode)
                                Else
                                    If parentCopy.SubNodes Is Nothing Then
                                        parentCopy.SubNodes = New ObservableCollection(Of NodeData_SpecDetail)
                                        parentCopy.SubNodes.Add(itm)
                                    Else
                                        parentCopy.SubNodes.Add(itm)
                                    End If
                                End If
                            End If


                        End If

                    Next

                    ' Published inside the token loop; the next token's pass reads this collection
                    ' as its input.
                    myVM.MkNodeInfo_SpecDetail = MkNodeInfo_SpecDetail

                    Try
                        ' Failures while expanding are ignored, so the filtered data stays in
                        ' place even if the tree cannot expand.
                        treeView_SpecDetail.ExpandAll()
                    Catch ex As Exception
                        'Added to address Exception
                    End Try

                Next
            Else

                ' With no tokens left, the full snapshot is shown again.
                myVM.MkNodeInfo_SpecDetail = myVM.MkNodeInfo_SpecDetailUnFiltered

            End If

        End If

    End Sub

    Private Sub devExpress_Tokin_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles devExpress_Tokin.EditValueChanged


        ' A Nothing value means the summary token editor was cleared, so its token list is emptied
        ' and the unfiltered summary tree is put back.
        If e.NewValue Is Nothing Then
            tokenListSpecLst.Clear()
            Dim myViewModel As Object = FindResource("MyViewModelInstance")
            If myViewModel IsNot Nothing Then
                ' Restores the unfiltered summary snapshot and expands it, as
                ' populateCompanySpecTree does after a build.
                TryCast(myViewModel, VM_Main).MkNodeInfo_SpecSummary = TryCast(myViewModel, VM_Main).MkNodeInfo_SpecSummaryUnFiltered
                treeView.ExpandAll()
            End If
        End If
    End Sub


End Class
