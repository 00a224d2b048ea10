' Gives a font size from an integer code: 0 or 1 yields 16 and any other value yields 14.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Public  Class FontSizeConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A null value converts to 0 and therefore gets the larger size.
        Dim typeVal As Integer = CType(value, Integer)

        'If FlagCode = 0 Or ChangeCode = 1 then return large font
        If (typeVal = 0 Or typeVal = 1) Then
            ' Both comparisons are always evaluated. For typeVal 1 the first is False and the
            ' second True, so 16 is returned.
            Return 16
        End If

        'all other cases return smaller font
        Return 14


    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
