' Maps an integer state code to a foreground brush. Codes 3 and 4 give blue and code 5 gives dark
' gray. Codes 6 and 7 give a brush parsed from a fixed ARGB string, and any other code gives
' black. Converting back is not supported.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Public Class FontColorConverterSpecDetail
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A null value converts to 0 and ends up black, while a value that cannot be converted to
        ' Integer throws here.
        Dim typeVal As Integer = CType(value, Integer)

        'State = 3 state is Blue
        If (typeVal = 3) Then
            Return System.Windows.Media.Brushes.Blue
        End If

        'State = 4 state is Blue
        If (typeVal = 4) Then
            Return System.Windows.Media.Brushes.Blue
        End If

        'State = 5 state is DarkGray
        If (typeVal = 5) Then
            Return System.Windows.Media.Brushes.DarkGray
        End If

        'State = 6 state is Orange
        If (typeVal = 6) Then
            ' Builds a new brush on each call from the same literal that BooleanToColourConverter
            ' uses for its False case.
            Return New System.Windows.Media.SolidColorBrush(System.Windows.Media.ColorConverter.ConvertFromString("#FFFC973D"))
        End If

        'State = 7 state is Orange
        If (typeVal = 7) Then
            Return New System.Windows.Media.SolidColorBrush(System.Windows.Media.ColorConverter.ConvertFromString("#FFFC973D"))
        End If

        ' For example, codes 0, 1, 2 or 8 fall through every test to this line.
        Return System.Windows.Media.Brushes.Black

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
