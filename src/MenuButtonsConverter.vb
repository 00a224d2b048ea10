' Returns a menu button image chosen by the converter parameter, "Reload" or "Settings", for a
' MultiBinding of two values. Once both values pass the Boolean check, the parameter alone decides
' which image is returned.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports System.Windows

Public Class MenuButtonsConverter
    Implements IMultiValueConverter
    Private Function Convert(values As Object(), targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Uses the same input check as BooleanToVizabilityMultiConverter: a non-null array of
        ' exactly two Boolean values.
        If values Is Nothing OrElse values.Length <> 2 OrElse Not TypeOf values(0) Is Boolean OrElse Not TypeOf values(1) Is Boolean Then
            Return Visibility.Hidden
        End If

        Dim boolValue1 As Boolean = CType(values(0), Boolean)

        Dim boolValue2 As Boolean = CType(values(1), Boolean)

        'True = projectopen
        If parameter IsNot Nothing AndAlso parameter.ToString = "Reload" Then
            ' Each matching call loads a new BitmapImage from an absolute path on the local disk.
            Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-reload-grey.png", UriKind.RelativeOrAbsolute))
        End If

        If parameter IsNot Nothing AndAlso parameter.ToString = "Settings" Then
            Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-tools-grey.png", UriKind.RelativeOrAbsolute))
        End If

        ' A missing parameter, or one other than the two names, yields Nothing.
        Return Nothing
    End Function
    Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
