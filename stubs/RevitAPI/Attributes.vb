' Stand-in for Revit (Autodesk.Revit.Attributes): only the members that CyviZo calls.
Namespace Autodesk.Revit.Attributes

    Public Enum TransactionMode
        Automatic = 0
        Manual = 1
        [ReadOnly] = 2
    End Enum

    Public Enum RegenerationOption
        Manual = 1
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute
        ''' <summary>
        ''' The mode is discarded; Revit's attribute keeps it in Mode.
        ''' </summary>
        Public Sub New(mode As TransactionMode)
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class RegenerationAttribute
        Inherits Attribute
        Public Sub New([option] As RegenerationOption)
            Me.Option = [option]
        End Sub
        Public ReadOnly Property [Option] As RegenerationOption
    End Class

End Namespace
