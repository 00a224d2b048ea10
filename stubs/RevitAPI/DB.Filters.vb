' Stand-in for Revit (Autodesk.Revit.DB element filtering): only the members that CyviZo calls.
Namespace Autodesk.Revit.DB

    Public MustInherit Class ElementFilter
        Public MustOverride Function PassesFilter(element As Element) As Boolean
    End Class

    Public Class LogicalOrFilter
        Inherits ElementFilter
        Private ReadOnly a, b As ElementFilter
        Public Sub New(filter1 As ElementFilter, filter2 As ElementFilter)
            a = filter1
            b = filter2
        End Sub
        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return a.PassesFilter(element) OrElse b.PassesFilter(element)
        End Function
    End Class

    ''' <summary>Passes element types (ElementType, FamilySymbol); inverted, everything else.</summary>
    Public Class ElementIsElementTypeFilter
        Inherits ElementFilter
        Private ReadOnly inverted As Boolean
        Public Sub New(Optional inverted As Boolean = False)
            Me.inverted = inverted
        End Sub
        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return TypeOf element Is ElementType Xor inverted
        End Function
    End Class

    Public Class ElementCategoryFilter
        Inherits ElementFilter
        Private ReadOnly category As BuiltInCategory
        Public Sub New(category As BuiltInCategory)
            Me.category = category
        End Sub
        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return element.Category IsNot Nothing AndAlso element.Category.Id.Value = category
        End Function
    End Class

    ''' <summary>Starts with all the document's elements; each method narrows (or widens) this same
    ''' collector in place and returns it.</summary>
    Public Class FilteredElementCollector
        Implements IEnumerable(Of Element)
        Private ReadOnly doc As Document
        Private items As List(Of Element)

        Public Sub New(document As Document)
            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            doc = document
            ' Enumerating or extracting at once yields every element here; Revit throws until at
            ' least one filter has been applied to the collector.
            items = document.Elements.ToList()
        End Sub

        Public Function WherePasses(filter As ElementFilter) As FilteredElementCollector
            items = items.Where(Function(e) filter.PassesFilter(e)).ToList()
            Return Me
        End Function

        Public Function OfClass(type As Type) As FilteredElementCollector
            ' Any type passes here, subclasses included; Revit's OfClass throws for some API-only
            ' subclasses such as Room.
            items = items.Where(Function(e) type.IsInstanceOfType(e)).ToList()
            Return Me
        End Function

        Public Function WhereElementIsNotElementType() As FilteredElementCollector
            items = items.Where(Function(e) TypeOf e IsNot ElementType).ToList()
            Return Me
        End Function

        ''' <summary>Adds the other collector's elements; throws when it is on another document.</summary>
        Public Function UnionWith(other As FilteredElementCollector) As FilteredElementCollector
            If other.doc IsNot doc Then Throw New ArgumentException("The collectors are on different documents.")
            items = items.Union(other.items).OrderBy(Function(e) e.Id.Value).ToList()
            Return Me
        End Function

        Public Function ToElements() As IList(Of Element)
            Return items.ToList()
        End Function

        Public Function ToElementIds() As ICollection(Of ElementId)
            Return items.Select(Function(e) e.Id).ToList()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
            Return items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
