Imports System.Windows
Imports Autodesk.Revit.DB
Imports Syncfusion.UI.Xaml.TreeView
''' <summary>
''' Audit window for assigning keynotes to elements and writing them into the given document.
''' </summary>
Public Class Frm_Audit
	Inherits System.Windows.Window

	Dim _doc As Document

	Sub New(doc As Document)
		InitializeComponent()
		_doc = doc
	End Sub

	Private Sub treeView_ItemDoubleTapped(sender As Object, e As ItemDoubleTappedEventArgs)
		Try
			Dim viewModelResource = FindResource("MyViewModelInstance") ' "MyViewModelInstance" is the Key assigned in resource
			If viewModelResource IsNot Nothing AndAlso TypeOf viewModelResource Is VM_Audit Then
				' Perform validation or access ViewModel properties
				Dim item As AuditKeyNotes = TryCast(e.Node.Content, AuditKeyNotes)

				If item IsNot Nothing Then
					'Assign Element to a Keynote, if there is more than one element selected in the DataGrid of Unassigned elements, assign the keynote to all the selected elements
					'Need to check that the HostUsername is the same as the username of the owner, otherwise give a warning message
					For Each unassignedElement As Audit_UnassignedElements In dataGrid.SelectedItems
						' Rows owned by another user are skipped without a message.
						If _doc.Application.Username = unassignedElement.Owner Then
							' Choosing LEAVE UNASSIGNED shows the choice on the row but does not
							' mark it for writing.
							If item.KeyNoteNo.ToLower = "leave unassigned" Then
								unassignedElement.NewAssignedKeynote = item.KeyNoteNo
								unassignedElement.Modified = False
							Else
								unassignedElement.NewAssignedKeynote = item.KeyNoteNo
								unassignedElement.Modified = True
							End If
						End If
					Next

					'Clear current selected elements from Datagrid selection
					dataGrid.SelectedItems.Clear()

				End If
			End If
		Catch ex As Exception
			MsgBox(ex.Message.ToString + vbCrLf + ex.StackTrace.ToString)
		End Try
	End Sub

	Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
		Me.Close()
	End Sub

	Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
		Try
			Dim viewModelResource = FindResource("MyViewModelInstance") ' "MyViewModelInstance" is the Key assigned in resource
			If viewModelResource IsNot Nothing AndAlso TypeOf viewModelResource Is VM_Audit Then
				' The view model is read from the grid's DataContext, not from the resource
				' checked above.
				Dim viewModel As VM_Audit = DirectCast(dataGrid.DataContext, VM_Audit)

				'Assign Keynote to element with a check in front of it
				Dim lsSelectedElementForAssignment As List(Of Audit_UnassignedElements) = viewModel.ElementAssignments.Where(Function(x) x.Modified = True).ToList()

				' Every processed row is removed from the list, whether or not it was written.
				For Each sl As Audit_UnassignedElements In lsSelectedElementForAssignment
					'Check if the Keynote number is the same as the Existing Keynote
					If sl.ExistingKeynote = sl.NewAssignedKeynote Then
						'Can do nothing as the Keynote is NOT Changing
					Else
						'Create a transaction
						Dim t As New Transaction(_doc, "Assign Keynote")
						t.Start()
						Try
							Dim sKeynote As String = sl.NewAssignedKeynote
							' "remove keynote" becomes an empty string, which clears the
							' parameter.
							If sKeynote.ToLower = "remove keynote" Then
								sKeynote = ""
							End If
							' A non-numeric ElementID throws here, and the error is shown.
							Dim elemID As New ElementId(Long.Parse(sl.ElementID))
							Dim param As Parameter = _doc.GetElement(elemID).LookupParameter("Keynote")
							If param IsNot Nothing Then
								param.Set(sKeynote)
							Else
								MsgBox("Keynote parameter not found")
							End If
						Catch ex As Exception
							MsgBox(ex.Message.ToString + vbCrLf + ex.StackTrace.ToString)
						End Try
						' Commit runs even after a caught error, so each element has its own
						' transaction and earlier writes are kept.
						t.Commit()
					End If

					'Remove the element from the list of unassigned elements
					viewModel.ElementAssignments.Remove(sl)
				Next

			End If
		Catch ex As Exception
			MsgBox(ex.Message.ToString + vbCrLf + ex.StackTrace.ToString)
		End Try
	End Sub
End Class
