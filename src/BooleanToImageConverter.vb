' Picks a bitmap for a Boolean binding. The parameter names the icon pair: "Collapse", "Expand",
' "Link" or "LinkHover". True yields one image of the pair and False the other. Every image loads
' from an absolute path on the local disk, so the icon files must be installed at exactly those
' locations. A missing or unrecognised parameter yields Nothing.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Public Class BooleanToImageConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A null value converts to False here and so selects the second set of images.
        If CType(value, Boolean) = True Then
            ' For True, "Collapse" gives the plus image, "Expand" gives the minus image, and the
            ' two link parameters give the linked artwork (grey for normal, active for hover).
            If parameter IsNot Nothing AndAlso parameter.ToString = "Collapse" Then
                ' A new BitmapImage is built on every conversion rather than being shared between
                ' calls.
                Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\ExpandPlus.png", UriKind.RelativeOrAbsolute))
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "Expand" Then
                Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\ExpandMinus.png", UriKind.RelativeOrAbsolute))
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "Link" Then
                Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-link-grey.png", UriKind.RelativeOrAbsolute))
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "LinkHover" Then
                Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-link-active.png", UriKind.RelativeOrAbsolute))
            End If
        Else
            ' This branch mirrors the True branch with the same four parameters. It switches to
            ' the C-suffixed plus and minus files and to the unlink artwork for the link icons.
            If parameter IsNot Nothing AndAlso parameter.ToString = "Collapse" Then
                Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\ExpandPlusC.png", UriKind.RelativeOrAbsolute))
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "Expand" Then
                Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\ExpandMinusC.png", UriKind.RelativeOrAbsolute))
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "Link" Then
                Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-unlink-grey.png", UriKind.RelativeOrAbsolute))
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "LinkHover" Then
                Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-unlink-active.png", UriKind.RelativeOrAbsolute))
            End If
        End If
        ' Reached from either branch when the parameter matches none of the four names, so the
        ' bound image shows nothing.
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
