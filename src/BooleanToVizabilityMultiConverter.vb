' Shows an element only when both values of a two-binding MultiBinding are True. Any other input
' shape hides the element instead of throwing.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Public Class BooleanToVizabilityMultiConverter
    Implements IMultiValueConverter
    Private Function Convert(values As Object(), targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        ' A null array, a count other than 2, or any non-Boolean entry (such as an unset value
        ' while a binding is still resolving) returns Hidden before the casts run.
        If values Is Nothing OrElse values.Length <> 2 OrElse Not TypeOf values(0) Is Boolean OrElse Not TypeOf values(1) Is Boolean Then
            Return Visibility.Hidden
        End If

        Dim boolValue1 As Boolean = CType(values(0), Boolean)

        Dim boolValue2 As Boolean = CType(values(1), Boolean)
        'True = projectopen
        'False = first use so hide


        If boolValue1 = True And boolValue2 = True Then
            ' For example, True and False gives Hidden, and only True and True reaches this line.
            Return Visibility.Visible
        Else
            Return Visibility.Hidden
        End If


    End Function
    Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
