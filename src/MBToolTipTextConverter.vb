' Supplies tooltip text for a Boolean synchronisation flag. The parameter "Header" picks a short
' title and "Body" picks a longer explanation. True gives the in-sync wording, and False gives the
' out-of-sync wording that tells the user to refresh. Any other parameter gives an empty string.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Public Class MBToolTipTextConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A null value converts to False and so shows the out-of-sync text.
        If CType(value, Boolean) = True Then
            If parameter IsNot Nothing AndAlso parameter.ToString = "Header" Then
                Return "Syncronised"
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "Body" Then
                Return "MasterKey and Revit are in sync"
            End If
        Else
            If parameter IsNot Nothing AndAlso parameter.ToString = "Header" Then
                Return "Un-Syncronised"
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "Body" Then
                Return "MasterKey and Revit are out of sync as indicated by the orange expanders.  Click on the Refresh Icon to resyncronise MasterKey with Revit."
            End If
        End If
        ' Returns an empty string rather than Nothing, so an unmatched parameter leaves the
        ' tooltip blank.
        Return ""
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
