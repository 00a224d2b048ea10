' Stand-in for Syncfusion's SfTreeView (WPF): only the members that CyviZo uses. Built on the WPF
' TreeView: the items of ItemsSource are shown with their children (property ChildPropertyName) at
' every depth, and Nodes mirrors them as TreeViewNode objects whose IsExpanded the view follows
' (and, with IsExpandedPropertyName, the items' own property of that name).
Imports System.Collections
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Syncfusion.UI.Xaml.TreeView.Engine

Namespace Syncfusion.UI.Xaml.TreeView

    Public Enum CheckBoxMode
        None
        [Default]
        Recursive
    End Enum

    Public Enum ExpandActionTrigger
        Expander
        Node
    End Enum

    Public Class SfTreeView
        Inherits System.Windows.Controls.TreeView

        Private _childPropertyName As String
        Private _isExpandedPropertyName As String
        Private _dragStart As Point
        Private _dragNode As TreeViewNode

        Public ReadOnly Property Nodes As New TreeViewNodeCollection()

        ''' <summary>Name of the property of each item that holds its child items.</summary>
        Public Property ChildPropertyName As String
            Get
                Return _childPropertyName
            End Get
            Set(value As String)
                _childPropertyName = value
                Refill()
            End Set
        End Property

        ''' <summary>Name of the property of each item that its node's IsExpanded is kept equal to,
        ''' both ways.</summary>
        Public Property IsExpandedPropertyName As String
            Get
                Return _isExpandedPropertyName
            End Get
            Set(value As String)
                _isExpandedPropertyName = value
                Refill()
            End Set
        End Property

        ''' <summary>When True a node can be dragged with the left mouse button (ItemDragStarted).</summary>
        Public Property AllowDragging As Boolean
        ''' <summary>Shown instead of ContextMenu when a node is right-clicked; its DataContext is
        ''' the TreeViewItemContextMenuInfo of that node.</summary>
        Public Property ItemContextMenu As ContextMenu
        ''' <summary>Expander: only the expander toggles a node; Node: a click on the node does too.</summary>
        Public Property ExpandActionTrigger As ExpandActionTrigger
        ''' <summary>When False a dragged node may only be moved, not copied out.</summary>
        Public Property AllowDragAndDropOutsideSfTreeView As Boolean = True
        ' Accepted from XAML and kept; this stand-in draws no drag hint, check boxes or sort.
        Public Property ShowDragAndDropHint As Boolean
        Public Property EnablePersistence As Boolean
        Public Property AllowColumnSorting As Boolean
        Public Property CheckBoxMode As CheckBoxMode

        ''' <summary>Template of each node (the same as ItemTemplate).</summary>
        Public Property NodeTemplate As DataTemplate
            Get
                Return ItemTemplate
            End Get
            Set(value As DataTemplate)
                ItemTemplate = value
            End Set
        End Property

        ''' <summary>Style of each node's TreeViewItem (the same as ItemContainerStyle).</summary>
        Public Property ItemStyle As Style
            Get
                Return ItemContainerStyle
            End Get
            Set(value As Style)
                ItemContainerStyle = value
            End Set
        End Property

        Public Event SelectionChanging As EventHandler(Of ItemSelectionChangingEventArgs)
        Public Event SelectionChanged As EventHandler(Of ItemSelectionChangedEventArgs)
        Public Event ItemDoubleTapped As EventHandler(Of ItemDoubleTappedEventArgs)
        Public Event ItemContextMenuOpening As EventHandler(Of ItemContextMenuOpeningEventArgs)
        Public Event ItemDragStarted As EventHandler(Of TreeViewItemDragStartedEventArgs)
        Public Event ItemDropped As EventHandler(Of TreeViewItemDroppedEventArgs)
        Public Event QueryNodeSize As EventHandler(Of QueryNodeSizeEventArgs)

        ''' <summary>Expands every node at every depth.</summary>
        Public Sub ExpandAll()
            ExpandAll(Nodes)
        End Sub

        Private Shared Sub ExpandAll(nodes As TreeViewNodeCollection)
            For Each n In nodes
                n.IsExpanded = True
                ExpandAll(n.ChildNodes)
            Next
        End Sub

        Private Sub Refill()
            Nodes.Fill(ItemsSource, _childPropertyName, _isExpandedPropertyName)
        End Sub

        Protected Overrides Sub OnItemsSourceChanged(oldValue As IEnumerable, newValue As IEnumerable)
            Refill()
            MyBase.OnItemsSourceChanged(oldValue, newValue)
        End Sub

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is TreeViewItem
        End Function

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New TreeViewItem(Me)
        End Function

        Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
            MyBase.PrepareContainerForItemOverride(element, item)
            PrepareNode(TryCast(element, TreeViewItem), Nodes, item)
        End Sub

        ''' <summary>Ties a container to the node of its item: children, expansion and height.</summary>
        Friend Sub PrepareNode(c As TreeViewItem, siblings As TreeViewNodeCollection, item As Object)
            If c Is Nothing Then Return
            c.Node = siblings.FirstOrDefault(Function(n) n.Content Is item)
            If c.Node Is Nothing Then
                ' The view heard of a new item before Nodes did.
                Refill()
                c.Node = siblings.FirstOrDefault(Function(n) n.Content Is item)
                If c.Node Is Nothing Then Return
            End If
            If Not String.IsNullOrEmpty(_childPropertyName) Then c.SetBinding(ItemsSourceProperty, New Binding(_childPropertyName) With {.Source = item})
            If c.ItemTemplate Is Nothing Then c.ItemTemplate = ItemTemplate
            If c.ItemContainerStyle Is Nothing Then c.ItemContainerStyle = ItemContainerStyle
            c.SetBinding(TreeViewItem.IsExpandedProperty, New Binding(NameOf(TreeViewNode.IsExpanded)) With {.Source = c.Node, .Mode = BindingMode.TwoWay})
            Dim e As New QueryNodeSizeEventArgs(c.Node)
            RaiseEvent QueryNodeSize(Me, e)
            If e.Handled Then c.Height = e.Height
        End Sub

        Protected Overrides Sub OnSelectedItemChanged(e As RoutedPropertyChangedEventArgs(Of Object))
            Dim changing As New ItemSelectionChangingEventArgs(e.OldValue, e.NewValue)
            RaiseEvent SelectionChanging(Me, changing)
            MyBase.OnSelectedItemChanged(e)
            RaiseEvent SelectionChanged(Me, New ItemSelectionChangedEventArgs(e.OldValue, e.NewValue))
        End Sub

        ''' <summary>The container of the node that holds the element source, or Nothing.</summary>
        Private Shared Function ContainerAt(source As Object) As TreeViewItem
            Dim d = TryCast(source, DependencyObject)
            While d IsNot Nothing AndAlso TypeOf d IsNot TreeViewItem
                d = If(TypeOf d Is Visual, VisualTreeHelper.GetParent(d), LogicalTreeHelper.GetParent(d))
            End While
            Return CType(d, TreeViewItem)
        End Function

        Protected Overrides Sub OnMouseDoubleClick(e As MouseButtonEventArgs)
            MyBase.OnMouseDoubleClick(e)
            Dim node = ContainerAt(e.OriginalSource)?.Node
            If node IsNot Nothing Then RaiseEvent ItemDoubleTapped(Me, New ItemDoubleTappedEventArgs(node))
        End Sub

        Protected Overrides Sub OnContextMenuOpening(e As ContextMenuEventArgs)
            Dim c = ContainerAt(e.OriginalSource)
            If c?.Node IsNot Nothing Then
                Dim args As New ItemContextMenuOpeningEventArgs(New TreeViewItemContextMenuInfo(c.Node, Me))
                RaiseEvent ItemContextMenuOpening(Me, args)
                If args.Cancel Then
                    e.Handled = True
                    Return
                End If
                If ItemContextMenu IsNot Nothing Then
                    ItemContextMenu.DataContext = args.MenuInfo
                    ItemContextMenu.PlacementTarget = c
                    ItemContextMenu.IsOpen = True
                    e.Handled = True
                    Return
                End If
            End If
            MyBase.OnContextMenuOpening(e)
        End Sub

        Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnPreviewMouseLeftButtonDown(e)
            _dragStart = e.GetPosition(Me)
            _dragNode = If(AllowDragging, ContainerAt(e.OriginalSource)?.Node, Nothing)
        End Sub

        ''' <summary>Past the system drag distance, raises ItemDragStarted and, unless it is
        ''' cancelled, drags the node (data format TreeViewNode).</summary>
        Protected Overrides Sub OnPreviewMouseMove(e As MouseEventArgs)
            MyBase.OnPreviewMouseMove(e)
            If _dragNode Is Nothing OrElse e.LeftButton <> MouseButtonState.Pressed Then Return
            Dim d = e.GetPosition(Me) - _dragStart
            If Math.Abs(d.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso Math.Abs(d.Y) < SystemParameters.MinimumVerticalDragDistance Then Return
            Dim args As New TreeViewItemDragStartedEventArgs(_dragNode)
            _dragNode = Nothing
            RaiseEvent ItemDragStarted(Me, args)
            If args.Cancel Then Return
            AllowDrop = True
            Dim effects = If(AllowDragAndDropOutsideSfTreeView, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.Move)
            DragDrop.DoDragDrop(Me, New DataObject(GetType(TreeViewNode), args.DraggingNodes.First()), effects)
        End Sub

        Protected Overrides Sub OnDrop(e As DragEventArgs)
            MyBase.OnDrop(e)
            Dim node = TryCast(e.Data.GetData(GetType(TreeViewNode)), TreeViewNode)
            If node Is Nothing Then Return
            RaiseEvent ItemDropped(Me, New TreeViewItemDroppedEventArgs(node, ContainerAt(e.OriginalSource)?.Node))
            e.Handled = True
        End Sub
    End Class

    ''' <summary>The container of one node; its children are the items of the node's ChildNodes.</summary>
    Public Class TreeViewItem
        Inherits System.Windows.Controls.TreeViewItem

        Private ReadOnly _tree As SfTreeView

        Public Sub New()
        End Sub

        Friend Sub New(tree As SfTreeView)
            _tree = tree
        End Sub

        Friend Property Node As TreeViewNode

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is TreeViewItem
        End Function

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New TreeViewItem(_tree)
        End Function

        Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
            MyBase.PrepareContainerForItemOverride(element, item)
            If Node IsNot Nothing Then _tree?.PrepareNode(TryCast(element, TreeViewItem), Node.ChildNodes, item)
        End Sub

        ''' <summary>A click selects the node and, with ExpandActionTrigger Node, toggles it. A
        ''' double-click does not toggle it (as the plain WPF TreeViewItem would).</summary>
        Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
            If e.ClickCount > 1 Then
                e.Handled = True
                Return
            End If
            MyBase.OnMouseLeftButtonDown(e)
            If _tree?.ExpandActionTrigger = ExpandActionTrigger.Node Then IsExpanded = Not IsExpanded
        End Sub
    End Class

    Public Class ItemSelectionChangedEventArgs
        Inherits EventArgs

        Friend Sub New(oldItem As Object, newItem As Object)
            If newItem IsNot Nothing Then AddedItems.Add(newItem)
            If oldItem IsNot Nothing Then RemovedItems.Add(oldItem)
        End Sub

        Public ReadOnly Property AddedItems As New List(Of Object)
        Public ReadOnly Property RemovedItems As New List(Of Object)
    End Class

    ''' <summary>Raised just before SelectionChanged, with the same items.</summary>
    Public Class ItemSelectionChangingEventArgs
        Inherits ItemSelectionChangedEventArgs

        Friend Sub New(oldItem As Object, newItem As Object)
            MyBase.New(oldItem, newItem)
        End Sub
    End Class

    Public Class ItemDoubleTappedEventArgs
        Inherits EventArgs

        Friend Sub New(node As TreeViewNode)
            Me.Node = node
        End Sub

        Public ReadOnly Property Node As TreeViewNode
    End Class

    Public Class TreeViewItemContextMenuInfo

        Friend Sub New(node As TreeViewNode, tree As SfTreeView)
            Me.Node = node
            TreeView = tree
        End Sub

        Public ReadOnly Property Node As TreeViewNode
        Public ReadOnly Property TreeView As SfTreeView
    End Class

    ''' <summary>Set Cancel to show no menu for the node.</summary>
    Public Class ItemContextMenuOpeningEventArgs
        Inherits CancelEventArgs

        Friend Sub New(info As TreeViewItemContextMenuInfo)
            MenuInfo = info
        End Sub

        Public ReadOnly Property MenuInfo As TreeViewItemContextMenuInfo
    End Class

    ''' <summary>Set Cancel to stop the drag.</summary>
    Public Class TreeViewItemDragStartedEventArgs
        Inherits CancelEventArgs

        Friend Sub New(node As TreeViewNode)
            DraggingNodes.Add(node)
        End Sub

        Public ReadOnly Property DraggingNodes As New List(Of TreeViewNode)
    End Class

    Public Class TreeViewItemDroppedEventArgs
        Inherits EventArgs

        Friend Sub New(node As TreeViewNode, target As TreeViewNode)
            DraggingNodes.Add(node)
            TargetNode = target
        End Sub

        Public ReadOnly Property DraggingNodes As New List(Of TreeViewNode)
        ''' <summary>The node dropped on, or Nothing outside every node.</summary>
        Public ReadOnly Property TargetNode As TreeViewNode
    End Class

    ''' <summary>Set Height and Handled to give the node's row that height.</summary>
    Public Class QueryNodeSizeEventArgs
        Inherits EventArgs

        Friend Sub New(node As TreeViewNode)
            Me.Node = node
        End Sub

        Public ReadOnly Property Node As TreeViewNode
        Public Property Height As Double = Double.NaN
        Public Property Handled As Boolean

        ''' <summary>The height that fits the node's content: NaN, which WPF lays out as auto size.</summary>
        Public Function GetAutoFitNodeHeight() As Double
            Return Double.NaN
        End Function
    End Class

End Namespace

Namespace Syncfusion.UI.Xaml.TreeView.Engine

    ''' <summary>Template of a node in SfTreeView.NodeTemplate.</summary>
    Public Class HierarchicalDataTemplate
        Inherits System.Windows.HierarchicalDataTemplate
    End Class

End Namespace
