' Stand-in for Revit (Autodesk.Revit.DB elements and documents): only the members that CyviZo
' calls, plus the host's side (Document.AddElement, Element.AddParameter, settable properties).
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB.ExtensibleStorage

Namespace Autodesk.Revit.DB

    Public Enum BuiltInCategory
        INVALID = -1
        OST_Materials = -2000700
        OST_Walls = -2000011
        OST_Doors = -2000023
        OST_GenericModel = -2000151
        OST_KeynoteTags = -2005029
    End Enum

    Public Enum BuiltInParameter
        INVALID = -1
        ALL_MODEL_KEYNOTE = -1002010
        SPECIFICATION_ID_ELEM_TYPE = -1002011
        SPECIFICATION_ID_ELEM_INST = -1002012
        KEYNOTE_PARAM = -1002013
        KEYNOTE_NUMBER = -1002014
        KEYNOTE_TEXT = -1002015
        KEY_SOURCE_PARAM = -1002016
        KEY_VALUE = -1002017
        UNIFORMAT_CODE = -1002018
        TYPE_IS_FAMILY_NAMED_BY_AUTHOR = -1002019
        PLUMBING_ISOMETRIC_NOTE = -1002020
        PLUMBING_FAB_NOTE = -1002021
    End Enum

    Public Enum StorageType
        None = 0
        [Integer] = 1
        [Double] = 2
        [String] = 3
        ElementId = 4
    End Enum

    Public NotInheritable Class ElementId
        Public Sub New(id As Long)
            Value = id
        End Sub
        Public ReadOnly Property Value As Long
        Public Overrides Function ToString() As String
            Return Value.ToString()
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, ElementId)
            Return other IsNot Nothing AndAlso other.Value = Value
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Value.GetHashCode()
        End Function
        Public Shared Operator =(a As ElementId, b As ElementId) As Boolean
            Return Object.Equals(a, b)
        End Operator
        Public Shared Operator <>(a As ElementId, b As ElementId) As Boolean
            Return Not Object.Equals(a, b)
        End Operator
    End Class

    Public Class Category
        ''' <summary>Host side: a category with the built-in category's id.</summary>
        Public Sub New(builtInCategory As BuiltInCategory, name As String)
            ' Revit's Category has no public constructor; categories come from the document's
            ' settings or from Category.GetCategory.
            Id = New ElementId(builtInCategory)
            Me.Name = name
        End Sub
        Public ReadOnly Property Id As ElementId
        Public ReadOnly Property Name As String
    End Class

    ''' <summary>A text parameter of an element (built-in and/or named).</summary>
    Public Class Parameter
        Friend ReadOnly Owner As Element
        Friend ReadOnly Name As String
        Friend ReadOnly BuiltIn As BuiltInParameter
        Private value As String

        Friend Sub New(owner As Element, name As String, builtIn As BuiltInParameter, value As String)
            Me.Owner = owner
            Me.Name = name
            Me.BuiltIn = builtIn
            Me.value = value
        End Sub

        ''' <summary>
        ''' Always String in this stub, whatever the value; Revit reports the storage type of the
        ''' parameter's definition, which may also be Integer, Double, ElementId or None.
        ''' </summary>
        Public ReadOnly Property StorageType As StorageType
            Get
                Return StorageType.String
            End Get
        End Property

        ''' <summary>Nothing when the value was never set.</summary>
        Public Function AsString() As String
            Return value
        End Function

        Public Function AsValueString() As String
            Return value
        End Function

        ''' <summary>Needs an open transaction (or a running updater) once the element is in a document.</summary>
        Public Function [Set](value As String) As Boolean
            ' Always returns True and takes the text for any parameter; Revit's Set refuses a
            ' read-only parameter instead.
            Dim old = Me.value
            Owner.Modify(Sub() Me.value = old)
            Me.value = value
            Return True
        End Function
    End Class

    Public NotInheritable Class ChangeType
        Friend ReadOnly AdditionOnly As Boolean
        Private Sub New(additionOnly As Boolean)
            Me.AdditionOnly = additionOnly
        End Sub
        Friend Shared ReadOnly Any As New ChangeType(False)
        Friend Shared ReadOnly Addition As New ChangeType(True)
    End Class

    Public Class Element
        Private ReadOnly parameters As New List(Of Parameter)
        Private ReadOnly entities As New Dictionary(Of Guid, Entity)

        ''' <summary>Host side: a new element; Document.AddElement gives it its id.</summary>
        Public Sub New(Optional name As String = "", Optional category As Category = Nothing)
            Me.Name = name
            Me.Category = category
        End Sub

        Public Property Id As ElementId
            Get
                Return _id
            End Get
            Friend Set(value As ElementId)
                _id = value
            End Set
        End Property
        Private _id As ElementId

        Public Property Document As Document
            Get
                Return _document
            End Get
            Friend Set(value As Document)
                _document = value
            End Set
        End Property
        Private _document As Document

        Public Property Name As String
        Public Property Category As Category
        ''' <summary>Host side: the user that has this element checked out in a workshared document.</summary>
        Public Property CheckoutOwner As String = ""
        ''' <summary>Host side: what central holds for this element.</summary>
        Public Property ModelUpdatesStatus As ModelUpdatesStatus = ModelUpdatesStatus.CurrentWithCentral

        ''' <summary>Host side: adds a text parameter; builtIn for Parameter(..), name for LookupParameter.</summary>
        Public Function AddParameter(name As String, value As String, Optional builtIn As BuiltInParameter = BuiltInParameter.INVALID) As Parameter
            Dim p As New Parameter(Me, name, builtIn, value)
            parameters.Add(p)
            Return p
        End Function

        Public ReadOnly Property Parameter(parameterId As BuiltInParameter) As Parameter
            Get
                Return parameters.FirstOrDefault(Function(p) p.BuiltIn = parameterId AndAlso parameterId <> BuiltInParameter.INVALID)
            End Get
        End Property

        Public Function LookupParameter(name As String) As Parameter
            Return parameters.FirstOrDefault(Function(p) p.Name = name)
        End Function

        ''' <summary>A copy of the stored entity, or an invalid Entity when there is none.</summary>
        Public Function GetEntity(schema As Schema) As Entity
            If schema Is Nothing Then Throw New ArgumentNullException(NameOf(schema))
            Dim e As Entity = Nothing
            Return If(entities.TryGetValue(schema.GUID, e), e.Copy(), New Entity())
        End Function

        ''' <summary>Replaces the element's whole entity for the entity's schema.</summary>
        Public Sub SetEntity(entity As Entity)
            If entity Is Nothing OrElse Not entity.IsValid() Then Throw New ArgumentException("The entity is not valid.")
            Dim key = entity.Schema.GUID
            Dim old As Entity = Nothing
            Dim had = entities.TryGetValue(key, old)
            Modify(Sub()
                       If had Then entities(key) = old Else entities.Remove(key)
                   End Sub)
            entities(key) = entity.Copy()
        End Sub

        Public Shared Function GetChangeTypeAny() As ChangeType
            Return ChangeType.Any
        End Function

        Public Shared Function GetChangeTypeElementAddition() As ChangeType
            Return ChangeType.Addition
        End Function

        ''' <summary>Checks that the document may change now and records how to undo the change.</summary>
        Friend Sub Modify(undo As Action)
            If _document IsNot Nothing Then _document.Modify(undo)
        End Sub
    End Class

    Public Class ElementType
        Inherits Element
        Public Sub New(Optional name As String = "", Optional category As Category = Nothing)
            MyBase.New(name, category)
        End Sub
    End Class

    Public Class ProjectInfo
        Inherits Element
        Friend Sub New()
            MyBase.New("Project Information")
        End Sub
    End Class

    Public Class View
        Inherits Element
        Public Sub New(Optional name As String = "")
            MyBase.New(name)
        End Sub
    End Class

    Public Class IndependentTag
        Inherits Element
        Public Sub New(Optional name As String = "", Optional category As Category = Nothing)
            MyBase.New(name, category)
        End Sub
    End Class

    Public Class Family
        Inherits Element
        Public Sub New(Optional name As String = "", Optional category As Category = Nothing)
            MyBase.New(name, category)
        End Sub

        ''' <summary>The ids of the document's FamilySymbols of this family.</summary>
        Public Function GetFamilySymbolIds() As ISet(Of ElementId)
            Dim ids As New HashSet(Of ElementId)
            If Document IsNot Nothing Then
                For Each s In Document.Elements.OfType(Of FamilySymbol)().Where(Function(x) x.Family Is Me)
                    ids.Add(s.Id)
                Next
            End If
            Return ids
        End Function
    End Class

    Public Class FamilySymbol
        Inherits ElementType
        Public Sub New(name As String, family As Family, Optional category As Category = Nothing)
            MyBase.New(name, If(category, family?.Category))
            Me.Family = family
        End Sub
        Public ReadOnly Property Family As Family
        Public ReadOnly Property FamilyName As String
            Get
                Return Family?.Name
            End Get
        End Property
    End Class

    Public Class Document
        Private ReadOnly byId As New Dictionary(Of Long, Element)
        Private nextId As Long = 1000
        Friend OpenTransaction As Transaction
        Friend UpdaterDepth As Integer

        Friend Sub New(app As Application, title As String, isFamily As Boolean, isWorkshared As Boolean, pathName As String)
            Application = app
            Me.Title = title
            IsFamilyDocument = isFamily
            Me.IsWorkshared = isWorkshared
            Me.PathName = pathName
            ProjectInformation = AddElement(New ProjectInfo())
            ActiveView = AddElement(New View(If(isFamily, "Ref. Level", "Level 1")))
            KeynoteTable = AddElement(New KeynoteTable())
        End Sub

        Public ReadOnly Property Application As Application
        Public ReadOnly Property Title As String
        Public ReadOnly Property PathName As String
        Public ReadOnly Property IsFamilyDocument As Boolean
        Public ReadOnly Property IsWorkshared As Boolean
        Public ReadOnly Property ProjectInformation As ProjectInfo
        ''' <summary>
        ''' Settable in this stub; Revit's Document.ActiveView has only a getter, and the UI
        ''' document is what switches the active view.
        ''' </summary>
        Public Property ActiveView As View
        Friend ReadOnly KeynoteTable As KeynoteTable

        ''' <summary>Host side: adds an element (no transaction needed) and gives it the next id.</summary>
        Public Function AddElement(Of T As Element)(element As T) As T
            element.Id = New ElementId(nextId)
            element.Document = Me
            byId.Add(nextId, element)
            nextId += 1
            Return element
        End Function

        ''' <summary>The document's elements in id order.</summary>
        Public ReadOnly Property Elements As IEnumerable(Of Element)
            Get
                Return byId.Values
            End Get
        End Property

        ''' <summary>Looks up by id value; Nothing when unknown.</summary>
        Public Function GetElement(id As ElementId) As Element
            If id Is Nothing Then Throw New ArgumentNullException(NameOf(id))
            Dim e As Element = Nothing
            Return If(byId.TryGetValue(id.Value, e), e, Nothing)
        End Function

        Public Sub ReloadLatest(options As ReloadLatestOptions)
            ' This only marks every element current with central and ignores the options; Revit's
            ' ReloadLatest also brings the central model's changes into this document.
            RequireWorkshared()
            For Each e In byId.Values
                e.ModelUpdatesStatus = ModelUpdatesStatus.CurrentWithCentral
            Next
        End Sub

        ''' <summary>Marks everything current with central and raises DocumentSynchronizedWithCentral.</summary>
        Public Sub SynchronizeWithCentral(transactOptions As TransactWithCentralOptions, syncOptions As SynchronizeWithCentralOptions)
            ' This ignores both option objects and raises no DocumentSynchronizingWithCentral
            ' event first; Revit sends the local changes to central, raises that pre-event and
            ' applies the relinquish options.
            RequireWorkshared()
            If OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("A transaction is open.")
            For Each e In byId.Values
                e.ModelUpdatesStatus = ModelUpdatesStatus.CurrentWithCentral
            Next
            Application.RaiseDocumentSynchronizedWithCentral(Me)
        End Sub

        Private Sub RequireWorkshared()
            If Not IsWorkshared Then Throw New InvalidOperationException("The document is not workshared.")
        End Sub

        Friend Sub Modify(undo As Action)
            If OpenTransaction Is Nothing AndAlso UpdaterDepth = 0 Then
                ' Revit throws ModificationOutsideTransactionException here, while this stub
                ' throws System.InvalidOperationException.
                Throw New InvalidOperationException("Attempt to modify the model outside of transaction.")
            End If
            OpenTransaction?.Undo.Add(undo)
        End Sub
    End Class

End Namespace
