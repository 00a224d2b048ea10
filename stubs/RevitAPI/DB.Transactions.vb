' Stand-in for Revit (Autodesk.Revit.DB transactions, worksharing, updaters): only the members that
' CyviZo calls, plus the host's side (UpdaterData constructor, UpdaterRegistry.RunUpdaters).
Namespace Autodesk.Revit.DB

    Public Enum TransactionStatus
        Uninitialized = 0
        Started = 1
        RolledBack = 2
        Committed = 3
    End Enum

    ''' <summary>One document change; may be started again after Commit or RollBack.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly doc As Document
        Private status As TransactionStatus = TransactionStatus.Uninitialized
        Friend ReadOnly Undo As New List(Of Action)

        Public Sub New(document As Document, name As String)
            doc = document
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        ''' <summary>Throws when this or another transaction of the document is already open.</summary>
        Public Function Start() As TransactionStatus
            If status = TransactionStatus.Started Then Throw New InvalidOperationException("The transaction has already been started.")
            If doc.OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("Starting a new transaction is not permitted: another transaction is open.")
            doc.OpenTransaction = Me
            Undo.Clear()
            status = TransactionStatus.Started
            Return status
        End Function

        ''' <summary>
        ''' Unlike Revit, Commit runs no failure handling and no registered updaters; it only frees
        ''' the document for the next Start, and the host must call UpdaterRegistry.RunUpdaters
        ''' itself.
        ''' </summary>
        Public Function Commit() As TransactionStatus
            Close()
            status = TransactionStatus.Committed
            Return status
        End Function

        ''' <summary>Undoes the changes made while the transaction was open.</summary>
        Public Function RollBack() As TransactionStatus
            Close()
            ' Changes are reverted only through the actions recorded in Undo, newest first,
            ' whereas Revit rolls back every change made in the transaction.
            For i = Undo.Count - 1 To 0 Step -1
                Undo(i)()
            Next
            Undo.Clear()
            status = TransactionStatus.RolledBack
            Return status
        End Function

        Private Sub Close()
            If status <> TransactionStatus.Started Then Throw New InvalidOperationException("The transaction has not been started.")
            doc.OpenTransaction = Nothing
        End Sub

        ''' <summary>An open transaction is rolled back.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If status = TransactionStatus.Started Then RollBack()
        End Sub
    End Class

    '--- Worksharing ---

    Public Enum CheckoutStatus
        OwnedByCurrentUser = 0
        OwnedByOtherUser = 1
        NotOwned = 2
    End Enum

    Public Enum ModelUpdatesStatus
        CurrentWithCentral = 0
        NotYetInCentral = 1
        UpdatedInCentral = 2
        DeletedInCentral = 3
    End Enum

    Public Class ReloadLatestOptions
    End Class

    Public Class TransactWithCentralOptions
    End Class

    Public Class SynchronizeWithCentralOptions
    End Class

    Public Class RelinquishOptions
        Public Sub New(relinquishEverything As Boolean)
            UserWorksets = relinquishEverything
            CheckedOutElements = relinquishEverything
            FamilyWorksets = relinquishEverything
            StandardWorksets = relinquishEverything
            ViewWorksets = relinquishEverything
        End Sub
        Public Property UserWorksets As Boolean
        Public Property CheckedOutElements As Boolean
        Public Property FamilyWorksets As Boolean
        Public Property StandardWorksets As Boolean
        Public Property ViewWorksets As Boolean
    End Class

    Public NotInheritable Class WorksharingUtils
        Private Sub New()
        End Sub

        ''' <summary>Owner is the element's CheckoutOwner (current user, another user, or "").</summary>
        Public Shared Function GetCheckoutStatus(document As Document, elementId As ElementId, ByRef owner As String) As CheckoutStatus
            Dim e = document.GetElement(elementId)
            If e Is Nothing Then Throw New ArgumentException("The element does not exist in the document.")
            owner = e.CheckoutOwner
            If String.IsNullOrEmpty(owner) Then Return CheckoutStatus.NotOwned
            Return If(owner = document.Application.Username, CheckoutStatus.OwnedByCurrentUser, CheckoutStatus.OwnedByOtherUser)
        End Function

        Public Shared Function GetModelUpdatesStatus(document As Document, elementId As ElementId) As ModelUpdatesStatus
            Dim e = document.GetElement(elementId)
            If e Is Nothing Then Throw New ArgumentException("The element does not exist in the document.")
            Return e.ModelUpdatesStatus
        End Function

        ''' <summary>Releases the elements the current user has checked out.</summary>
        Public Shared Sub RelinquishOwnership(document As Document, generalCategories As RelinquishOptions, options As TransactWithCentralOptions)
            ' Only the CheckedOutElements flag is read and the options argument is ignored, so no
            ' worksets are released and nothing reaches a central model, unlike Revit.
            If Not generalCategories.CheckedOutElements Then Return
            For Each e In document.Elements.Where(Function(x) x.CheckoutOwner = document.Application.Username)
                e.CheckoutOwner = ""
            Next
        End Sub
    End Class

    '--- Dynamic model update ---

    Public Enum ChangePriority
        Annotations = 0
        DetailComponents = 1
        Views = 2
    End Enum

    Public Class AddInId
        Public Sub New(val As Guid)
            GUID = val
        End Sub
        Public ReadOnly Property GUID As Guid
    End Class

    ''' <summary>Equal by value (add-in GUID and updater GUID).</summary>
    Public Class UpdaterId
        Public Sub New(addInId As AddInId, updaterGuid As Guid)
            Me.AddInId = addInId
            Me.UpdaterGuid = updaterGuid
        End Sub
        Public ReadOnly Property AddInId As AddInId
        Public ReadOnly Property UpdaterGuid As Guid
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, UpdaterId)
            Return o IsNot Nothing AndAlso o.UpdaterGuid = UpdaterGuid AndAlso o.AddInId.GUID = AddInId.GUID
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return UpdaterGuid.GetHashCode() Xor AddInId.GUID.GetHashCode()
        End Function
    End Class

    Public Interface IUpdater
        Sub Execute(data As UpdaterData)
        Function GetAdditionalInformation() As String
        Function GetChangePriority() As ChangePriority
        Function GetUpdaterId() As UpdaterId
        Function GetUpdaterName() As String
    End Interface

    Public Class UpdaterData
        Private ReadOnly doc As Document
        Private ReadOnly added As ICollection(Of ElementId)
        Private ReadOnly modified As ICollection(Of ElementId)

        ''' <summary>Host side: the changes a transaction made to a document.</summary>
        Public Sub New(document As Document, addedIds As ICollection(Of ElementId), modifiedIds As ICollection(Of ElementId))
            doc = document
            added = If(addedIds, New List(Of ElementId))
            modified = If(modifiedIds, New List(Of ElementId))
        End Sub

        Public Function GetDocument() As Document
            Return doc
        End Function
        Public Function GetAddedElementIds() As ICollection(Of ElementId)
            Return added
        End Function
        Public Function GetModifiedElementIds() As ICollection(Of ElementId)
            Return modified
        End Function
    End Class

    Public NotInheritable Class UpdaterRegistry
        Private Sub New()
        End Sub

        Private Class Registration
            Public Updater As IUpdater
            Public IsOptional As Boolean
            Public ReadOnly Triggers As New List(Of (Filter As ElementFilter, Change As ChangeType))
        End Class
        Private Shared ReadOnly registered As New Dictionary(Of UpdaterId, Registration)

        Public Shared Function IsUpdaterRegistered(id As UpdaterId) As Boolean
            Return registered.ContainsKey(id)
        End Function

        ''' <summary>Throws when the updater's id is already registered.</summary>
        Public Shared Sub RegisterUpdater(updater As IUpdater, isOptional As Boolean)
            Dim id = updater.GetUpdaterId()
            If registered.ContainsKey(id) Then Throw New ArgumentException("The updater is already registered.")
            registered.Add(id, New Registration With {.Updater = updater, .IsOptional = isOptional})
        End Sub

        Public Shared Sub SetIsUpdaterOptional(id As UpdaterId, isOptional As Boolean)
            Find(id).IsOptional = isOptional
        End Sub

        Public Shared Sub AddTrigger(id As UpdaterId, filter As ElementFilter, change As ChangeType)
            Find(id).Triggers.Add((filter, change))
        End Sub

        Private Shared Function Find(id As UpdaterId) As Registration
            Dim r As Registration = Nothing
            If Not registered.TryGetValue(id, r) Then Throw New ArgumentException("The updater is not registered.")
            Return r
        End Function

        ''' <summary>Host side: as after a commit, calls Execute on each registered updater with the
        ''' added and modified ids its triggers match (modified ids only for GetChangeTypeAny);
        ''' the updaters may change the document without a transaction.</summary>
        Public Shared Sub RunUpdaters(data As UpdaterData)
            Dim doc = data.GetDocument()
            doc.UpdaterDepth += 1
            Try
                For Each r In registered.Values.ToList()
                    ' An id matches while its element still exists and passes a trigger's filter;
                    ' any trigger not marked addition-only accepts every modification, whereas
                    ' Revit fires only for the kind of change the trigger names.
                    Dim hit = Function(id As ElementId, additions As Boolean) r.Triggers.Any(
                        Function(t) (additions OrElse Not t.Change.AdditionOnly) AndAlso doc.GetElement(id) IsNot Nothing AndAlso t.Filter.PassesFilter(doc.GetElement(id)))
                    Dim added = data.GetAddedElementIds().Where(Function(i) hit(i, True)).ToList()
                    Dim modified = data.GetModifiedElementIds().Where(Function(i) hit(i, False)).ToList()
                    If added.Count + modified.Count > 0 Then r.Updater.Execute(New UpdaterData(doc, added, modified))
                Next
            Finally
                doc.UpdaterDepth -= 1
            End Try
        End Sub
    End Class

End Namespace
