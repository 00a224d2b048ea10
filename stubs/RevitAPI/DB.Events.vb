' Stand-in for Revit (Autodesk.Revit.DB.Events): only the members that CyviZo calls.
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.DB.Events

    Public Class RevitAPIPostDocEventArgs
        Inherits EventArgs
        Public Sub New(document As Document)
            Me.Document = document
        End Sub
        Public ReadOnly Property Document As Document
    End Class

    Public Class DocumentOpenedEventArgs
        Inherits RevitAPIPostDocEventArgs
        Public Sub New(document As Document)
            MyBase.New(document)
        End Sub
    End Class

    Public Class DocumentSynchronizedWithCentralEventArgs
        Inherits RevitAPIPostDocEventArgs
        Public Sub New(document As Document)
            MyBase.New(document)
        End Sub
    End Class

    Public Class FamilyLoadedIntoDocumentEventArgs
        Inherits RevitAPIPostDocEventArgs
        Public Sub New(document As Document, newFamilyId As ElementId)
            MyBase.New(document)
            Me.NewFamilyId = newFamilyId
        End Sub
        Public ReadOnly Property NewFamilyId As ElementId
    End Class

    Public Class DocumentOpeningEventArgs
        Inherits EventArgs
        Public Sub New(pathName As String)
            Me.PathName = pathName
        End Sub
        Public ReadOnly Property PathName As String
    End Class

    Public Class DocumentClosingEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' This derives from plain EventArgs with no Cancel member; Revit's
        ''' DocumentClosingEventArgs is a cancellable pre-event argument.
        ''' </summary>
        Public Sub New(document As Document)
            Me.Document = document
        End Sub
        Public ReadOnly Property Document As Document
    End Class

    Public Class ApplicationInitializedEventArgs
        Inherits EventArgs
    End Class

End Namespace
