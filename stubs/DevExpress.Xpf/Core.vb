' Stand-in for DevExpress WPF, DevExpress.Xpf.Core: only the members that CyviZo uses (themes by
' name, and the tab control built on the WPF TabControl).
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/core", "DevExpress.Xpf.Core")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/bars", "DevExpress.Xpf.Bars")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors", "DevExpress.Xpf.Editors")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors/internal", "DevExpress.Xpf.Editors.Internal")>
<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors/internal", "DevExpress.Xpf.Editors")>

Namespace DevExpress.Xpf.Core

    ''' <summary>A named theme; RegisterTheme makes it known to FindTheme.</summary>
    Public Class Theme
        Private Shared ReadOnly Registered As New List(Of Theme)

        Public Sub New(name As String, fullName As String, category As String)
            Me.Name = name
            Me.FullName = fullName
            Me.Category = category
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property FullName As String
        Public ReadOnly Property Category As String
        ''' <summary>The assembly that holds the theme's resources.</summary>
        Public Property AssemblyName As String

        Public Shared Function FindTheme(name As String) As Theme
            SyncLock Registered
                Return Registered.FirstOrDefault(Function(t) t.Name = name)
            End SyncLock
        End Function

        Public Shared Sub RegisterTheme(theme As Theme)
            SyncLock Registered
                If Not Registered.Contains(theme) Then Registered.Add(theme)
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' The theme name of an element, inherited by the elements inside it. This stand-in keeps the
    ''' name only; it loads no theme resources.
    ''' </summary>
    Public NotInheritable Class ThemeManager

        Private Sub New()
        End Sub

        Public Shared ReadOnly ThemeNameProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("ThemeName", GetType(String), GetType(ThemeManager),
                                                New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))

        Public Shared Sub SetThemeName(target As DependencyObject, themeName As String)
            target.SetValue(ThemeNameProperty, themeName)
        End Sub
    End Class

    ''' <summary>The theme that elements with no ThemeName of their own use.</summary>
    Public NotInheritable Class ApplicationThemeHelper

        Private Sub New()
        End Sub

        Public Shared Property ApplicationThemeName As String
    End Class

    ''' <summary>
    ''' A TabControl whose SelectionChanged gives the old and new tab with their indexes.
    ''' </summary>
    Public Class DXTabControl
        Inherits TabControl

        Private _lastIndex As Integer = -1

        Public Shadows Event SelectionChanged As EventHandler(Of TabControlSelectionChangedEventArgs)

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New DXTabItem()
        End Function

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            Dim args As New TabControlSelectionChangedEventArgs(_lastIndex, SelectedIndex,
                If(e.RemovedItems.Count > 0, e.RemovedItems(0), Nothing), If(e.AddedItems.Count > 0, e.AddedItems(0), Nothing))
            _lastIndex = SelectedIndex
            RaiseEvent SelectionChanged(Me, args)
        End Sub
    End Class

    Public Class DXTabItem
        Inherits TabItem
    End Class

    Public Class TabControlSelectionChangedEventArgs
        Inherits EventArgs

        Friend Sub New(oldIndex As Integer, newIndex As Integer, oldItem As Object, newItem As Object)
            OldSelectedIndex = oldIndex
            NewSelectedIndex = newIndex
            OldSelectedItem = oldItem
            NewSelectedItem = newItem
        End Sub

        Public ReadOnly Property OldSelectedIndex As Integer
        Public ReadOnly Property NewSelectedIndex As Integer
        Public ReadOnly Property OldSelectedItem As Object
        Public ReadOnly Property NewSelectedItem As Object
    End Class

End Namespace
