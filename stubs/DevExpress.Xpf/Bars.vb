' Stand-in for DevExpress WPF, DevExpress.Xpf.Bars: only the members that CyviZo uses (a main menu
' of buttons and split buttons, built on the WPF Menu and MenuItem).
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace DevExpress.Xpf.Bars

    ''' <summary>A menu bar; its items are the BarButtonItems written inside it.</summary>
    Public Class MainMenuControl
        Inherits Menu
    End Class

    ''' <summary>A menu button; ItemClick is raised when it is clicked.</summary>
    Public Class BarButtonItem
        Inherits MenuItem

        Public Event ItemClick As EventHandler(Of ItemClickEventArgs)

        ''' <summary>The caption (the menu item's Header).</summary>
        Public Property Content As Object
            Get
                Return Header
            End Get
            Set(value As Object)
                Header = value
            End Set
        End Property

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            RaiseItemClick()
        End Sub

        Protected Sub RaiseItemClick()
            RaiseEvent ItemClick(Me, New ItemClickEventArgs(Me))
        End Sub
    End Class

    ''' <summary>
    ''' A button with a drop-down of the BarButtonItems written inside it: a click on its own
    ''' caption raises its ItemClick and opens the drop-down; a click on an item raises that item's.
    ''' </summary>
    Public Class BarSplitButtonItem
        Inherits BarButtonItem

        Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonUp(e)
            If HasItems AndAlso e.Source Is Me Then RaiseItemClick()
        End Sub
    End Class

    Public Class ItemClickEventArgs
        Inherits EventArgs

        Friend Sub New(item As BarButtonItem)
            Me.Item = item
        End Sub

        ''' <summary>The item clicked.</summary>
        Public ReadOnly Property Item As BarButtonItem
    End Class

End Namespace
