' Maps integer code 2 to DemiBold and every other code to Regular.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows
Public Class FontWeightConverterSpecDetail
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim typeVal As Integer = CType(value, Integer)

        'If in SpecDetailMode = FlagCode = 1 then edit paragraph in SpecDetailMode
        If (typeVal = 1) Then
            ' Code 1 returns Regular, the same result as the final fallback, so this branch does
            ' not change the outcome.
            Return FontWeights.Regular
        End If

        'If in SpecDetailMode = FlagCode = 2 then edit para in SpecNoteMode
        If (typeVal = 2) Then
            Return FontWeights.DemiBold
        End If

        ' For example, codes 0, 3 and 7 all land here.
        Return FontWeights.Regular


    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
