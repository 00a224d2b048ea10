' Builds the data for a keynote audit view in Revit. It produces a tree of the active document's
' keynote table entries and a list of element types, materials and tags whose note value is not a
' key in that table. The constructor fills the tree first and the element list second, each
' through its property setter, so bound views get a PropertyChanged notification. Both builders
' read the active document through SharedCode.SharedUIApplication, so that must be set before
' construction.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Imports Autodesk.Revit.DB

Public Class VM_Audit
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Backing field for the tree; it holds Nothing when populateKeynotesTree fails.
    ''' </summary>
    Private _NodeInfo_AuditKeyNotes As ObservableCollection(Of AuditKeyNotes)
    Private _ElementAssignments As ObservableCollection(Of Audit_UnassignedElements)

    Public Property NodeInfo_AuditKeyNotes As ObservableCollection(Of AuditKeyNotes)
        Set(value As ObservableCollection(Of AuditKeyNotes))
            _NodeInfo_AuditKeyNotes = value
            RaisedOnPropertyChanged("NodeInfo_AuditKeyNotes")
        End Set
        Get
            Return _NodeInfo_AuditKeyNotes
        End Get
    End Property

    Public Property ElementAssignments As ObservableCollection(Of Audit_UnassignedElements)
        Get
            Return _ElementAssignments
        End Get
        Set(value As ObservableCollection(Of Audit_UnassignedElements))
            _ElementAssignments = value
            RaisedOnPropertyChanged("ElementAssignments")
        End Set
    End Property

    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name passed in must match the property name exactly, or bound views will not refresh.
    ''' </summary>
    Sub RaisedOnPropertyChanged(PropertyName As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))

    End Sub

    ''' <summary>
    ''' An exception is shown in a message box and construction still completes. If the element scan
    ''' throws, ElementAssignments stays Nothing.
    ''' </summary>
    Public Sub New()
        Try
            NodeInfo_AuditKeyNotes = populateKeynotesTree()
            ElementAssignments = populateUnrelatedElementsData()

        Catch ex As Exception
            MsgBox(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
        End Try
    End Sub

    Private Function populateUnrelatedElementsData() As ObservableCollection(Of Audit_UnassignedElements)

        Dim doc As Document = SharedCode.SharedUIApplication.ActiveUIDocument.Document
        Dim kTable As KeynoteTable = KeynoteTable.GetKeynoteTable(doc)
        ' These entries are used here only to test whether an element's note is a known key.
        Dim knEntries As KeynoteEntries = kTable.GetKeyBasedTreeEntries

        Dim rows As ObservableCollection(Of Audit_UnassignedElements) = New ObservableCollection(Of Audit_UnassignedElements)

        Dim tagCollector As FilteredElementCollector = New FilteredElementCollector(SharedCode.SharedUIApplication.ActiveUIDocument.Document)

        ' Element types pass the first filter; material elements are not types, so the OR with the
        ' Materials category adds them too.
        Dim filterModels As ElementFilter = New LogicalOrFilter(New ElementIsElementTypeFilter, New ElementCategoryFilter(BuiltInCategory.OST_Materials))

        Dim newCollect As FilteredElementCollector = New FilteredElementCollector(SharedCode.SharedUIApplication.ActiveUIDocument.Document)

        newCollect.WherePasses(filterModels)

        Try
            ' A separate collector is used because filters on one collector accumulate. If the
            ' union fails, the list holds only types and materials.
            newCollect.UnionWith(tagCollector.OfClass(GetType(IndependentTag)))
        Catch ex As Exception

        End Try

        For Each elem As Element In newCollect
            Try
                ' Elements without a category are skipped because Category.Name is read when
                ' building the row.
                If elem.Category Is Nothing Then
                    Continue For
                ElseIf TypeOf elem Is IndependentTag Then
                    Dim namedByAuthor As Parameter = Nothing
                    ' A tag is kept when this parameter is absent. When the parameter is present,
                    ' only the value "User" keeps the tag.
                    namedByAuthor = elem.Parameter(BuiltInParameter.TYPE_IS_FAMILY_NAMED_BY_AUTHOR)

                    If namedByAuthor IsNot Nothing Then
                        If namedByAuthor.AsString = "User" Then

                        Else
                            Continue For
                        End If
                    End If

                End If

                Dim existingKeynote As String = ""

                Dim noteValue As String = ""
                Try
                    ' Later non-empty reads overwrite earlier ones, so the plumbing fabrication
                    ' note wins over the isometric note, and both win over the keynote parameter.
                    ' A missing parameter throws here and is ignored. A null string compares equal
                    ' to "" in VB, so elements with no note at all are skipped below.
                    noteValue = elem.Parameter(BuiltInParameter.KEYNOTE_PARAM).AsValueString


                    existingKeynote = noteValue

                Catch ex As Exception

                End Try

                Try
                    noteValue = elem.Parameter(BuiltInParameter.PLUMBING_ISOMETRIC_NOTE).AsValueString


                    If noteValue <> "" Then existingKeynote = noteValue

                Catch ex As Exception

                End Try

                Try
                    noteValue = elem.Parameter(BuiltInParameter.PLUMBING_FAB_NOTE).AsValueString


                    If noteValue <> "" Then existingKeynote = noteValue

                Catch ex As Exception

                End Try


                ' Elements with an empty note are skipped, so only notes missing from the table
                ' are listed.
                If existingKeynote <> "" Then

                    ' This is an exact, case-sensitive match against every key. For example, a
                    ' note "A1" against keys "A" and "A1" is found, so the element is skipped.
                    Dim found = knEntries.Where(Function(x) x.Key = existingKeynote).ToList

                    If found.Count > 0 Then
                        Continue For
                    End If
                Else
                    Continue For
                End If

                Dim currentowner As String = ""

                ' Every row starts with Modified set to False.
                Dim changed As Boolean = False

                ' In a non-workshared file, the current user is always the owner.
                If doc.IsWorkshared = False Then

                    currentowner = doc.Application.Username


                Else

                    Try

                        ' currentowner receives the owner name from the call. It keeps another
                        ' user's name only when that user owns the element; otherwise it is
                        ' replaced by the current user. If the call throws, it stays "".
                        Dim ownerStatus As CheckoutStatus = WorksharingUtils.GetCheckoutStatus(doc, elem.Id, currentowner)

                        If ownerStatus <> CheckoutStatus.OwnedByOtherUser Then
                            currentowner = doc.Application.Username
                        End If


                    Catch ex As Exception

                    End Try
                End If


                Try
                    Dim tempData As Audit_UnassignedElements = New Audit_UnassignedElements With {
                                .ElementName = elem.Name,
                                .ElementCategory = elem.Category.Name,
                                .ElementID = elem.Id.Value.ToString,
                                .ExistingKeynote = existingKeynote,
                                .Modified = changed,
                                .Owner = currentowner
                                }

                    Try
                        ' Family types are shown as "Family - Type", for example "Door - Single"
                        ' rather than just "Single".
                        If TypeOf elem Is FamilySymbol Then
                            Dim fs As FamilySymbol = elem
                            tempData.ElementName = fs.FamilyName & " - " & elem.Name
                        End If

                    Catch ex As Exception

                    End Try
                    ' A failure while building one row drops only that element, and the loop
                    ' continues.
                    rows.Add(tempData)

                Catch ex As Exception

                End Try


            Catch ex As Exception

            End Try
        Next

        Return rows


    End Function

    Private Function populateKeynotesTree() As ObservableCollection(Of AuditKeyNotes)
        Try

            Dim rootNodes As ObservableCollection(Of AuditKeyNotes) = New ObservableCollection(Of AuditKeyNotes)

            ' These two fixed choice nodes sit above the keynote roots. They have no text, and
            ' their SubKeyNotes is left unset.
            Dim remove As AuditKeyNotes = New AuditKeyNotes With {
                    .KeyNoteNo = "REMOVE KEYNOTE"
                }

            Dim leave As AuditKeyNotes = New AuditKeyNotes With {
                    .KeyNoteNo = "LEAVE UNASSIGNED"
                }

            rootNodes.Add(remove)
            rootNodes.Add(leave)

            Dim kTable As KeynoteTable = KeynoteTable.GetKeynoteTable(SharedCode.SharedUIApplication.ActiveUIDocument.Document)
            Dim knEntries As KeynoteEntries = kTable.GetKeyBasedTreeEntries

            ' Roots are entries with an empty parent key. A Nothing parent key also compares equal
            ' to "" in VB, so it counts as a root too.
            For Each kn As KeynoteEntry In knEntries.Where(Function(x) x.ParentKey = "").ToList

                Dim tempNode As AuditKeyNotes = New AuditKeyNotes With {
                        .KeyNoteNo = kn.Key,
                        .KeyNoteText = kn.KeynoteText,
                        .KeyNoteParent = kn.ParentKey,
                        .SubKeyNotes = New ObservableCollection(Of AuditKeyNotes)
                    }

                PopulateSubkeynotes(tempNode, kTable, knEntries)

                rootNodes.Add(tempNode)
            Next

            Return rootNodes
        Catch ex As Exception
            MsgBox(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
        End Try
        ' Reached only after an exception, so the tree property then holds Nothing.
        Return Nothing
    End Function

    Private Sub PopulateSubkeynotes(parentNode As AuditKeyNotes, knTable As KeynoteTable, knEntries As KeynoteEntries)
        Try

            ' Each call scans every entry for children of this node's key, so building the whole
            ' tree reads the entry list once per node.
            Dim kNodes As List(Of KeyBasedTreeEntry) = knEntries.Where(Function(x) x.ParentKey = parentNode.KeyNoteNo).ToList
            For Each KN As KeynoteEntry In kNodes


                Dim tempNode As AuditKeyNotes = New AuditKeyNotes With {
                        .KeyNoteNo = KN.Key,
                        .KeyNoteText = KN.KeynoteText,
                        .KeyNoteParent = KN.ParentKey,
                        .SubKeyNotes = New ObservableCollection(Of AuditKeyNotes)
                    }

                ' Recursion fills the child's own subtree before the child is attached, so
                ' children appear in table order at each level.
                PopulateSubkeynotes(tempNode, knTable, knEntries)

                parentNode.SubKeyNotes.Add(tempNode)
            Next
        Catch ex As Exception
            ' An error here leaves this node with the children added so far, and the caller
            ' carries on with its remaining siblings.
            MsgBox(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
        End Try
    End Sub
End Class
