' Stand-in for Revit (Autodesk.Revit.UI.Events): only the members that CyviZo calls.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events

Namespace Autodesk.Revit.UI.Events

    Public Class IdlingEventArgs
        Inherits EventArgs
    End Class

    Public Class ThemeChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class CanExecuteEventArgs
        Inherits EventArgs
        Public Property CanExecute As Boolean
    End Class

    Public Class BeforeExecutedEventArgs
        Inherits EventArgs
        Public Sub New(activeDocument As Document)
            Me.ActiveDocument = activeDocument
        End Sub
        Public ReadOnly Property ActiveDocument As Document
        ''' <summary>True stops the command.</summary>
        Public Property Cancel As Boolean
    End Class

    Public Class DialogBoxShowingEventArgs
        Inherits EventArgs
        Public Sub New(dialogId As String)
            Me.DialogId = dialogId
        End Sub
        Public ReadOnly Property DialogId As String
        ''' <summary>
        ''' Fixed at True in this stub, even after the event is over, unlike Revit, where event
        ''' arguments become invalid once the event returns.
        ''' </summary>
        Public ReadOnly Property IsValidObject As Boolean = True
        Friend Result As Integer

        ''' <summary>Dismisses the dialog with this result.</summary>
        Public Function OverrideResult(resultCode As Integer) As Boolean
            Result = resultCode
            Return True
        End Function
    End Class

    Public Class ViewActivatedEventArgs
        Inherits RevitAPIPostDocEventArgs
        Public Sub New(previousActiveView As View, currentActiveView As View)
            MyBase.New(currentActiveView.Document)
            Me.PreviousActiveView = previousActiveView
            Me.CurrentActiveView = currentActiveView
        End Sub
        Public ReadOnly Property PreviousActiveView As View
        Public ReadOnly Property CurrentActiveView As View
    End Class

End Namespace
