' Stand-in for Syncfusion's SfTreeView (WPF), node model: only the members that CyviZo uses.
' These two types touch no WPF type, so they load where WPF does not (the tests).
Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace Syncfusion.UI.Xaml.TreeView.Engine

    ''' <summary>
    ''' One node of a tree: the data item it shows (Content), its place in the tree and whether it
    ''' is expanded.
    ''' </summary>
    Public Class TreeViewNode
        Implements INotifyPropertyChanged

        Private _isExpanded As Boolean
        Private _expandedProperty As Reflection.PropertyInfo

        Public Sub New()
            ChildNodes = New TreeViewNodeCollection(Me)
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property Content As Object
        Public ReadOnly Property ChildNodes As TreeViewNodeCollection
        ''' <summary>The node whose ChildNodes holds this one; Nothing for a root node.</summary>
        Public ReadOnly Property ParentNode As TreeViewNode
        ''' <summary>Depth in the tree: 0 for a root node.</summary>
        Public ReadOnly Property Level As Integer

        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Set(value As Boolean)
                If _isExpanded = value Then Return
                _isExpanded = value
                If _expandedProperty IsNot Nothing AndAlso _expandedProperty.CanWrite Then _expandedProperty.SetValue(Content, value)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsExpanded)))
            End Set
        End Property

        ''' <summary>
        ''' Keeps IsExpanded and Content's property propertyName equal: takes its value now, follows
        ''' its changes when Content notifies them, and writes IsExpanded back to it. Nothing unties them.
        ''' </summary>
        Friend Sub TieExpanded(propertyName As String)
            If TypeOf Content Is INotifyPropertyChanged Then RemoveHandler CType(Content, INotifyPropertyChanged).PropertyChanged, AddressOf ContentChanged
            Dim prop = If(String.IsNullOrEmpty(propertyName) OrElse Content Is Nothing, Nothing, Content.GetType().GetProperty(propertyName))
            _expandedProperty = If(prop?.PropertyType Is GetType(Boolean), prop, Nothing)
            If _expandedProperty Is Nothing Then Return
            If TypeOf Content Is INotifyPropertyChanged Then AddHandler CType(Content, INotifyPropertyChanged).PropertyChanged, AddressOf ContentChanged
            IsExpanded = CBool(_expandedProperty.GetValue(Content))
        End Sub

        Private Sub ContentChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = _expandedProperty?.Name Then IsExpanded = CBool(_expandedProperty.GetValue(Content))
        End Sub

        Friend Sub SetParent(parent As TreeViewNode)
            _ParentNode = parent
            SetLevel(If(parent Is Nothing, 0, parent.Level + 1))
        End Sub

        Private Sub SetLevel(level As Integer)
            _Level = level
            For Each c In ChildNodes
                c.SetLevel(level + 1)
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return If(Content?.ToString(), "")
        End Function
    End Class

    ''' <summary>
    ''' The child nodes of a node, or the root nodes of a tree. A node added here gets this
    ''' collection's owner as its ParentNode.
    ''' </summary>
    Public Class TreeViewNodeCollection
        Inherits ObservableCollection(Of TreeViewNode)

        Private ReadOnly _owner As TreeViewNode
        Private _source As IEnumerable
        Private _childPropertyName As String
        Private _isExpandedPropertyName As String

        Public Sub New()
        End Sub

        Friend Sub New(owner As TreeViewNode)
            _owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As TreeViewNode)
            item.SetParent(_owner)
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As TreeViewNode)
            item.SetParent(_owner)
            MyBase.SetItem(index, item)
        End Sub

        ''' <summary>
        ''' Makes this collection hold one node per item of source, in order, and each node's
        ''' ChildNodes one per item of the item's property childPropertyName, at every depth. A
        ''' node whose Content is still in the source is kept as it is; each node's IsExpanded is
        ''' tied to its Content's property isExpandedPropertyName. Source collections that notify
        ''' changes are followed until the next Fill.
        ''' </summary>
        Friend Sub Fill(source As IEnumerable, childPropertyName As String, isExpandedPropertyName As String)
            If _source IsNot source Then
                If TypeOf _source Is INotifyCollectionChanged Then RemoveHandler CType(_source, INotifyCollectionChanged).CollectionChanged, AddressOf SourceChanged
                If TypeOf source Is INotifyCollectionChanged Then AddHandler CType(source, INotifyCollectionChanged).CollectionChanged, AddressOf SourceChanged
            End If
            _source = source
            _childPropertyName = childPropertyName
            _isExpandedPropertyName = isExpandedPropertyName
            Dim items = If(source Is Nothing, New List(Of Object), source.Cast(Of Object)().ToList())
            For Each n In Me.Where(Function(x) Not items.Any(Function(i) i Is x.Content)).ToList()
                Remove(n)
                n.TieExpanded(Nothing)
                n.ChildNodes.Fill(Nothing, Nothing, Nothing)
            Next
            For i = 0 To items.Count - 1
                Dim item = items(i)
                Dim at = IndexOfContent(item, i)
                Dim node As TreeViewNode
                If at < 0 Then
                    node = New TreeViewNode With {.Content = item}
                    Insert(i, node)
                Else
                    node = Me(at)
                    If at <> i Then Move(at, i)
                End If
                node.TieExpanded(isExpandedPropertyName)
                Dim prop = If(String.IsNullOrEmpty(childPropertyName) OrElse item Is Nothing, Nothing, item.GetType().GetProperty(childPropertyName))
                node.ChildNodes.Fill(TryCast(prop?.GetValue(item), IEnumerable), childPropertyName, isExpandedPropertyName)
            Next
        End Sub

        Private Function IndexOfContent(item As Object, start As Integer) As Integer
            For j = start To Count - 1
                If Me(j).Content Is item Then Return j
            Next
            Return -1
        End Function

        Private Sub SourceChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            Fill(_source, _childPropertyName, _isExpandedPropertyName)
        End Sub
    End Class

End Namespace
