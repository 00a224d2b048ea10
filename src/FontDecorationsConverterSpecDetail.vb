Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

''' <summary>
''' Underlines code 4 and strikes through codes 5 and 7; other codes get no decoration.
''' </summary>
Public Class FontDecorationsConverterSpecDetail
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Null becomes 0 and so gets no decoration; a non-numeric value throws.
        Dim typeVal As Integer = CType(value, Integer)

        'If in SpecDetailMode = FlagCode = 4 then add form in SpecDetailMode
        If (typeVal = 4) Then
            Return TextDecorations.Underline
        End If

        'If in SpecDetailMode = FlagCode = 5 then romove Para in SpecDetailMode
        If (typeVal = 5) Then
            Return TextDecorations.Strikethrough
        End If

        'If in SpecDetailMode = ChangeCode = 7 then romove item in SpecDetailMode
        If (typeVal = 7) Then
            Return TextDecorations.Strikethrough
        End If

        ' Nothing leaves the text without decorations.
        Return Nothing

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
