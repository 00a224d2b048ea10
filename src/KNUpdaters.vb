' Two Revit dynamic-model updaters keep keynote data on elements in step with the add-in's keynote
' tree. The tag updater handles added elements. If a tree node is being dragged in, it writes that
' node's number into three keynote parameters of each new element and asks the user before
' replacing a different value; it then records keynote identity data for user-sourced keys. The
' parameter updater handles modified elements and refreshes the same identity data, first from the
' element's keynote and then from its tag. Both read and set module-level state shared with the
' rest of the add-in, such as DraggedDropedNode, ShortKeynote, ManRefresh and
' ProcessedUpdaterOnce.
Imports Autodesk.Revit.DB

''' <summary>
''' Handles element additions, which setupUpdater limits to keynote tags. With a dropped node it
''' stamps that node's number onto the new elements; without one it only refreshes identity data.
''' </summary>
Class KNTagsUpdater
    Implements IUpdater
    ''' <summary>
    ''' Both updaters share this add-in id. Only the second GUID tells them apart, so it must stay
    ''' distinct between them.
    ''' </summary>
    Private Shared m_appId As AddInId = New AddInId(New Guid("7bd38365-5059-4eb0-9190-865649cec5a8"))
    Private Shared m_updaterId As UpdaterId = New UpdaterId(m_appId, New Guid("948bee13-f710-44e4-8f9f-4a15021b46c5"))
    Public Sub Execute(data As UpdaterData) Implements IUpdater.Execute
        Try
            ' Set before any element work, so it is raised even when a declined prompt ends the
            ' call early.
            ProcessedIdle = True
            Dim doc As Document = data.GetDocument
            ' A non-null node means these additions come from a drag-drop. Its content must be a
            ' NodeData_SpecDetail, or the cast throws and the outer handler shows a message box.
            If Not DraggedDropedNode Is Nothing Then
                Dim KNNode As NodeData_SpecDetail = DirectCast(DraggedDropedNode.Content, NodeData_SpecDetail)
                ' Family documents are skipped on both branches, so only project documents are
                ' stamped.
                If doc.IsFamilyDocument() = False Then
                    Dim addedIds As ICollection(Of ElementId) = data.GetAddedElementIds
                    For Each id As ElementId In addedIds
                        Dim elem As Element = doc.GetElement(id)
                        Dim t As Transaction = New Transaction(doc, "Set Keynote")
                        Try
                            ' ShortKeynote chooses the written form: the bare node number, or the
                            ' number with a trailing period, so a node number 12 is written as
                            ' "12" or "12.".
                            If ShortKeynote = True Then
                                Try
                                    ' An element without this parameter throws here. The empty
                                    ' catch swallows that, and the Set below then fails in turn
                                    ' and is absorbed by the surrounding catch.
                                    Dim tmp As String = elem.Parameter(BuiltInParameter.KEYNOTE_NUMBER).AsString
                                    ' The prompt appears only for a different non-empty value. An
                                    ' unset string compares equal to "" in VB, so an unset
                                    ' parameter is also overwritten without asking.
                                    If Not tmp = "" And Not tmp = KNNode.Number Then
                                        Dim r As Boolean = displayWarning(tmp, KNNode.Number)
                                        If r = False Then
                                            ' Declining ends the whole call, so the remaining
                                            ' added elements are left untouched. This flag is set
                                            ' and the dragged node cleared here because the final
                                            ' assignment and the clearing below are not reached.
                                            ProcessedUpdaterOnce = True
                                            DraggedDropedNode = Nothing
                                            Exit Sub
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                                elem.Parameter(BuiltInParameter.KEYNOTE_NUMBER).Set(KNNode.Number)
                            Else
                                Try
                                    Dim tmp As String = elem.Parameter(BuiltInParameter.KEYNOTE_NUMBER).AsString
                                    ' The same check runs against the dotted form, so an existing
                                    ' "12" counts as different from the target "12." and prompts.
                                    If Not tmp = "" And Not tmp = KNNode.Number & "." Then
                                        Dim r As Boolean = displayWarning(tmp, KNNode.Number & ".")
                                        If r = False Then
                                            ProcessedUpdaterOnce = True
                                            DraggedDropedNode = Nothing
                                            Exit Sub
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                                elem.Parameter(BuiltInParameter.KEYNOTE_NUMBER).Set(KNNode.Number & ".")
                            End If
                        Catch ex As Exception

                        End Try

                        ' Keynote text and then the keynote parameter go through the same read,
                        ' confirm and write sequence. Each sits in its own try, so a missing
                        ' parameter does not block the others. A decline at any step stops the
                        ' call, and writes already made to this element stay.
                        Try
                            If ShortKeynote = True Then
                                Try
                                    Dim tmp As String = elem.Parameter(BuiltInParameter.KEYNOTE_TEXT).AsString
                                    If Not tmp = "" And Not tmp = KNNode.Number Then
                                        Dim r As Boolean = displayWarning(tmp, KNNode.Number)
                                        If r = False Then
                                            ProcessedUpdaterOnce = True
                                            DraggedDropedNode = Nothing
                                            Exit Sub
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                                elem.Parameter(BuiltInParameter.KEYNOTE_TEXT).Set(KNNode.Number)
                            Else
                                Try
                                    Dim tmp As String = elem.Parameter(BuiltInParameter.KEYNOTE_TEXT).AsString
                                    If Not tmp = "" And Not tmp = KNNode.Number & "." Then
                                        Dim r As Boolean = displayWarning(tmp, KNNode.Number & ".")
                                        If r = False Then
                                            ProcessedUpdaterOnce = True
                                            DraggedDropedNode = Nothing
                                            Exit Sub
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                                elem.Parameter(BuiltInParameter.KEYNOTE_TEXT).Set(KNNode.Number & ".")
                            End If
                        Catch ex As Exception

                        End Try

                        Try
                            If ShortKeynote = True Then
                                Try
                                    Dim tmp As String = elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).AsString
                                    If Not tmp = "" And Not tmp = KNNode.Number Then
                                        Dim r As Boolean = displayWarning(tmp, KNNode.Number)
                                        If r = False Then
                                            ProcessedUpdaterOnce = True
                                            DraggedDropedNode = Nothing
                                            Exit Sub
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                                elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).Set(KNNode.Number)
                            Else
                                Try
                                    Dim tmp As String = elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).AsString
                                    If Not tmp = "" And Not tmp = KNNode.Number & "." Then
                                        Dim r As Boolean = displayWarning(tmp, KNNode.Number & ".")
                                        If r = False Then
                                            ProcessedUpdaterOnce = True
                                            DraggedDropedNode = Nothing
                                            Exit Sub
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                                elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).Set(KNNode.Number & ".")
                            End If
                        Catch ex As Exception

                        End Try
                        ' Clearing the shared node sends the next updater call down the plain
                        ' branch. Later elements in this loop still use the KNNode captured above.
                        DraggedDropedNode = Nothing
                        Dim param As Parameter = Nothing
                        ' Identity data is written only when the key source reads exactly "User".
                        param = elem.Parameter(BuiltInParameter.KEY_SOURCE_PARAM)
                        If param IsNot Nothing Then
                            If param.AsString = "User" Then
                                Dim knInfo As cl_kn_NextGenDoc
                                ' When the tag lookup returns Nothing, the fallback records the
                                ' element under the "custom" parent with no GUID and empty number
                                ' and text.
                                knInfo = getKNInfoFromTag(id, data.GetDocument())
                                If Not knInfo Is Nothing Then
                                    Try
                                        ' A failed write is swallowed for this element alone, so
                                        ' the loop carries on with the rest.
                                        writeElementGUIDData(knInfo.KeynoteParant, knInfo.KeynoteGUID, doc.GetElement(id), knInfo.KeynoteNo, knInfo.KeynoteText)
                                    Catch ex As Exception

                                    End Try
                                Else
                                    'write with new guid
                                    Try
                                        writeElementGUIDData("custom", Nothing, doc.GetElement(id), "", "")
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If

                        End If
                    Next
                End If
            Else
                ' Without a dragged node, keynote parameters are never changed and no prompt
                ' appears; only user-sourced keys get identity data.
                If doc.IsFamilyDocument() = False Then
                    Dim addedIds As ICollection(Of ElementId) = data.GetAddedElementIds
                    For Each id As ElementId In addedIds
                        Dim param As Parameter = Nothing
                        param = doc.GetElement(id).Parameter(BuiltInParameter.KEY_SOURCE_PARAM)
                        If param IsNot Nothing Then
                            If param.AsString = "User" Then
                                Dim knInfo As cl_kn_NextGenDoc
                                knInfo = getKNInfoFromTag(id, data.GetDocument())
                                If Not knInfo Is Nothing Then
                                    Try
                                        writeElementGUIDData(knInfo.KeynoteParant, knInfo.KeynoteGUID, doc.GetElement(id), knInfo.KeynoteNo, knInfo.KeynoteText)
                                    Catch ex As Exception

                                    End Try
                                Else
                                    'write with new guid
                                    Try
                                        writeElementGUIDData("custom", Nothing, doc.GetElement(id), "", "")
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If

                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Any error that escapes the inner handlers, including the node cast, is shown to the
            ' user with its stack trace rather than passed on.
            MsgBox(ex.Message.ToString & vbCrLf & ex.StackTrace)
        End Try
        ' Reached on normal completion and after the error box, but not after a declined prompt.
        ' That is why those exits set the flag themselves.
        ProcessedUpdaterOnce = True
    End Sub
    ''' <summary>
    ''' Returns True only when the user answers Yes. The old and new values are shown as given, for
    ''' example replacing "12" with "12.".
    ''' </summary>
    Private Function displayWarning(oldtxt As String, newtxt As String) As Boolean
        Dim rslt As System.Windows.Forms.DialogResult = System.Windows.Forms.MessageBox.Show("You are about to replace Keynote " & oldtxt & " with new keynote " & newtxt & _
                                                                                    "  This will effect all instances of this element in this project.  Are you sure you want to do this?", "Keynote Warning.", _
                                                                                    System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
        If rslt = System.Windows.Forms.DialogResult.Yes Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function GetAdditionalInformation() As String Implements IUpdater.GetAdditionalInformation
        Return "Dortedex - MasterKey"
    End Function

    Public Function GetChangePriority() As ChangePriority Implements IUpdater.GetChangePriority
        ' The change priority orders this updater among the updaters triggered by the same change.
        Return ChangePriority.DetailComponents
    End Function

    Public Function GetUpdaterId() As UpdaterId Implements IUpdater.GetUpdaterId
        ' The same static id is returned on every call, since registration and triggers are keyed
        ' on it.
        Return m_updaterId
    End Function

    Public Function GetUpdaterName() As String Implements IUpdater.GetUpdaterName
        Return "MasterKey"
    End Function

End Class

''' <summary>
''' Refreshes identity data on modified elements. The element's own keynote parameter is tried
''' first, then its tag if the key is user-sourced.
''' </summary>
Class KNParmUpdater
    Implements IUpdater

    Private Shared m_appId As AddInId = New AddInId(New Guid("7bd38365-5059-4eb0-9190-865649cec5a8"))
    Private Shared m_updaterId As UpdaterId = New UpdaterId(m_appId, New Guid("24b3eaa1-b364-4051-bd40-37ab8f0ef599"))

    Public Sub Execute(ByVal data As UpdaterData) Implements IUpdater.Execute
        Try
            ' While ManRefresh is True the whole call is skipped, so changes made in that window
            ' get no identity data.
            If ManRefresh = True Then
                Exit Sub
            End If
            Dim doc As Document = data.GetDocument()
            Dim modifiedIds As ICollection(Of ElementId) = data.GetModifiedElementIds()
            ' An exception not caught inside the loop, such as an id that resolves to no element,
            ' ends the call silently and leaves later modified elements unprocessed.
            For Each id As ElementId In modifiedIds
                Dim elem As Element = doc.GetElement(id)
                ' Only elements that expose a keynote parameter take this first path. The others
                ' still reach the key-source check below.
                Dim param1 As Parameter = elem.Parameter(BuiltInParameter.KEYNOTE_PARAM)
                If Not param1 Is Nothing Then

                    Dim knInfo As cl_kn_NextGenDoc
                    knInfo = getKNInfoFromElement(id, data.GetDocument())
                    Try
                        If Not knInfo Is Nothing Then
                            ' Orphaned keynotes are left as they are. A missing lookup result
                            ' writes the "custom" record directly, and a failed write is retried
                            ' once in that form.
                            If Not knInfo.KeynoteType = "Orphaned" Then
                                writeElementGUIDData(knInfo.KeynoteParant, knInfo.KeynoteGUID, doc.GetElement(id), knInfo.KeynoteNo, knInfo.KeynoteText)
                            End If
                        Else
                            'write with new guid
                            writeElementGUIDData("custom", Nothing, doc.GetElement(id), "", "")
                        End If
                    Catch ex As Exception
                        Try
                            writeElementGUIDData("custom", Nothing, doc.GetElement(id), "", "")
                        Catch ex1 As Exception

                        End Try
                    End Try

                End If
                Dim param As Parameter = Nothing
                param = elem.Parameter(BuiltInParameter.KEY_SOURCE_PARAM)
                If Not param Is Nothing Then
                    If param.AsString = "User" Then
                        Dim knInfo As cl_kn_NextGenDoc
                        knInfo = getKNInfoFromTag(id, data.GetDocument())
                        If Not knInfo Is Nothing Then
                            Try
                                ' The tag path also skips "Removed". An element can pass through
                                ' both paths and be written twice in one call.
                                If Not knInfo.KeynoteType = "Orphaned" AndAlso Not knInfo.KeynoteType = "Removed" Then
                                    writeElementGUIDData(knInfo.KeynoteParant, knInfo.KeynoteGUID, doc.GetElement(id), knInfo.KeynoteNo, knInfo.KeynoteText)
                                End If
                            Catch ex As Exception

                            End Try
                        Else
                            'write with new guid
                            Try
                                writeElementGUIDData("custom", Nothing, doc.GetElement(id), "", "")
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    
    Public Function GetAdditionalInformation() As String Implements IUpdater.GetAdditionalInformation
        Return "MasterKeyver2"
    End Function

    Public Function GetChangePriority() As ChangePriority Implements IUpdater.GetChangePriority
        ' This updater uses a different change priority from the tag updater, which affects where
        ' it runs in the update order.
        Return ChangePriority.Views
    End Function

    Public Function GetUpdaterId() As UpdaterId Implements IUpdater.GetUpdaterId
        Return m_updaterId
    End Function

    Public Function GetUpdaterName() As String Implements IUpdater.GetUpdaterName
        Return "Calnonor Update"
    End Function

End Class
