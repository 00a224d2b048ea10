' Stand-in for DevExpress WPF, DevExpress.Xpf.Editors: only the members that CyviZo uses (editors
' built on the WPF ComboBox, TextBox, ProgressBar, CheckBox and Button, and the token behaviour).
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports DevExpress.Mvvm.UI.Interactivity

Namespace DevExpress.Xpf.Editors

    Public Class EditValueChangedEventArgs
        Inherits EventArgs

        Friend Sub New(oldValue As Object, newValue As Object)
            Me.OldValue = oldValue
            Me.NewValue = newValue
        End Sub

        Public ReadOnly Property OldValue As Object
        Public ReadOnly Property NewValue As Object
    End Class

    ''' <summary>
    ''' A ComboBox whose value is EditValue: the selected item, or with a TokenEditorBehavior the
    ''' list of tokens typed (Nothing when there is none). EditValueChanged is raised when it changes.
    ''' </summary>
    Public Class ComboBoxEdit
        Inherits ComboBox

        Public Shared ReadOnly EditValueProperty As DependencyProperty =
            DependencyProperty.Register("EditValue", GetType(Object), GetType(ComboBoxEdit),
                New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                    Sub(d, e) CType(d, ComboBoxEdit).OnEditValueChanged(e.OldValue, e.NewValue)))

        Private _behavior As Behavior

        Public Event EditValueChanged As EventHandler(Of EditValueChangedEventArgs)

        Public Property EditValue As Object
            Get
                Return GetValue(EditValueProperty)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property

        ''' <summary>A behaviour attached to this editor, such as a TokenEditorBehavior.</summary>
        Public Property Behavior As Behavior
            Get
                Return _behavior
            End Get
            Set(value As Behavior)
                _behavior?.Detach()
                _behavior = value
                _behavior?.Attach(Me)
            End Set
        End Property

        ' Accepted from XAML and kept: this stand-in draws the plain ComboBox look.
        Public Property StyleSettings As Object

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            If TypeOf _behavior IsNot TokenEditorBehavior Then EditValue = SelectedItem
        End Sub

        Private Sub OnEditValueChanged(oldValue As Object, newValue As Object)
            RaiseEvent EditValueChanged(Me, New EditValueChangedEventArgs(oldValue, newValue))
        End Sub
    End Class

    ''' <summary>The check-box list look of a ComboBoxEdit (ComboBoxEdit.StyleSettings).</summary>
    Public Class CheckedComboBoxStyleSettings
    End Class

    ''' <summary>
    ''' A TextBox whose value is EditValue, kept equal to its Text. EditValueChanged is raised when
    ''' it changes.
    ''' </summary>
    Public Class TextEdit
        Inherits TextBox

        Public Shared ReadOnly EditValueProperty As DependencyProperty =
            DependencyProperty.Register("EditValue", GetType(Object), GetType(TextEdit),
                New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                    Sub(d, e) CType(d, TextEdit).OnEditValueChanged(e.OldValue, e.NewValue)))

        Public Event EditValueChanged As EventHandler(Of EditValueChangedEventArgs)

        Public Property EditValue As Object
            Get
                Return GetValue(EditValueProperty)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            If Not Equals(Text, EditValue?.ToString()) Then EditValue = Text
        End Sub

        Private Sub OnEditValueChanged(oldValue As Object, newValue As Object)
            Dim s = If(newValue?.ToString(), "")
            If Text <> s Then Text = s
            RaiseEvent EditValueChanged(Me, New EditValueChangedEventArgs(oldValue, newValue))
        End Sub
    End Class

    ''' <summary>
    ''' A password box (a WPF PasswordBox inside) whose value is EditValue, kept equal to the
    ''' password typed. EditValueChanged is raised when it changes.
    ''' </summary>
    Public Class PasswordBoxEdit
        Inherits ContentControl

        Public Shared ReadOnly EditValueProperty As DependencyProperty =
            DependencyProperty.Register("EditValue", GetType(Object), GetType(PasswordBoxEdit),
                New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                    Sub(d, e) CType(d, PasswordBoxEdit).OnEditValueChanged(e.OldValue, e.NewValue)))

        Private ReadOnly _box As New PasswordBox()

        Public Sub New()
            Content = _box
            AddHandler _box.PasswordChanged, Sub(s, e) If _box.Password <> If(EditValue?.ToString(), "") Then EditValue = _box.Password
        End Sub

        Public Event EditValueChanged As EventHandler(Of EditValueChangedEventArgs)

        Public Property EditValue As Object
            Get
                Return GetValue(EditValueProperty)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property

        Private Sub OnEditValueChanged(oldValue As Object, newValue As Object)
            Dim s = If(newValue?.ToString(), "")
            If _box.Password <> s Then _box.Password = s
            RaiseEvent EditValueChanged(Me, New EditValueChangedEventArgs(oldValue, newValue))
        End Sub
    End Class

    ''' <summary>A ProgressBar; StepSize is the step that the bar advances by.</summary>
    Public Class ProgressBarEdit
        Inherits ProgressBar

        Public Property StepSize As Double = 1
    End Class

    Public Class CheckEdit
        Inherits CheckBox
    End Class

    ''' <summary>A button inside an editor.</summary>
    Public Class ButtonEditButton
        Inherits Button
    End Class

    Public Enum FilterCondition
        StartsWith
        Contains
    End Enum

    Public Enum TokenEditorSearchMode
        None
        ItemsSource
    End Enum

    Public Class TokensChangedEventArgs
        Inherits EventArgs

        Friend Sub New(added As List(Of Object), removed As List(Of Object))
            AddedTokens = added
            RemovedTokens = removed
        End Sub

        Public ReadOnly Property AddedTokens As List(Of Object)
        Public ReadOnly Property RemovedTokens As List(Of Object)
    End Class

    ''' <summary>
    ''' Turns the text of the editor it is attached to (a ComboBoxEdit, made editable) into
    ''' tokens split at Delimiters. A token counts once a delimiter follows it,
    ''' or on Enter or when the editor loses focus. TokensChanged is raised with the tokens added
    ''' and removed; a ComboBoxEdit's EditValue becomes the token list.
    ''' </summary>
    Public Class TokenEditorBehavior
        Inherits Behavior

        Private _tokens As New List(Of String)

        Public Event TokensChanged As EventHandler(Of TokensChangedEventArgs)

        Public Property Delimiters As String = ","
        ' Accepted from XAML and kept: this stand-in offers no suggestion list.
        Public Property TextSearchFilterType As FilterCondition
        Public Property SearchMode As TokenEditorSearchMode
        Public Property DisplayMember As String
        Public Property ValueMember As String

        Private ReadOnly Property Host As Control
            Get
                Return TryCast(AssociatedObject, Control)
            End Get
        End Property

        Protected Overrides Sub OnAttached()
            If TypeOf Host Is ComboBox Then CType(Host, ComboBox).IsEditable = True
            Host?.AddHandler(TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf TextChanged))
            Host?.AddHandler(UIElement.PreviewKeyDownEvent, New KeyEventHandler(AddressOf KeyDown))
            Host?.AddHandler(UIElement.LostKeyboardFocusEvent, New KeyboardFocusChangedEventHandler(AddressOf LostFocus))
        End Sub

        Protected Overrides Sub OnDetaching()
            Host?.RemoveHandler(TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf TextChanged))
            Host?.RemoveHandler(UIElement.PreviewKeyDownEvent, New KeyEventHandler(AddressOf KeyDown))
            Host?.RemoveHandler(UIElement.LostKeyboardFocusEvent, New KeyboardFocusChangedEventHandler(AddressOf LostFocus))
        End Sub

        Private Sub TextChanged(sender As Object, e As TextChangedEventArgs)
            Update(False)
        End Sub

        Private Sub KeyDown(sender As Object, e As KeyEventArgs)
            If e.Key = Key.Enter Then Update(True)
        End Sub

        Private Sub LostFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
            Update(True)
        End Sub

        Private Sub Update(final As Boolean)
            Dim text = TryCast(Host, ComboBox)?.Text
            Dim parts = If(text, "").Split(If(String.IsNullOrEmpty(Delimiters), ",", Delimiters).ToCharArray())
            Dim tokens = parts.Take(If(final, parts.Length, parts.Length - 1)).Select(Function(p) p.Trim()).Where(Function(p) p <> "").Distinct().ToList()
            Dim added = tokens.Except(_tokens).Cast(Of Object)().ToList()
            Dim removed = _tokens.Except(tokens).Cast(Of Object)().ToList()
            If added.Count = 0 AndAlso removed.Count = 0 Then Return
            _tokens = tokens
            If TypeOf Host Is ComboBoxEdit Then CType(Host, ComboBoxEdit).EditValue = If(tokens.Count = 0, Nothing, tokens.Cast(Of Object)().ToList())
            RaiseEvent TokensChanged(Me, New TokensChangedEventArgs(added, removed))
        End Sub

        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New TokenEditorBehavior()
        End Function
    End Class

End Namespace

Namespace DevExpress.Mvvm.UI.Interactivity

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

End Namespace
