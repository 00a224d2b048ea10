Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors
Imports Syncfusion.UI.Xaml.TreeView
Imports Syncfusion.UI.Xaml.TreeView.Engine

Partial Public Class MKPalette
    Inherits System.Windows.Controls.UserControl

#Region "TreeView Code"

    '##########################################################################################################################################
    '######################################################### NEW TREEVIEW CODE ##############################################################
    '##########################################################################################################################################

    Private Sub tokenEditorBehavior_TokensChanged(sender As Object, e As TokensChangedEventArgs) Handles tokenEditorBehavior.TokensChanged

        ' Only the first added token is recorded. When this change added nothing, the line fails
        ' and the empty Catch skips it, which lets the same handler serve removals.
        Try
            'User is Entering search term
            tokenListSpecLst.Add(e.AddedTokens.Item(0).ToString.ToLower)
        Catch ex As Exception

        End Try

        ' List.Remove drops only the first equal entry, so a token entered twice stays in effect
        ' until both copies are removed. Tokens are lowered on both add and remove so that the two
        ' match.
        Try
            'User is Deleting search term (x was clicked)

            tokenListSpecLst.Remove(e.RemovedTokens.Item(0).ToString.ToLower)
        Catch ex As Exception

        End Try

        Try

            Dim x = FindResource("MyViewModelInstance") 'Instance of VM_Main
            If x IsNot Nothing Then

                Dim objVM_Main As VM_Main = TryCast(x, VM_Main)

                ' The full tree is captured only the first time a filter runs. It is not refreshed
                ' here, so every later pass starts from that first snapshot.
                If objVM_Main.MkNodeInfo_SpecSummaryUnFiltered Is Nothing Then
                    'Create new temp collection which will be populated and used as the filtered result.   The Master collection of filtered objects
                    objVM_Main.MkNodeInfo_SpecSummaryUnFiltered = objVM_Main.MkNodeInfo_SpecSummary
                End If

                ' Every pass starts again from the full snapshot. Removing a token therefore
                ' widens the result instead of filtering a tree that is already narrowed.
                objVM_Main.MkNodeInfo_SpecSummary = objVM_Main.MkNodeInfo_SpecSummaryUnFiltered

                ' With no tokens left, the full tree is shown again.
                If tokenListSpecLst.Count > 0 Then

                    'Cycle through each search token
                    For Each SrchTerm As String In tokenListSpecLst

                        ' Each token filters the tree left by the previous token, because each
                        ' pass writes its result back to MkNodeInfo_SpecSummary before the next
                        ' token runs. Several tokens narrow the result together, each adding one
                        ' more condition.
                        Dim filteredNodes As New List(Of NodeData_SpecSummary)   'holds any nodes that match the Search term
                        ' Rebuilt for each token from the tree that pass filters. Parents of
                        ' matches are looked up in it by Id.
                        Dim flatListOfNodes As New List(Of NodeData_SpecSummary)   'Complete list of nodes.   This list is flat (holds no children nested under their parent).  This list is used to search ALL nodes in the treeview

                        'This loop Flattens ALL nodes.  Move through every node (top and child nodes)
                        For Each n As NodeData_SpecSummary In objVM_Main.MkNodeInfo_SpecSummary

                            'If the top node title contains searchText then add a copy of the node without its sub nodes
                            If n.Title.ToString.ToLower.Contains(SrchTerm.ToLower) Then
                                Dim nNoSubNodes As New NodeData_SpecSummary With {.Id = n.Id, .Title = n.Title, .ParentNode = n.ParentNode, .MkData = n.MkData, .Level = n.Level, .SubNodes = New ObservableCollection(Of NodeData_SpecSummary)}
                                filteredNodes.Add(nNoSubNodes)
                            End If

                            'Populates "filteredNodes" with all nodes that match the search term
                            'Populates "flatListOfNodes" with all nodes.   All nodes listed as a flat list
                            filterSubNodes(SrchTerm.ToLower, n, filteredNodes, flatListOfNodes)

                            'add the current node to the list of ALL nodes (regardless if they match the search term)
                            flatListOfNodes.Add(n)
                        Next


                        'Only display treeview with filtered results.   Move through the list of nodes that match the search term (filteredNodes) and look for each of these nodes within the "flatListOfNodes" list.  Once the nodes are found, move up the tree (using the ParentNode property) and append (.add) each 'parent node to "finalFilteredNodes" list 
                        Dim finalFilteredNodes As New ObservableCollection(Of NodeData_SpecSummary)
                        ' Each match is placed under copies of its ancestors, found by Id in the
                        ' flat list, up to three ancestors above the match. The topmost copy
                        ' joins an ancestor already in the result, or else becomes a root of the
                        ' result; a matching root node is placed on its own.
                        For Each n As NodeData_SpecSummary In filteredNodes

                            If n.ParentNode Is Nothing Then
                                finalFilteredNodes.Add(n)
                            Else

                                'when a search term matches a node (or SubNode) this function searchs for its parent In the TreeView.
                                Dim directParentNode As NodeData_SpecSummary = (From i In flatListOfNodes Where i.Id = n.ParentNode).FirstOrDefault
                                If directParentNode IsNot Nothing Then

                                    'If the search terms matches a 'Level 3 - Title1' node (i.e. 03 06 00 - Moisture Protection) then search the "finalFilteredNodes" to see if the 'Parent' of the search term has already been added.   If so, then add the
                                    'search term node to that parent

                                    'This sub search finalFilteredNodes to see if the parent or parent's parent (to determine if this 'Level 3 - Title1' node's parent is the 'Level 2 - Division' or 'Level 1 - Section' node's parent]
                                    Dim tempFilteredParent As NodeData_SpecSummary = getParentNode(directParentNode.Id, finalFilteredNodes)
                                    ' getParentNode looks only four levels deep into the result,
                                    ' so an ancestor sitting deeper than that counts as absent
                                    ' here.
                                    If tempFilteredParent Is Nothing Then

                                        'If the parent is not already in "finalFilteredNodes", create it and include search term node as it's sub node.
                                        Dim tempFilteredParentToAppend As New NodeData_SpecSummary With {.Id = directParentNode.Id, .Title = directParentNode.Title, .ParentNode = directParentNode.ParentNode, .MkData = directParentNode.MkData, .SubNodes = New ObservableCollection(Of NodeData_SpecSummary), .Level = directParentNode.Level}    'the tempFilteredParentToAppend is either the highest parent such as Level 3 or is Level 2 or Level 1.    It depends.   And sub nodes could be title1 or title2 or the text node

                                        tempFilteredParentToAppend.SubNodes.Add(n)   'Append the search term node as a sub node.   We always add the sub node to it's parent

                                        If tempFilteredParentToAppend.ParentNode IsNot Nothing Then

                                            'If the parent has a parent node.  Continue to drill up the treeview parent order until we find the highest most parent (i.e. Level 1 parent)

                                            Dim oldParentNode As NodeData_SpecSummary = (From i In flatListOfNodes Where i.Id = tempFilteredParentToAppend.ParentNode).FirstOrDefault

                                            'this If checks to see if the tempFilteredparent node is already added to the Results TreeView
                                            If oldParentNode IsNot Nothing Then

                                                'check to see if the old node and the temp node are equal
                                                tempFilteredParent = getParentNode(oldParentNode.Id, finalFilteredNodes)
                                                If tempFilteredParent Is Nothing Then

                                                    Dim tempFilteredParentToAppend2 As New NodeData_SpecSummary With {.Id = oldParentNode.Id, .Title = oldParentNode.Title, .ParentNode = oldParentNode.ParentNode, .MkData = oldParentNode.MkData, .Level = oldParentNode.Level, .SubNodes = New ObservableCollection(Of NodeData_SpecSummary)}
                                                    tempFilteredParentToAppend2.SubNodes.Add(tempFilteredParentToAppend)

                                                    If tempFilteredParentToAppend2.ParentNode IsNot Nothing Then

                                                        'Move up one more level to the highest most parent
                                                        Dim oldParentNode2 As NodeData_SpecSummary = (From i In flatListOfNodes Where i.Id = tempFilteredParentToAppend2.ParentNode).FirstOrDefault

                                                        If oldParentNode2 IsNot Nothing Then
                                                            tempFilteredParent = getParentNode(oldParentNode2.Id, finalFilteredNodes)
                                                            If tempFilteredParent Is Nothing Then
                                                                Dim tempFilteredParentToAppend3 As New NodeData_SpecSummary With {.Id = oldParentNode2.Id, .Title = oldParentNode2.Title, .ParentNode = oldParentNode2.ParentNode, .MkData = oldParentNode2.MkData, .Level = oldParentNode2.Level, .SubNodes = New ObservableCollection(Of NodeData_SpecSummary)}
                                                                tempFilteredParentToAppend3.SubNodes.Add(tempFilteredParentToAppend2)

                                                                'Add the whole node WITH SUBNODES to the new TreeView object
                                                                finalFilteredNodes.Add(tempFilteredParentToAppend3)
                                                            Else
                                                                tempFilteredParent.SubNodes.Add(tempFilteredParentToAppend2)
                                                            End If
                                                        End If

                                                    Else
                                                        finalFilteredNodes.Add(tempFilteredParentToAppend2)
                                                    End If
                                                Else

                                                    'temp node already added so just add (or nest) the current filtered node to the temp node
                                                    tempFilteredParent.SubNodes.Add(tempFilteredParentToAppend)

                                                End If


                                            End If

                                        Else
                                            finalFilteredNodes.Add(tempFilteredParentToAppend)
                                        End If

                                    Else

                                        'if tempFilteredParent isn't nothing then just add tokenized node to the Previously filtered parent node (tempFilteredParent) 
                                        tempFilteredParent.SubNodes.Add(n)

                                    End If


                                End If

                            End If


                        Next


                        'Assign the final collection to the ObservableCollection.
                        objVM_Main.MkNodeInfo_SpecSummary = finalFilteredNodes

                    Next

                Else
                    'reset the original unfiltered collection to the primary collection
                    objVM_Main.MkNodeInfo_SpecSummary = objVM_Main.MkNodeInfo_SpecSummaryUnFiltered

                End If
            End If


        Catch ex As Exception

            ' Any failure while filtering puts the full snapshot back so the palette is not left
            ' with a partial tree. If the failure came before the snapshot existed, the tree is
            ' left as it was.
            Dim x = FindResource("MyViewModelInstance") 'Instance of VM_Main
            If x IsNot Nothing Then
                Dim MkViewModel As VM_Main = TryCast(x, VM_Main)
                If MkViewModel.MkNodeInfo_SpecSummaryUnFiltered IsNot Nothing Then
                    'reset the original unfiltered collection to the primary collection
                    MkViewModel.MkNodeInfo_SpecSummary = MkViewModel.MkNodeInfo_SpecSummaryUnFiltered
                End If
            End If

        End Try

        'Expand all nodes 
        treeView.ExpandAll()


    End Sub

    ''' <summary>
    ''' Searches only the first four levels of the collection, depth first, and returns the first
    ''' node whose Number equals pNodeNumber. Deeper nodes are never found, and Nothing is returned
    ''' when there is no match. Sub node collections that are Nothing are skipped.
    ''' </summary>
    Private Function getParentSpecDetailNode(pNodeNumber As String, finalFilteredNodes As ObservableCollection(Of NodeData_SpecDetail)) As NodeData_SpecDetail
        'This code cycles through the oldNode and it's subNodes, looking to match pNodeNumber
        For Each n As NodeData_SpecDetail In finalFilteredNodes

            'check old node
            If n.Number = pNodeNumber Then
                Return n
            End If

            If n.SubNodes IsNot Nothing Then

                'Check sub old nodes
                For Each sn As NodeData_SpecDetail In n.SubNodes

                    If sn.Number = pNodeNumber Then
                        Return sn
                    End If

                    If sn.SubNodes IsNot Nothing Then

                        'Check sub sub old nodes
                        For Each snn As NodeData_SpecDetail In sn.SubNodes

                            If snn.Number = pNodeNumber Then
                                Return snn
                            End If

                            If snn.SubNodes IsNot Nothing Then
                                For Each sssn As NodeData_SpecDetail In snn.SubNodes

                                    If sssn.Number = pNodeNumber Then
                                        Return sssn
                                    End If

                                Next
                            End If

                        Next
                    End If

                Next
            End If

        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Same four-level search as getParentSpecDetailNode, matching on Id instead. With duplicate
    ''' Ids, the first one met in depth-first order wins.
    ''' </summary>
    Private Function getParentNode(pNodeID As String, finalFilteredNodes As ObservableCollection(Of NodeData_SpecSummary)) As NodeData_SpecSummary
        'This code cycles through the oldNode and it's subNodes, looking to match pNodeID
        For Each n As NodeData_SpecSummary In finalFilteredNodes

            'check old node
            If n.Id = pNodeID Then
                Return n
            End If

            If n.SubNodes IsNot Nothing Then

                'Check sub old nodes
                For Each sn As NodeData_SpecSummary In n.SubNodes

                    If sn.Id = pNodeID Then
                        Return sn
                    End If

                    If sn.SubNodes IsNot Nothing Then

                        'Check sub sub old nodes
                        For Each snn As NodeData_SpecSummary In sn.SubNodes

                            If snn.Id = pNodeID Then
                                Return snn
                            End If

                            If snn.SubNodes IsNot Nothing Then
                                For Each sssn As NodeData_SpecSummary In snn.SubNodes

                                    If sssn.Id = pNodeID Then
                                        Return sssn
                                    End If

                                Next
                            End If

                        Next
                    End If

                Next
            End If

        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Same walk for the detail tree, matching on Title or LineTwoText. A child whose Title is
    ''' Nothing is skipped along with all its descendants: it is neither searched nor added to the
    ''' flat list. Any other failure is caught by the outer Catch and silently ends the walk at this
    ''' level.
    ''' </summary>
    Private Sub filterSpecDetailSubNodes(SearchTxt As String, n As NodeData_SpecDetail, filteredNodes As List(Of NodeData_SpecDetail), flatListOfNodes As List(Of NodeData_SpecDetail))
        Try

            If n.SubNodes IsNot Nothing Then

                'cycle through 1st level child nodes
                For Each subNode As NodeData_SpecDetail In n.SubNodes
                    'Determine if 1st level child subnode title has text
                    If subNode.Title IsNot Nothing Then

                        'see if 1st level child subnode title or Line2text contains searchTxt
                        Try
                            ' Or evaluates both sides, so a Nothing LineTwoText throws even when
                            ' the title matched. The Catch repeats the test on the title alone.
                            ' SearchTxt must already be lower case, since only the node text is
                            ' lowered.
                            If subNode.Title.ToString.ToLower.Contains(SearchTxt) = True Or subNode.LineTwoText.ToString.ToLower.Contains(SearchTxt) = True Then

                                'If title contains searchText then strip subnodes out of node and just add node
                                'This resets subnode to nothing in the temp node to be added to the temp search Collection.  Otherwise full parent nodes with sub nodes are added twice to the collection.  Once as a stand-alone main node and then again under it's parent node.
                                Dim nNoSubNodes As New NodeData_SpecDetail With {.cl_kn_NextGenDoc = subNode.cl_kn_NextGenDoc, .LineTwoText = subNode.LineTwoText, .IsSoftDeleted = subNode.IsSoftDeleted, .IsExpanded = subNode.IsExpanded, .DetailNoteViz = subNode.DetailNoteViz, .MkRawNodeData = subNode.MkRawNodeData, .NodeStyle = subNode.NodeStyle, .Number = subNode.Number, .pNodeNumber = subNode.pNodeNumber, .Title = subNode.Title, .SubNodes = Nothing, .UpToDate = subNode.UpToDate}
                                filteredNodes.Add(nNoSubNodes)

                            End If
                        Catch linetwoex As Exception


                            If subNode.Title.ToString.ToLower.Contains(SearchTxt) = True Then

                                'If title contains searchText then strip subnodes out of node and just add node
                                'This resets subnode to nothing in the temp node to be added to the temp search Collection.  Otherwise full parent nodes with sub nodes are added twice to the collection.  Once as a stand-alone main node and then again under it's parent node.
                                Dim nNoSubNodes As New NodeData_SpecDetail With {.cl_kn_NextGenDoc = subNode.cl_kn_NextGenDoc, .LineTwoText = subNode.LineTwoText, .IsSoftDeleted = subNode.IsSoftDeleted, .IsExpanded = subNode.IsExpanded, .DetailNoteViz = subNode.DetailNoteViz, .MkRawNodeData = subNode.MkRawNodeData, .NodeStyle = subNode.NodeStyle, .Number = subNode.Number, .pNodeNumber = subNode.pNodeNumber, .Title = subNode.Title, .SubNodes = Nothing, .UpToDate = subNode.UpToDate}
                                filteredNodes.Add(nNoSubNodes)

                            End If

                        End Try

                        ''check the 1st level child subnode for a level3 spec title
                        filterSpecDetailSubNodes(SearchTxt, subNode, filteredNodes, flatListOfNodes)

                        'add the 1st level current child subnode to the list of all CHILD nodes (regardless if they match the search term). For child nodes ONLY
                        flatListOfNodes.Add(subNode)


                    End If
                Next

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Walks the whole subtree depth first. Matches go to filteredNodes, and every child node is
    ''' appended to flatListOfNodes after its own descendants. The caller adds the root nodes.
    ''' </summary>
    Private Sub filterSubNodes(SearchTxt As String, n As NodeData_SpecSummary, filteredNodes As List(Of NodeData_SpecSummary), flatListOfNodes As List(Of NodeData_SpecSummary))
        If n.SubNodes IsNot Nothing Then

            For Each subNode As NodeData_SpecSummary In n.SubNodes
                ' A Nothing Title throws here and this method has no Catch, so the whole filter
                ' falls back to the unfiltered tree.
                If subNode.Title.ToString.ToLower.Contains(SearchTxt) Then
                    If IsNothing(subNode.MkData) = False Then
                        'this is a sub node with no children.  It is either of type title1 or title2 or text node

                        'If title contains searchText then strip subnodes out of node and just add node
                        'This resets subnode to nothing in the temp node to be added to the temp search Collection.  Otherwise full parent nodes with sub nodes are added twice to the collection.  Once as a stand-alone main node and then again under it's parent node.
                        Dim nNoSubNodes As New NodeData_SpecSummary With {.Id = subNode.Id, .Title = subNode.Title, .ParentNode = subNode.ParentNode, .MkData = subNode.MkData, .Level = subNode.Level, .SubNodes = New ObservableCollection(Of NodeData_SpecSummary)}

                        filteredNodes.Add(nNoSubNodes)  'If the Title just has the child node then add the parent node with no child nodes since we will add the child node eleswhere 

                    ElseIf subNode.SubNodes.Count > 0 Then

                        ' The title matched a node that has no MkData of its own but whose first
                        ' child carries it. Children that do not match are added here, and the
                        ' recursive call below adds the ones that do, so each child appears once.
                        If subNode.SubNodes.FirstOrDefault.MkData IsNot Nothing Then
                            'this is a node with children.  It is of type title 1 

                            'Else if title does not contain search term (i.e. title1 node) then just add children.  For spec objects, thr children will be "title 2 nodes"


                            For Each n2 In subNode.SubNodes
                                If n2.Title.ToString.ToLower.Contains(SearchTxt) = False Then   'Dont add the child node since I will add them in the if statemet above where the tile matched the search term
                                    ' The original child is added, not a copy, so it keeps its own
                                    ' sub nodes.
                                    filteredNodes.Add(n2)  'the child nodes may have further nested child nodes and at this point we dont know if this is true
                                End If
                            Next
                        End If

                    End If
                End If


                'cycle through child subnodes
                filterSubNodes(SearchTxt, subNode, filteredNodes, flatListOfNodes)

                'add the current child node to the list of ALL CHILD nodes (regardless if they match the search term). For child nodes ONLY
                flatListOfNodes.Add(subNode)
            Next
        End If

    End Sub

    Private Sub treeView_SpecDetail_QueryNodeSize(sender As Object, e As QueryNodeSizeEventArgs)

        'Creates multiline abilities.  Thanks to point 3 here:  https://www.syncfusion.com/kb/13375/how-do-i-wrap-the-text-available-inside-the-treeviewitem-html

        e.Height = e.GetAutoFitNodeHeight()
        ' Handled must be True for the tree to use the height set here. Otherwise wrapped node
        ' text keeps the default row height.
        e.Handled = True

    End Sub

    Private Sub treeView_SpecDetail_ItemContextMenuOpening(sender As Object, e As ItemContextMenuOpeningEventArgs)


        Dim node As TreeViewNode = e.MenuInfo.Node
        Dim nodeData As NodeData_SpecDetail = node.Content

        ' Nodes with no MkRawNodeData get no menu at all.
        If nodeData.MkRawNodeData Is Nothing Then
            'Cancel context RMC if item has no RMC data (i.e - "Add sub node" node is always a nothing node type.... nodeData type)
            e.Cancel = True
            Exit Sub

        End If

        ' Stored before the type check below, so it still points at this node even when the menu
        ' is then cancelled for an unknown data type.
        _rmcNode = node        'assign last node selected to a global var so the farthest expanded parent can be acquired later in code.   This is because I think the RMC closes the tree and this messed up the menu binding.


        '######## OVERVIEW ########
        'Below code either closes the menu from opening or does nothing
        'The Menu is written in XAML.   The bindings these menu items use to determine When Or When Not to be visible, the value of these properties are set here

        Dim x = FindResource("MyViewModelInstance") 'Instance of VM_Main
        ' Each branch below sets all three flags because they live on the shared view model and
        ' would otherwise keep the values from the last node opened. The XAML collapses any item
        ' whose flag is False; Add Keynote has no flag and always shows.
        If x IsNot Nothing Then

            Dim MkViewModel As VM_Main = TryCast(x, VM_Main)

            'Assess 3 key bnd properties that determine how to set the RMC menu
            'RMC_Edit  - as Boolean. Tells the xaml that this RMC btn should show
            'RMC_Delete  - as Boolean. Tells the xaml that this RMC btn should show
            'RMC_Reinstate  - as Boolean. Tells the xaml that this RMC btn should show


            'Step 1: assess the MkRawNodeData type.
            If nodeData.MkRawNodeData.GetType = GetType(NS_SpecData.Claus) Then
                'Edit Section Edit (Section and Part [level2])

                MkViewModel.RMC_Edit = True
                MkViewModel.RMC_Delete = False
                MkViewModel.RMC_Reinstate = False

            ElseIf nodeData.MkRawNodeData.GetType = GetType(NS_SpecData.Keynotes) Then

                If nodeData.IsSoftDeleted = True Then
                    'show "Reinstate Keynote"
                    MkViewModel.RMC_Edit = False
                    MkViewModel.RMC_Delete = False
                    MkViewModel.RMC_Reinstate = True

                Else
                    'hide "Reinstate Keynote"
                    MkViewModel.RMC_Edit = True
                    MkViewModel.RMC_Delete = True
                    MkViewModel.RMC_Reinstate = False

                End If

            ElseIf nodeData.MkRawNodeData.GetType = GetType(NS_SpecData.Keynotes_Custom) Then

                If nodeData.IsSoftDeleted = True Then
                    'show "Reinstate Keynote"
                    MkViewModel.RMC_Edit = False
                    MkViewModel.RMC_Delete = False
                    MkViewModel.RMC_Reinstate = True

                Else
                    'hide "Reinstate Keynote"
                    MkViewModel.RMC_Edit = True
                    MkViewModel.RMC_Delete = True
                    MkViewModel.RMC_Reinstate = False

                End If

            Else

                ' GetType is compared exactly, so a subclass of any of the three types also lands
                ' here and gets no menu.
                e.Cancel = True 'if the spec node has no MkData then it's the "Add Sub Node" node and don't show the RMC
            End If

        End If
    End Sub

    Private Sub Btn_Link_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim x = FindResource("MyViewModelInstance") 'Instance of VM_Main
        If x IsNot Nothing Then
            Dim MkViewModel As VM_Main = TryCast(x, VM_Main)
            MkViewModel.IsUpToDate = False

        End If

    End Sub

#Region "Auto expand nodes Attempt"
    ''' <summary>
    ''' Nodes are matched by Number rather than by object, so expansion can be reapplied to a tree
    ''' rebuilt with new TreeViewNode objects. Only children of a node that was itself reopened are
    ''' searched, so a node reopens only when every one of its ancestors is also in the list.
    ''' </summary>
    Private Sub autoexpandNodes(ExNodeLst As List(Of TreeViewNode))

        For Each n As TreeViewNode In treeView_SpecDetail.Nodes
            Dim nodeData As NodeData_SpecDetail = n.Content

            For Each exnode As TreeViewNode In ExNodeLst
                Dim nodeDataEx As NodeData_SpecDetail = exnode.Content

                If nodeData.Number = nodeDataEx.Number Then
                    n.IsExpanded = True : autoexpandSubNodes(n, ExNodeLst)

                End If
            Next

        Next


    End Sub

    Private Sub autoexpandSubNodes(node As TreeViewNode, ExNodeLst As List(Of TreeViewNode))

        For Each n As TreeViewNode In node.ChildNodes
            Dim nodeData As NodeData_SpecDetail = n.Content
            For Each exnode As TreeViewNode In ExNodeLst
                Dim nodeDataEx As NodeData_SpecDetail = exnode.Content

                If nodeData.Number = nodeDataEx.Number Then
                    n.IsExpanded = True : autoexpandSubNodes(n, ExNodeLst)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Collects expanded nodes depth first, each parent before its children. Children of a
    ''' collapsed node are not visited, even if they are expanded themselves.
    ''' </summary>
    Private Function getExpandedNodes() As List(Of TreeViewNode)
        Try
            Dim expNodes As New List(Of TreeViewNode)
            Dim tempTreeView As SfTreeView = Nothing
            If treeView.Dispatcher.CheckAccess Then
                tempTreeView = treeView
            Else
                treeView.Dispatcher.Invoke(Sub()
                                               tempTreeView = treeView
                                           End Sub)
            End If

            For Each n As TreeViewNode In tempTreeView.Nodes
                If n.IsExpanded = True Then
                    expNodes.Add(n)
                    getSubNodes(expNodes, n)
                End If
            Next
            Return expNodes

        Catch ex As Exception
            ' After a failure this shows the message, and the function returns Nothing rather than
            ' an empty list.
            MsgBox(ex.Message & ex.StackTrace)
        End Try

    End Function

    Private Sub getSubNodes(expNodes As List(Of TreeViewNode), node As TreeViewNode)

        Try

            For Each n As TreeViewNode In node.ChildNodes
                If n.IsExpanded = True Then
                    expNodes.Add(n)
                    getSubNodes(expNodes, n)
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message & ex.StackTrace)
        End Try


    End Sub

