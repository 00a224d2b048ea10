' One-way WPF converter that turns a list of callout records into Key/Value pairs, where each
' Value is the string converter parameter put in front of the image name.
Imports System.Globalization
Imports System.Windows.Data

Class MKCalloutConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is List(Of mk_callout_data) Then
            ' A value of any other type, or a parameter that is not a string, gives Nothing.
            If TypeOf parameter IsNot String Then Return Nothing

            Dim imagePrefix = CStr(parameter)
            ' With parameter "img/" and ImageName "a.png", this yields Key "a.png" and Value
            ' "img/a.png".
            Return DirectCast(value, List(Of mk_callout_data)).ConvertAll(Function(data)
                                                                              Return New With {.Key = data.ImageName, .Value = imagePrefix & data.ImageName}
                                                                          End Function).ToArray()
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Binding back to the source is refused.
        Throw New NotSupportedException("This operation is not supported.")
    End Function
End Class
