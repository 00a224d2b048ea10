' Maps a Boolean binding to a brush, and the converter parameter picks one of two palettes. With
' "DetailNote", True gives dark gray and False gives blue. With any other parameter, or none, True
' gives a transparent brush and False gives a brush parsed from a fixed ARGB string. Converting
' back is not supported.
Imports System.Globalization
Imports System.Windows.Data

Public Class BooleanToColourConverter
    Implements IValueConverter
    ''' <summary>
    ''' CType turns a null value into False, so a missing source value takes the non-highlighted
    ''' branch.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        'Highlight
        If CType(value, Boolean) = True Then
            If parameter IsNot Nothing AndAlso parameter.ToString = "DetailNote" Then
                Return System.Windows.Media.Brushes.DarkGray
            Else
                Return System.Windows.Media.Brushes.Transparent
            End If
        Else
            ' The test needs the parameter's text to equal "DetailNote" exactly; any other text
            ' takes the else branch, which builds a new brush on every call.
            If parameter IsNot Nothing AndAlso parameter.ToString = "DetailNote" Then
                Return System.Windows.Media.Brushes.Blue
            Else
                '#FFFC973D
                Return New System.Windows.Media.SolidColorBrush(System.Windows.Media.ColorConverter.ConvertFromString("#FFFC973D"))
            End If


        End If

    End Function

    ''' <summary>
    ''' Only OneWay bindings can use this converter, because pushing a value back from the target
    ''' reaches this throw.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
