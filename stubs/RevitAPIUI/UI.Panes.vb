' Stand-in for Revit (Autodesk.Revit.UI dockable panes and ribbon): only the members that CyviZo
' calls. Only DockablePaneProviderData.FrameworkElement and the button images are WPF types.
Namespace Autodesk.Revit.UI

    Public Interface IDockablePaneProvider
        Sub SetupDockablePane(data As DockablePaneProviderData)
    End Interface

    Public Enum DockPosition
        Top = 0
        Left = 1
        Right = 2
        Bottom = 3
        Floating = 4
        Tabbed = 5
    End Enum

    Public Class DockablePaneId
        Public Sub New(guid As Guid)
            Me.Guid = guid
        End Sub
        Public ReadOnly Property Guid As Guid
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is DockablePaneId AndAlso CType(obj, DockablePaneId).Guid = Guid
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Guid.GetHashCode()
        End Function
    End Class

    Public NotInheritable Class DockablePanes
        Private Sub New()
        End Sub
        Public NotInheritable Class BuiltInDockablePanes
            Private Sub New()
            End Sub
            Public Shared ReadOnly Property ProjectBrowser As New DockablePaneId(New Guid("b6d3a0c2-7f3e-4d0a-8a57-3c1c0e4a9f01"))
        End Class
    End Class

    Public Class DockablePaneState
        Public Property DockPosition As DockPosition = DockPosition.Tabbed
        Public Property MinimumHeight As Integer
        Public Property MinimumWidth As Integer
        Public Property TabBehind As DockablePaneId
    End Class

    Public Class DockablePaneProviderData
        Friend Sub New()
        End Sub
        Public Property FrameworkElement As System.Windows.FrameworkElement
        Public Property InitialState As New DockablePaneState()
        Public Property VisibleByDefault As Boolean = True
    End Class

    ''' <summary>A registered pane; shown at first when its provider set VisibleByDefault.</summary>
    Public Class DockablePane
        Private shown As Boolean
        Private ReadOnly data As DockablePaneProviderData
        Friend Sub New(id As DockablePaneId, title As String, data As DockablePaneProviderData)
            Me.Id = id
            Me.Title = title
            Me.data = data
            shown = data.VisibleByDefault
        End Sub
        Public ReadOnly Property Id As DockablePaneId
        Public ReadOnly Property Title As String
        ''' <summary>Host side: the element its provider set, for the host to show. Read through to
        ''' the provider data, so that a pane registered without WPF loads no WPF type.</summary>
        Public ReadOnly Property FrameworkElement As System.Windows.FrameworkElement
            Get
                Return data.FrameworkElement
            End Get
        End Property
        Public Function IsShown() As Boolean
            Return shown
        End Function
        Public Sub Show()
            ' In this stub, Show and Hide only set the flag that IsShown reads and display
            ' nothing, unlike Revit, which opens or closes the pane in its window.
            shown = True
        End Sub
        Public Sub Hide()
            shown = False
        End Sub
    End Class

    '--- Ribbon ---

    Public MustInherit Class RibbonItemData
        Protected Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
        Public Property ToolTip As String
    End Class

    Public MustInherit Class ButtonData
        Inherits RibbonItemData
        Protected Sub New(name As String, text As String)
            MyBase.New(name)
            Me.Text = text
        End Sub
        Public Property Text As String
        Public Property Image As System.Windows.Media.ImageSource
        Public Property LargeImage As System.Windows.Media.ImageSource
    End Class

    Public Class PushButtonData
        Inherits ButtonData
        Public Sub New(name As String, text As String, assemblyName As String, className As String)
            MyBase.New(name, text)
            Me.AssemblyName = assemblyName
            Me.ClassName = className
        End Sub
        Public Property AssemblyName As String
        Public Property ClassName As String
    End Class

    Public Class RibbonItem
        Friend Sub New(name As String, itemText As String, toolTip As String)
            Me.Name = name
            Me.ItemText = itemText
            Me.ToolTip = toolTip
        End Sub
        Public ReadOnly Property Name As String
        Public Property ItemText As String
        Public Property ToolTip As String
    End Class

    Public Class RibbonButton
        Inherits RibbonItem
        Private ReadOnly data As ButtonData
        Friend Sub New(data As ButtonData)
            MyBase.New(data.Name, data.Text, data.ToolTip)
            Me.data = data
        End Sub
        ''' <summary>Read through to the button data, so that a button made without WPF loads no image type.</summary>
        Public Property Image As System.Windows.Media.ImageSource
            Get
                Return data.Image
            End Get
            Set(value As System.Windows.Media.ImageSource)
                data.Image = value
            End Set
        End Property
        Public Property LargeImage As System.Windows.Media.ImageSource
            Get
                Return data.LargeImage
            End Get
            Set(value As System.Windows.Media.ImageSource)
                data.LargeImage = value
            End Set
        End Property
    End Class

    Public Class PushButton
        Inherits RibbonButton
        Friend Sub New(data As PushButtonData)
            MyBase.New(data)
            AssemblyName = data.AssemblyName
            ClassName = data.ClassName
        End Sub
        Public ReadOnly Property AssemblyName As String
        Public ReadOnly Property ClassName As String
    End Class

    Public Class RibbonPanel
        Private ReadOnly items As New List(Of RibbonItem)
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String

        ''' <summary>Adds a push button; throws when the panel already has an item of that name.</summary>
        Public Function AddItem(itemData As RibbonItemData) As RibbonItem
            If items.Any(Function(i) i.Name = itemData.Name) Then Throw New ArgumentException("An item with this name already exists.")
            ' In this stub, any item data other than PushButtonData fails this cast with
            ' InvalidCastException, unlike Revit, whose AddItem also accepts pulldown, split and
            ' other item data and returns the matching item type.
            Dim item As New PushButton(CType(itemData, PushButtonData))
            items.Add(item)
            Return item
        End Function

        Public Function GetItems() As IList(Of RibbonItem)
            Return items.ToList()
        End Function
    End Class

End Namespace
