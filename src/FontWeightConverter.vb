' Returns Bold for integer code 0 or 1 and Regular otherwise. It uses the same 0-or-1 test as
' FontSizeConverter, so the two converters agree on which codes are emphasised.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows
Public Class FontWeightConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A null value converts to 0 and therefore comes out bold.
        Dim typeVal As Integer = CType(value, Integer)

        'If FlagCode = 0 Or ChangeCode = 1 then return bold
        If (typeVal = 0 Or typeVal = 1) Then
            Return FontWeights.Bold
        End If

        'all other cases return regular
        Return FontWeights.Regular


    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
