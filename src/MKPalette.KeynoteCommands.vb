' Handles the keynote palette's tree actions, toolbar buttons and exports. The Edit, Delete and
' Reinstate menu handlers work on the node held in _rmcNode. They branch on the exact type of that
' node's MkRawNodeData and pass the record's GUID and number to VM_Main.modifyKeynote. The view
' model is fetched each time from the "MyViewModelInstance" resource. Selecting an "Add Keynote"
' or "Add Custom Note" placeholder row opens the add dialog through addKeynoteFromRow, which uses
' findKeynoteNodeinTreeView to find the target clause. The two export buttons record the chosen
' format in ExportTypeSelected so that the split button repeats the last format used.
Imports Syncfusion.UI.Xaml.TreeView
Imports Syncfusion.UI.Xaml.TreeView.Engine
Imports Autodesk.Revit.UI
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports System.Windows.Controls
Imports DevExpress.Xpf.Core.Native
Imports System.Windows.Input
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports Newtonsoft.Json
Imports CyviZo.NS_SpecData
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
Imports System.Data

Partial Public Class MKPalette
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Walks the spec tree in three steps: the top-level node whose number starts with the same
    ''' first character as knNumber, then its child whose number equals the section number, then
    ''' that section's clause child. With clause False the section is the text before the first "_".
    ''' For example, "05_10.2.7" gives section "05", clause "05 10.2" and then the keynote child
    ''' numbered "05_10.2.7". With clause True the section is the text before the first space, and
    ''' the clause node itself is returned. Only Nothing input returns early. knNumber must contain
    ''' a "." and every level must match, because no lookup result is checked before it is used.
    ''' </summary>
    Private Function findKeynoteNodeinTreeView(ByVal knNumber As String, clause As Boolean) As TreeViewNode

        If knNumber Is Nothing Then
            Return Nothing
        End If

        Dim SpecNum As String = knNumber.Substring(0, 1)
        Dim SpecSectionNumber As String
        If clause = False Then
            SpecSectionNumber = knNumber.Split("_")(0)
        Else
            SpecSectionNumber = knNumber.Split(" ")(0)
        End If

        ' The top-level match compares only the first character of each node's number, so the
        ' first node sharing that leading character is the one searched.
        Dim SpecSectionNode As TreeViewNode = treeView_SpecDetail.Nodes.Where(Function(n) n.Content.Number.ToString.Substring(0, 1) = SpecNum).FirstOrDefault.ChildNodes.Where(Function(n) n.Content.Number.ToString = SpecSectionNumber).FirstOrDefault

        ' Rebuilds the clause number from the first two dot-separated parts, with underscores
        ' turned into spaces. "05_10.2.7" becomes "05 10" + "." + "2" = "05 10.2". A clause number
        ' such as "05 10.2" maps to itself.
        Dim clausenumber As String = knNumber.Split(".")(0).Replace("_", " ") + "." + knNumber.Split(".")(1)
        Dim ClauseNode = SpecSectionNode.ChildNodes.Where(Function(n) n.Content.Number = clausenumber).FirstOrDefault

        If clause = True Then
            Return ClauseNode
        Else
            Return ClauseNode.ChildNodes.Where(Function(n) n.Content.Number = knNumber).FirstOrDefault

        End If

    End Function

    Private Sub treeView_SpecDetail_SelectionChanging(sender As Object, e As Syncfusion.UI.Xaml.TreeView.ItemSelectionChangingEventArgs)

    End Sub

    ''' <summary>
    ''' Opens the edit dialog with the right-clicked node's number and two text lines, then writes
    ''' the edited text back through modifyKeynote with the first flag False. Standard keynotes and
    ''' clauses keep their stored number (keynoteID_Dortedex or clauseNumber). Only custom keynotes
    ''' take the number returned by the dialog, so only they can be renumbered. Both text lines pass
    ''' through SharedCode.formatCaseString before saving.
    ''' </summary>
    Private Sub mi_Edit_Click(sender As Object, e As RoutedEventArgs)


        Dim OpenDialog As New EditKeynote
        Dim vm As Object
        vm = FindResource("MyViewModelInstance")
        If vm Is Nothing Then
            Return
        End If
        Dim vmMainNS As VM_Main = TryCast(vm, VM_Main)


        Dim nd As NodeData_SpecDetail
        Dim keynoteItem As Keynotes
        Dim customKeynote As NS_SpecData.Keynotes_Custom
        Dim editData As EditKeynoteData
        Dim ed As EditKeynoteData
        Dim clauseData As Claus
        nd = _rmcNode.Content
        ' GetType is compared exactly, so a subclass of Keynotes would not take this branch.
        If _rmcNode.Content.MkRawNodeData.GetType = GetType(CyviZo.NS_SpecData.Keynotes) Then
            keynoteItem = _rmcNode.Content.MkRawNodeData
            editData = New EditKeynoteData With {
                .isCustomKN = False,
                .KeynoteNumber = nd.Number,
                .KeynoteText = nd.Title,
                .KeynoteText2 = nd.LineTwoText
        }
            ' A Nothing result from the dialog leaves the model unchanged, but the tree is still
            ' reset at the end of the method.
            ed = OpenDialog.editKeynote(editData)
            If ed IsNot Nothing Then
                vmMainNS.modifyKeynote(_rmcNode, keynoteItem.keynoteGUID, keynoteItem.keynoteID_Dortedex, SharedCode.formatCaseString(ed.KeynoteText), SharedCode.formatCaseString(ed.KeynoteText2), False, False)
            End If
        ElseIf _rmcNode.Content.MkRawNodeData.GetType = GetType(CyviZo.NS_SpecData.Claus) Then
            ' Clauses use the same dialog with isClaus set, and their GUID and clause number take
            ' the place of the keynote fields.
            clauseData = _rmcNode.Content.MkRawNodeData
            editData = New EditKeynoteData With {
            .isCustomKN = False,
            .KeynoteNumber = nd.Number,
            .KeynoteText = nd.Title,
            .KeynoteText2 = nd.LineTwoText,
            .isClaus = True
        }
            ed = OpenDialog.editKeynote(editData)
            If ed IsNot Nothing Then
                vmMainNS.modifyKeynote(_rmcNode, clauseData.clauseGUID, clauseData.clauseNumber, SharedCode.formatCaseString(ed.KeynoteText), SharedCode.formatCaseString(ed.KeynoteText2), False, False)
            End If
        Else
            ' Any raw type other than Keynotes or Claus is treated as Keynotes_Custom here, so the
            ' assignment relies on that being the only remaining type.
            customKeynote = _rmcNode.Content.MkRawNodeData
            editData = New EditKeynoteData With {
                .isCustomKN = True,
                .KeynoteNumber = nd.Number,
                .KeynoteText = nd.Title,
                .KeynoteText2 = nd.LineTwoText
        }
            'This code block is necessaryto retreve  the number of All Keynotenumber Under clause(parent node of Keynote CustomKeynote)
            Dim pNode = _rmcNode.ParentNode
            Dim chNumber = New List(Of String)
            For Each children In pNode.ChildNodes
                Dim dta As NodeData_SpecDetail = children.Content
                chNumber.Add(dta.Number)
            Next
            editData.pKeynoteNumbers = chNumber
            ed = OpenDialog.editKeynote(editData)


            If ed IsNot Nothing Then
                vmMainNS.modifyKeynote(_rmcNode, customKeynote.keynoteGUID_Custom, ed.KeynoteNumber, SharedCode.formatCaseString(ed.KeynoteText), SharedCode.formatCaseString(ed.KeynoteText2), False, True)
            End If

        End If
        'Below code block will refresh the treeview contents
        'Otherwise, treeview will not update functionand nodes will not be sorted.

        Dim KenoteItems = vmMainNS.MkNodeInfo_SpecDetail
        vmMainNS.MkNodeInfo_SpecDetail = Nothing
        vmMainNS.MkNodeInfo_SpecDetail = KenoteItems

    End Sub

    ''' <summary>
    ''' Sends the record's stored, unedited text back through modifyKeynote with the first flag
    ''' True. This call differs from the Reinstate handler only in that flag. The second flag is
    ''' True only for custom keynotes, which also supply their own GUID and ID fields. Clauses, and
    ''' any other raw type, are left untouched.
    ''' </summary>
    Private Sub mi_Delete_Click(sender As Object, e As RoutedEventArgs)
        Dim nd As NodeData_SpecDetail
        nd = _rmcNode.Content
        Dim keynote As NS_SpecData.Keynotes
        Dim customKeynote As Keynotes_Custom

        If nd.MkRawNodeData.GetType = GetType(CyviZo.NS_SpecData.Keynotes) Then
            keynote = nd.MkRawNodeData
            Dim vm1 As Object
            vm1 = FindResource("MyViewModelInstance")
            If Not vm1 Is Nothing Then
                Dim vmMainNS As VM_Main = TryCast(vm1, VM_Main)
                vmMainNS.modifyKeynote(_rmcNode, keynote.keynoteGUID, keynote.keynoteID_Dortedex, SharedCode.formatCaseString(keynote.keynoteText), SharedCode.formatCaseString(keynote.keynoteText2), True, False)
            End If


        ElseIf nd.MkRawNodeData.GetType = GetType(CyviZo.NS_SpecData.Keynotes_Custom) Then
            customKeynote = nd.MkRawNodeData

            Dim vm2 As Object
            vm2 = FindResource("MyViewModelInstance")
            If Not vm2 Is Nothing Then
                Dim vmMainNS As VM_Main = TryCast(vm2, VM_Main)
                vmMainNS.modifyKeynote(_rmcNode, customKeynote.keynoteGUID_Custom, customKeynote.keynoteID_Custom, SharedCode.formatCaseString(customKeynote.keynoteText_Custom), SharedCode.formatCaseString(customKeynote.keynoteText2_Custom), True, True)
            End If

        ElseIf nd.MkRawNodeData.GetType = GetType(CyviZo.NS_SpecData.Claus) Then

            Return
        End If

    End Sub
    ''' <summary>
    ''' Mirrors mi_Delete_Click but passes False as the first flag, resubmitting the stored text and
    ''' number unchanged. Clauses and unknown types return with no call.
    ''' </summary>
    Private Sub mi_Reinstate_Click(sender As Object, e As RoutedEventArgs)
        Dim nd As NodeData_SpecDetail
        nd = _rmcNode.Content
        Dim keynote As NS_SpecData.Keynotes
        Dim customKeynote As Keynotes_Custom

        If nd.MkRawNodeData.GetType = GetType(CyviZo.NS_SpecData.Keynotes) Then
            keynote = nd.MkRawNodeData
            Dim vm1 As Object
            vm1 = FindResource("MyViewModelInstance")
            If Not vm1 Is Nothing Then
                Dim vmMainNS As VM_Main = TryCast(vm1, VM_Main)
                vmMainNS.modifyKeynote(_rmcNode, keynote.keynoteGUID, keynote.keynoteID_Dortedex, SharedCode.formatCaseString(keynote.keynoteText), SharedCode.formatCaseString(keynote.keynoteText2), False, False)

            End If

        ElseIf nd.MkRawNodeData.GetType = GetType(CyviZo.NS_SpecData.Keynotes_Custom) Then
            customKeynote = nd.MkRawNodeData

            Dim vm2 As Object
            vm2 = FindResource("MyViewModelInstance")
            If Not vm2 Is Nothing Then
                Dim vmMainNS As VM_Main = TryCast(vm2, VM_Main)
                vmMainNS.modifyKeynote(_rmcNode, customKeynote.keynoteGUID_Custom, customKeynote.keynoteID_Custom, SharedCode.formatCaseString(customKeynote.keynoteText_Custom), SharedCode.formatCaseString(customKeynote.keynoteText2_Custom), False, True)
            End If

        ElseIf nd.MkRawNodeData.GetType = GetType(CyviZo.NS_SpecData.Claus) Then

            Return
        End If
    End Sub
    ''' <summary>
    ''' Only the first newly selected item is used, and it is converted to NodeData_SpecDetail as
    ''' the argument. An empty selection arrives as Nothing and is ignored by addKeynoteFromRow.
    ''' </summary>
    Private Sub treeView_SpecDetail_SelectionChanged(sender As Object, e As Syncfusion.UI.Xaml.TreeView.ItemSelectionChangedEventArgs) Handles treeView_SpecDetail.SelectionChanged
        addKeynoteFromRow(e.AddedItems.FirstOrDefault)
    End Sub

    ''' <summary>
    ''' Acts only on the two placeholder rows, matched by their Number text. A placeholder whose
    ''' pNodeNumber is anything but "ProjectKeynote" adds a standard keynote under the clause found
    ''' from that number. The keynote is added only if the found node's raw data is a Claus, and it
    ''' is added with no number. A "ProjectKeynote" placeholder adds a custom note, whose number
    ''' comes from the dialog.
    ''' </summary>
    Private Sub addKeynoteFromRow(NodeDetail As NodeData_SpecDetail)
        If NodeDetail Is Nothing Then
            Return
        End If
        If NodeDetail.Number = "Add Keynote" Or NodeDetail.Number = "Add Custom Note" Then
            If Not NodeDetail.pNodeNumber = "ProjectKeynote" Then
                ' pNodeNumber is looked up in clause mode, so it must be in the space-separated
                ' clause form, for example "05 10.2".
                Dim ClauseNode = findKeynoteNodeinTreeView(NodeDetail.pNodeNumber, True)
                Dim rObj = CType(ClauseNode.Content, NodeData_SpecDetail).MkRawNodeData

                If rObj.GetType = GetType(CyviZo.NS_SpecData.Claus) Then
                    Dim openDialog As New EditKeynote
                    Dim editData = New EditKeynoteData With {
                        .isCustomKN = False,
                        .KeynoteNumber = "",
                        .KeynoteText = "",
                        .KeynoteText2 = "",
                        .isClaus = False,
                        .isAddKeynote = True
                    }
                    Dim ed = openDialog.editKeynote(editData)
                    If ed IsNot Nothing Then
                        SharedVM.addKeynote(ClauseNode, Nothing, SharedCode.formatCaseString(ed.KeynoteText), SharedCode.formatCaseString(ed.KeynoteText2), False)
                    End If
                End If
            Else
                Dim openDialog As New EditKeynote
                Dim editData = New EditKeynoteData With {
                    .isCustomKN = True,
                    .KeynoteNumber = "",
                    .KeynoteText = "",
                    .KeynoteText2 = "",
                    .isClaus = False,
                    .isAddKeynote = True
                }
                'addkey node must only one node, since all parent nodes of custkey are clauses, and last node of each clause makes sense. 
                Dim pNode = treeView_SpecDetail.Nodes.LastOrDefault
                Dim chNumber = New List(Of String)
                For Each children In pNode.ChildNodes
                    Dim dta As NodeData_SpecDetail = children.Content
                    chNumber.Add(dta.Number)
                Next
                editData.pKeynoteNumbers = chNumber

                Dim ed = openDialog.editKeynote(editData)
                If ed IsNot Nothing Then
                    ' Unlike the standard branch, the custom branch passes the dialog's keynote
                    ' number, also run through formatCaseString.
                    SharedVM.addKeynote(pNode, SharedCode.formatCaseString(ed.KeynoteNumber), SharedCode.formatCaseString(ed.KeynoteText), SharedCode.formatCaseString(ed.KeynoteText2), True)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the view model's node tree as tab-separated lines: number, title and the parent's
    ''' number, with the top level having no parent column. Level-one and level-three rows are
    ''' skipped when they are placeholders or soft-deleted. Level-two rows are always written. A
    ''' non-empty LineTwoText adds a second row whose number ends in ".". For example, keynote
    ''' "05_10.2.7" under clause "05 10.2" with second line "Galv" writes
    ''' "05_10.2.7&lt;tab&gt;Title&lt;tab&gt;05 10.2" and then
    ''' "05_10.2.7.&lt;tab&gt;Galv&lt;tab&gt;05 10.2".
    ''' </summary>
    Private Sub exporttoTxtFile()
        Dim mySaveFile As New Microsoft.Win32.SaveFileDialog()
        mySaveFile.Filter = "Txt Files (*.txt)|*.txt"
        mySaveFile.Title = "Select Path and name to Export Keynote File."
        Dim bRes As Boolean = mySaveFile.ShowDialog()

        Dim fPath As String = Nothing
        If bRes Then
            'user has chosen the place
            fPath = mySaveFile.FileName
            ' The extension check is case-insensitive, so "Notes.TXT" is kept as is and "Notes"
            ' becomes "Notes.txt".
            If Not fPath.ToLower.EndsWith(".txt") Then
                fPath = fPath & ".txt"
            End If
            ' False overwrites any existing file, and Encoding.Unicode writes UTF-16 little-endian
            ' text with a byte-order mark.
            Using strWrite As New StreamWriter(fPath, False, Encoding.Unicode)

                For Each item As NodeData_SpecDetail In SharedCode.SharedVM.MkNodeInfo_SpecDetail
                    strWrite.WriteLine(item.Number & vbTab & item.Title)
                    ' Top-level SubNodes is read without a null check, unlike the lower levels, so
                    ' every top-level node must have a SubNodes collection.
                    If item.SubNodes.Count > 0 Then
                        For Each subNode1 As NodeData_SpecDetail In item.SubNodes
                            If subNode1.Number = "Add Keynote" Or subNode1.Number = "Add Custom Note" Then Continue For
                            If subNode1.IsSoftDeleted Then Continue For
                            strWrite.WriteLine(subNode1.Number & vbTab & subNode1.Title & vbTab & item.Number)
                            If subNode1.SubNodes IsNot Nothing Then
                                For Each subNode2 As NodeData_SpecDetail In subNode1.SubNodes
                                    strWrite.WriteLine(subNode2.Number & vbTab & subNode2.Title & vbTab & subNode1.Number)
                                    If subNode2.LineTwoText IsNot Nothing AndAlso subNode2.LineTwoText <> "" Then
                                        strWrite.WriteLine(subNode2.Number & "." & vbTab & subNode2.LineTwoText & vbTab & subNode1.Number)
                                    End If
                                    If subNode2.SubNodes IsNot Nothing Then
                                        For Each subNode3 As NodeData_SpecDetail In subNode2.SubNodes
                                            If subNode3.IsSoftDeleted Then Continue For
                                            If subNode3.Number = "Add Keynote" Or subNode3.Number = "Add Custom Note" Then Continue For
                                            strWrite.WriteLine(subNode3.Number & vbTab & subNode3.Title & vbTab & subNode2.Number)
                                            If subNode3.LineTwoText IsNot Nothing AndAlso subNode3.LineTwoText <> "" Then
                                                strWrite.WriteLine(subNode3.Number & "." & vbTab & subNode3.LineTwoText & vbTab & subNode2.Number)
                                            End If

                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If

                Next
            End Using
            System.Windows.Forms.MessageBox.Show("Exported Keynotes to:" + vbCrLf + vbCrLf + fPath, "Export Keynotes", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)

        End If
    End Sub
    ''' <summary>
    ''' Records text as the last export format (0) before exporting, so Btn_ExportSplit_ItemClick
    ''' later repeats a text export. This happens even if the save dialog is then cancelled.
    ''' </summary>
    Private Sub BarButtonItem_ItemClick_3(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim vm = FindResource("MyViewModelInstance")
        If vm IsNot Nothing Then
            Dim vmMainNS As VM_Main = TryCast(vm, VM_Main)
            vmMainNS.ExportTypeSelected = 0
        End If
        exporttoTxtFile()
    End Sub
    ''' <summary>
    ''' Produces exactly the same UTF-16 tab-separated content as exporttoTxtFile. Only the dialog
    ''' filter and the forced ".xls" extension differ, so no spreadsheet format is written.
    ''' </summary>
    Private Sub exportToExcelFile()
        Dim mySaveFile As New Microsoft.Win32.SaveFileDialog()
        mySaveFile.Filter = "Excel Files (*.xls)|*.xls"
        mySaveFile.Title = "Select Path and name to Export Keynote File."
        Dim bRes As Boolean = mySaveFile.ShowDialog()
        Dim fPath As String = Nothing
        If bRes Then
            'user has chosen the place
            fPath = mySaveFile.FileName
            If Not fPath.ToLower.EndsWith(".xls") Then
                fPath = fPath & ".xls"
            End If
            Using strWrite As New StreamWriter(fPath, False, Encoding.Unicode)

                For Each item As NodeData_SpecDetail In SharedCode.SharedVM.MkNodeInfo_SpecDetail
                    strWrite.WriteLine(item.Number & vbTab & item.Title)
                    If item.SubNodes.Count > 0 Then
                        For Each subNode1 As NodeData_SpecDetail In item.SubNodes
                            If subNode1.Number = "Add Keynote" Or subNode1.Number = "Add Custom Note" Then Continue For
                            If subNode1.IsSoftDeleted Then Continue For
                            strWrite.WriteLine(subNode1.Number & vbTab & subNode1.Title & vbTab & item.Number)
                            If subNode1.SubNodes IsNot Nothing Then
                                For Each subNode2 As NodeData_SpecDetail In subNode1.SubNodes
                                    strWrite.WriteLine(subNode2.Number & vbTab & subNode2.Title & vbTab & subNode1.Number)
                                    If subNode2.LineTwoText IsNot Nothing AndAlso subNode2.LineTwoText <> "" Then
                                        strWrite.WriteLine(subNode2.Number & "." & vbTab & subNode2.LineTwoText & vbTab & subNode1.Number)
                                    End If
                                    If subNode2.SubNodes IsNot Nothing Then
                                        For Each subNode3 As NodeData_SpecDetail In subNode2.SubNodes
                                            If subNode3.IsSoftDeleted Then Continue For
                                            If subNode3.Number = "Add Keynote" Or subNode3.Number = "Add Custom Note" Then Continue For
                                            strWrite.WriteLine(subNode3.Number & vbTab & subNode3.Title & vbTab & subNode2.Number)
                                            If subNode3.LineTwoText IsNot Nothing AndAlso subNode3.LineTwoText <> "" Then
                                                strWrite.WriteLine(subNode3.Number & "." & vbTab & subNode3.LineTwoText & vbTab & subNode2.Number)
                                            End If

                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If

                Next
            End Using
            System.Windows.Forms.MessageBox.Show("Exported Keynotes to:" + vbCrLf + vbCrLf + fPath, "Export Keynotes", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)

        End If
    End Sub
    ''' <summary>
    ''' Records Excel as the last export format (1) before exporting, for the split button to reuse.
    ''' </summary>
    Private Sub BarButtonItem_ItemClick_4(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim vm = FindResource("MyViewModelInstance")
        If vm IsNot Nothing Then
            Dim vmMainNS As VM_Main = TryCast(vm, VM_Main)
            vmMainNS.ExportTypeSelected = 1
        End If
        exportToExcelFile()
    End Sub

    Private Sub txtBox_StatusBar_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles txtBox_StatusBar.MouseDown
        If SharedVM.IsUpToDate = False Then
            MsgBox("Need to show message box here")
        End If
    End Sub
    ''' <summary>
    ''' The snapshot success dialog opens only when Frm_CloudIssue.run returns True.
    ''' </summary>
    Private Sub Btn_Snapshot_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim frm As New Frm_CloudIssue
        If frm.run = True Then
            Dim OpenDialog As New Frm_SnapShotSucess
            OpenDialog.ShowDialog()
        End If
    End Sub

    Private Sub Btn_Settings_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim SettingsFrm As New Settings
        SettingsFrm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Opens the double-clicked standard's Url through SharedCode.RunProcess. A missing Url marks
    ''' the event handled. So does any exception, including a selection that is Nothing or not
    ''' NodeData_NZStandards, or a failure inside RunProcess, with no message shown.
    ''' </summary>
    Private Sub treeViewNZBC_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim selectedItem As NodeData_NZStandards = CType(CType(sender, SfTreeView).SelectedItem, NodeData_NZStandards)
            If selectedItem.Url IsNot Nothing Then
                SharedCode.RunProcess(selectedItem.Url)
            Else
                e.Handled = True
            End If
        Catch ex As Exception
            e.Handled = True
        End Try
    End Sub

    Private Sub treeView_MouseDoubleClick_1(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub treeView_SpecDetail_ItemDropped(sender As Object, e As Syncfusion.UI.Xaml.TreeView.TreeViewItemDroppedEventArgs)

    End Sub

    ''' <summary>
    ''' Starting a drag hands the first dragged node straight to KeynoteDropHandler.Execute against
    ''' the active Revit document. The node is also kept in DraggedDropedNode. Holding left Shift
    ''' sets short mode and left Ctrl sets long mode. Both can be set together, and the right-hand
    ''' keys are not checked.
    ''' </summary>
    Private Sub treeView_SpecDetail_ItemDragStarted(sender As Object, e As Syncfusion.UI.Xaml.TreeView.TreeViewItemDragStartedEventArgs)
        Try
            DraggedDropedNode = e.DraggingNodes.FirstOrDefault

            Dim myDropEvent = New KeynoteDropHandler
            If Keyboard.IsKeyDown(Key.LeftShift) Then
                myDropEvent.ShortKeynoteMode = True
            End If
            If Keyboard.IsKeyDown(Key.LeftCtrl) Then
                myDropEvent.LongKeyNoteMode = True
            End If


            ' The flag is raised before Execute runs and is not cleared in this method. Errors
            ' from Execute are shown with their stack trace rather than ending the drag handler.
            isKeynoteBeingDropped = True
            myDropEvent.Execute(SharedUIApplication.ActiveUIDocument, DraggedDropedNode)

        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Refuses to run the audit while the view model reports it is out of date. If the resource is
    ''' missing or is not a VM_Main, the check is skipped and the audit event is still raised.
    ''' </summary>
    Private Sub Btn_Audit_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim vm = FindResource("MyViewModelInstance")

        If vm IsNot Nothing Then
            Dim vmMainNS As VM_Main = TryCast(vm, VM_Main)
            If vmMainNS IsNot Nothing AndAlso vmMainNS.IsUpToDate = False Then
                System.Windows.Forms.MessageBox.Show("MasterKey and Revit are out of Sync.  Please refresh MasterKey before running the Audit function.",
                    "MasterKey and Revit are out of sync", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)

                Return
            End If
        End If

        SharedCode.extEventAudit.Raise()
    End Sub

    ''' <summary>
    ''' Repeats the last export format. 0 means text and any other value means Excel, so before
    ''' either export button is used the result depends on ExportTypeSelected's initial value.
    ''' </summary>
    Private Sub Btn_ExportSplit_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim vm = FindResource("MyViewModelInstance")
        If vm Is Nothing Then
            Return
        End If
        Dim vmMainNS As VM_Main = TryCast(vm, VM_Main)

        If vmMainNS.ExportTypeSelected = 0 Then
            exporttoTxtFile()
        Else
            exportToExcelFile()
        End If
    End Sub

End Class
