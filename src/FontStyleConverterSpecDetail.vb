' Makes text italic for integer code 4 and normal for any other code, so the text's style follows
' a bound state value.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Public Class FontStyleConverterSpecDetail
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A null value converts to 0 and gets Normal.
        Dim typeVal As Integer = CType(value, Integer)


        'If in SpecDetailMode = FlagCode = 4 then add form in SpecDetailMode
        If (typeVal = 4) Then
            Return FontStyles.Italic
        End If

        ' For example, codes 3 and 5 both reach this line and stay upright.
        Return FontStyles.Normal

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
