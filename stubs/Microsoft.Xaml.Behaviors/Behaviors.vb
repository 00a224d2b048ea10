' Stand-in for Microsoft.Xaml.Behaviors (WPF): only the members that CyviZo uses, that is the
' attached collection Interaction.Behaviors and the Behavior base class of its items.
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media.Animation

<Assembly: XmlnsDefinition("http://schemas.microsoft.com/xaml/behaviors", "Microsoft.Xaml.Behaviors")>

Namespace Microsoft.Xaml.Behaviors

    ''' <summary>
    ''' A piece of behaviour that is attached to one element (its AssociatedObject).
    ''' </summary>
    Public MustInherit Class Behavior
        Inherits Animatable

        Public ReadOnly Property AssociatedObject As DependencyObject

        ''' <summary>Attaches the behaviour to an element, detaching it first from any other.</summary>
        Public Sub Attach(obj As DependencyObject)
            If obj Is AssociatedObject Then Return
            If AssociatedObject IsNot Nothing Then Detach()
            _AssociatedObject = obj
            If obj IsNot Nothing Then OnAttached()
        End Sub

        Public Sub Detach()
            If AssociatedObject Is Nothing Then Return
            OnDetaching()
            _AssociatedObject = Nothing
        End Sub

        Protected Overridable Sub OnAttached()
        End Sub

        Protected Overridable Sub OnDetaching()
        End Sub
    End Class

    ''' <summary>
    ''' The behaviours of one element. Each behaviour added is attached to that element, and
    ''' detached when it is removed.
    ''' </summary>
    Public NotInheritable Class BehaviorCollection
        Inherits FreezableCollection(Of Behavior)

        Private _owner As DependencyObject
        Private ReadOnly _attached As New List(Of Behavior)

        Public Sub New()
            AddHandler CType(Me, INotifyCollectionChanged).CollectionChanged, Sub(s, e) Sync()
        End Sub

        Friend Sub Attach(owner As DependencyObject)
            _owner = owner
            Sync()
        End Sub

        Private Sub Sync()
            For Each b In _attached.Except(Me).ToList()
                b.Detach()
                _attached.Remove(b)
            Next
            If _owner Is Nothing Then Return
            For Each b In Me.Except(_attached).ToList()
                b.Attach(_owner)
                _attached.Add(b)
            Next
        End Sub

        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New BehaviorCollection()
        End Function
    End Class

    ''' <summary>
    ''' Holds the attached property Behaviors: XAML adds the items to the collection that
    ''' GetBehaviors makes for the element on first use.
    ''' </summary>
    Public NotInheritable Class Interaction

        Private Sub New()
        End Sub

        Private Shared ReadOnly ShadowBehaviorsProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("ShadowBehaviors", GetType(BehaviorCollection), GetType(Interaction), New FrameworkPropertyMetadata(Nothing))

        Public Shared Function GetBehaviors(obj As DependencyObject) As BehaviorCollection
            Dim c = CType(obj.GetValue(ShadowBehaviorsProperty), BehaviorCollection)
            If c Is Nothing Then
                c = New BehaviorCollection()
                obj.SetValue(ShadowBehaviorsProperty, c)
                c.Attach(obj)
            End If
            Return c
        End Function
    End Class

End Namespace
