' Reloads the document's keynote table from its external source as a Revit external event, then
' reconciles elements. For workshared models it also synchronizes with central and gives up
' borrowed elements. Execute refuses to start when another user holds the keynote table, then
' chooses between a full ReloadLatest and a table-only reload, setting the shared ManRefresh flag
' and SharedVM progress state around the work. SetData clears the completion flag that Execute
' sets only at the end of a full run, so callers can poll IsCompleted after raising the event.
' GetElementsWithSchema separately gathers elements carrying a given extensible storage schema
' into cl_ExistingRevitElements records.
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Public Class ExtEvent_ReloadSpec
	Implements IExternalEventHandler

	'Revit API Method to Load Keynotes from External Source to Revit Application
	Public _data As String
	Public Property Test As String = ""
	Dim _isCompleted As Boolean
	Public Sub Execute(app As Autodesk.Revit.UI.UIApplication) Implements IExternalEventHandler.Execute

		ManRefresh = True
		SharedVM.Status = "Reloading Spec... "
		SharedVM.PBarVisibility = Visibility.Visible

		'Get the Keynote table and see if its checked out by another user
		Dim gKt As Autodesk.Revit.DB.KeynoteTable = Autodesk.Revit.DB.KeynoteTable.GetKeynoteTable(app.ActiveUIDocument.Document)

		If app.ActiveUIDocument.Document.IsWorkshared Then
			Dim tableOwner = ""
			' GetCheckoutStatus fills tableOwner by reference, so the message names the holder;
			' the progress bar and ManRefresh are reset here because the normal end of Execute is
			' skipped and _isCompleted stays False.
			Dim tableStatus As Autodesk.Revit.DB.CheckoutStatus = WorksharingUtils.GetCheckoutStatus(app.ActiveUIDocument.Document, gKt.Id, tableOwner)

			If tableStatus = CheckoutStatus.OwnedByOtherUser Then
				Dim msg As String = "The Keynote Table is currently checked out by " & tableOwner & ". Please try again later."
				TaskDialog.Show("Keynote Table Checked Out", msg)
				SharedVM.PBarVisibility = Visibility.Hidden
				ManRefresh = False
				Exit Sub
			End If
		End If

		If app.ActiveUIDocument.Document.IsWorkshared Then

			Dim status As ModelUpdatesStatus = WorksharingUtils.GetModelUpdatesStatus(app.ActiveUIDocument.Document, gKt.Id)
			' When the table was deleted in central, ReloadLatest pulls the central model instead
			' of reloading the table's external resource.
			If status = ModelUpdatesStatus.DeletedInCentral Then
				Dim options As ReloadLatestOptions = New ReloadLatestOptions()
				app.ActiveUIDocument.Document.ReloadLatest(options)

			Else
				reloadResource(app.ActiveUIDocument.Document)
			End If
		Else
			reloadResource(app.ActiveUIDocument.Document)
		End If

		' Runs after whichever reload branch was taken, so elements are reconciled against the
		' table as it now stands.
		reconcileElements(app.ActiveUIDocument.Document)

		If app.ActiveUIDocument.Document.IsWorkshared Then
			' Synchronizing before relinquishing sends local changes to central before borrowed
			' elements are released; only non-workshared runs log completion and rebuild the spec
			' detail source.
			app.ActiveUIDocument.Document.SynchronizeWithCentral(New TransactWithCentralOptions(), New SynchronizeWithCentralOptions())
			RelinquishAllBorrowedElements(app.ActiveUIDocument.Document)
		Else
			Logger("Finshed Reloading Spec... ")
			SharedVM.UseCache = True
			SharedVM.GenerateSpecDetailSource()
		End If

		SharedVM.PBarVisibility = Visibility.Hidden
		ManRefresh = False
		_isCompleted = True

	End Sub

	Public Function GetElementsWithSchema(doc As Document, schemaGuid As Guid) As List(Of cl_ExistingRevitElements)

		Dim setElements As New List(Of cl_ExistingRevitElements)

		' Step 2: Get the Schema
		Dim schema As Autodesk.Revit.DB.ExtensibleStorage.Schema = Autodesk.Revit.DB.ExtensibleStorage.Schema.Lookup(schemaGuid)

		' An unregistered schema GUID yields an empty list rather than Nothing.
		If schema Is Nothing Then
			Return setElements
		End If

		Dim elementCollector As FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(doc)
		'Filter out ElementTypes because they cannot be used as Dependent Elements and the ElementId = ElementId.InvalidElementId
		Dim filter As ElementFilter = New LogicalOrFilter(New ElementIsElementTypeFilter(), New ElementCategoryFilter(BuiltInCategory.OST_Materials))
		Dim elementEnumerator As FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(SharedUIApplication.ActiveUIDocument.Document)
		elementEnumerator.WherePasses(filter)
		Try
			elementEnumerator.UnionWith(elementCollector.OfClass(GetType(Autodesk.Revit.DB.IndependentTag)))
		Catch ex As Exception

		End Try

		For Each Element As Element In elementEnumerator

			Dim entity As Autodesk.Revit.DB.ExtensibleStorage.Entity = Element.GetEntity(schema)

			If entity IsNot Nothing AndAlso entity.IsValid Then

				Dim _wsGUID As String = ""
				Dim _clauseGUID As String = ""
				Dim _keyNoteNo As String = ""
				Dim _keynoteText As String = ""

				' Each field is read separately, so a missing field leaves only that value as an
				' empty string.
				Try
					_wsGUID = entity.Get(Of String)(schema.GetField("WS_GUID"))
				Catch ex As Exception

				End Try

				Try
					_clauseGUID = entity.Get(Of String)(schema.GetField("Cluase_GUID"))
				Catch ex As Exception

				End Try

				Try
					_keyNoteNo = entity.Get(Of String)(schema.GetField("Cluase_KeyValue"))
				Catch ex As Exception

				End Try

				Try
					_keynoteText = entity.Get(Of String)(schema.GetField("Cluase_KeyText"))
				Catch ex As Exception

				End Try

				Dim _usernameWhoOwnsRecord As String = ""
				' Owner is the current user unless another user has the element checked out, in
				' which case the name GetCheckoutStatus wrote is kept; e.g. NotOwned or
				' OwnedByCurrentUser gives doc.Application.Username.
				If Not doc.IsWorkshared Then
					_usernameWhoOwnsRecord = doc.Application.Username
				Else

					Try
						Dim _checkoutStatus As CheckoutStatus = WorksharingUtils.GetCheckoutStatus(doc, Element.Id, _usernameWhoOwnsRecord)
						If _checkoutStatus <> CheckoutStatus.OwnedByOtherUser Then
							_usernameWhoOwnsRecord = doc.Application.Username
						End If
					Catch ex As Exception

					End Try
				End If


				Dim rvtElement As New cl_ExistingRevitElements
				rvtElement.ElementName = Element.Name
				rvtElement.ElementID = Element.Id
				rvtElement.KeynoteNo = _keyNoteNo
				rvtElement.KeynoteText = _keynoteText
				rvtElement.KeynoteWSGUID = _wsGUID
				rvtElement.KeynoteClauseGUID = _clauseGUID
				rvtElement.OwnerName = _usernameWhoOwnsRecord
				rvtElement.Cat = Element.Category.Name
				' CType throws for anything that is not a FamilySymbol, leaving FamilyName unset
				' for tags and materials.
				Try
					Dim fs As FamilySymbol = CType(Element, FamilySymbol)
					rvtElement.FamilyName = fs.FamilyName
				Catch ex As Exception

				End Try
				setElements.Add(rvtElement)

			End If
		Next

		Return setElements

	End Function

	Private Sub RelinquishAllBorrowedElements(doc As Document)
		Dim copts As TransactWithCentralOptions = New Autodesk.Revit.DB.TransactWithCentralOptions()
		' RelinquishOptions(True) already selects every category; the flags set after it repeat
		' that choice.
		Dim ropts As RelinquishOptions = New RelinquishOptions(True)
		ropts.UserWorksets = True
		ropts.CheckedOutElements = True
		ropts.FamilyWorksets = True
		ropts.StandardWorksets = True
		ropts.ViewWorksets = True

		WorksharingUtils.RelinquishOwnership(doc, ropts, copts)
	End Sub

	''' <summary>
	''' Reload runs in its own transaction, rolled back on Failure or when Reload throws. Versions
	''' are logged before and after for comparison. Exceptions are logged and not rethrown.
	''' </summary>
	Private Sub reloadResource(doc As Document)

		Dim gLoadResult As Autodesk.Revit.DB.KeyBasedTreeEntriesLoadResults = New Autodesk.Revit.DB.KeyBasedTreeEntriesLoadResults()

		Dim failureMessages As List(Of Autodesk.Revit.DB.FailureMessage) = New List(Of Autodesk.Revit.DB.FailureMessage)

		Try
			Logger("Going to reload Reosurce.")
			Dim gKt As Autodesk.Revit.DB.KeynoteTable = Autodesk.Revit.DB.KeynoteTable.GetKeynoteTable(doc)
			Dim gTar As Autodesk.Revit.DB.ExternalResourceReference = gKt.GetExternalResourceReference(Autodesk.Revit.DB.ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable)

			Logger("Keynote Table version before Reload = " + gTar.Version.ToString)

			Dim resourceLoadStatus As Autodesk.Revit.DB.ExternalResourceLoadStatus
			' Reload needs an open transaction; a Failure status rolls it back so nothing partial
			' is committed, while any other status commits.
			Using t As Autodesk.Revit.DB.Transaction = New Transaction(doc, "Reload")
				t.Start()
				resourceLoadStatus = gKt.Reload(gLoadResult)

				If (resourceLoadStatus = ExternalResourceLoadStatus.Failure) Then
					t.RollBack()
				Else
					t.Commit()
				End If
			End Using

			Dim gTar2 As Autodesk.Revit.DB.ExternalResourceReference = gKt.GetExternalResourceReference(Autodesk.Revit.DB.ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable)

			Logger("Keynote Table version after Reload = " + gTar2.Version.ToString)


			Try
				Logger("Reloading Keynote Table for Document => " + doc.PathName.ToString)
			Catch ex As Exception

			End Try

			Logger("Reload was???? => " + resourceLoadStatus.ToString)
			failureMessages = gLoadResult.GetFailureMessages()

			Logger("Msg Failure count => " + failureMessages.Count.ToString())
			For Each msg In failureMessages
				Logger(msg.GetDescriptionText())
			Next

			Logger("Sucessfully Reloaded Resource.")

		Catch ex As Exception
			Logger(ex.Message.ToString + vbCrLf + ex.StackTrace.ToString)
		Finally

			' Finally runs on both paths, so after a successful load the messages are logged a
			' second time; if an exception came before they were read, the empty starting list is
			' logged with count 0.
			Logger("Msg Failure count => " + failureMessages.Count.ToString())
			For Each msg In failureMessages
				Logger(msg.GetDescriptionText())
			Next
		End Try

	End Sub

	Public Function GetName() As String Implements IExternalEventHandler.GetName
	End Function

	''' <summary>
	''' Called before raising the event; IsCompleted then reads False until the next full Execute.
	''' </summary>
	Public Sub SetData(data As String)
		Me._data = data
		Me._isCompleted = False
	End Sub

	Public Function IsCompleted() As Boolean
		Return Me._isCompleted
	End Function

End Class