#End Region

    Private Sub BarButtonItem_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        'User picks element keynotes
        Dim x = FindResource("MyViewModelInstance") 'Instance of VM_Main
        If x IsNot Nothing Then
            Dim MkViewModel As VM_Main = TryCast(x, VM_Main)
            MkViewModel.UserSelectedKNType = "Element"
        End If

    End Sub
    Private Sub BarButtonItem_ItemClick_1(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        'User picks material keynotes
        Dim x = FindResource("MyViewModelInstance") 'Instance of VM_Main
        If x IsNot Nothing Then
            Dim MkViewModel As VM_Main = TryCast(x, VM_Main)
            MkViewModel.UserSelectedKNType = "Material"
        End If
    End Sub

    Private Sub BarButtonItem_ItemClick_2(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        'User picks user keynotes
        Dim x = FindResource("MyViewModelInstance") 'Instance of VM_Main
        If x IsNot Nothing Then
            Dim MkViewModel As VM_Main = TryCast(x, VM_Main)
            MkViewModel.UserSelectedKNType = "User"
        End If
    End Sub


    'RMC 
    Private Sub TextBlock_MouseDown(sender As Object, e As MouseButtonEventArgs)
        'This should replace the claus node with a dirty keynote (already saved in global data dic and spec detail lst)
        Dim tb As TextBlock = sender

        ' Only the two keynote types react, and the tag must be exactly one of them, not a
        ' subclass. The XAML attaches this handler only while IsSoftDeleted is False, so a
        ' soft-deleted keynote does not respond to clicks.
        If tb.Tag?.GetType = GetType(NS_SpecData.Keynotes) Then
            Dim kn As NS_SpecData.Keynotes = CType(tb.Tag, NS_SpecData.Keynotes)

            Dim x = FindResource("MyViewModelInstance") 'Instance of VM_Main
            If x IsNot Nothing Then

                Dim MkViewModel As VM_Main = TryCast(x, VM_Main)

                'This is a non-custom keynote being modified.
                Dim nodeToRefresh As TreeViewNode = findKeynoteNodeinTreeView(kn.keynoteID_Dortedex, False)

                MkViewModel.modifyKeynote(nodeToRefresh, kn.keynoteGUID, kn.keynoteID_Dortedex, formatCaseString(kn.keynoteText), formatCaseString(kn.keynoteText2), False, False)

            End If


        ElseIf tb.Tag?.GetType = GetType(NS_SpecData.Keynotes_Custom) Then
            Dim kn As NS_SpecData.Keynotes_Custom = CType(tb.Tag, NS_SpecData.Keynotes_Custom)

            Dim x = FindResource("MyViewModelInstance") 'Instance of VM_Main
            If x IsNot Nothing Then

                Dim MkViewModel As VM_Main = TryCast(x, VM_Main)
                ' Custom keynotes pass no tree node, and they pass True as the last argument where
                ' the standard case passes False.
                MkViewModel.modifyKeynote(Nothing, kn.keynoteGUID_Custom, kn.keynoteID_Custom, formatCaseString(kn.keynoteText_Custom), formatCaseString(kn.keynoteText2_Custom), False, True)

            End If

        End If

    End Sub

#End Region


End Class
