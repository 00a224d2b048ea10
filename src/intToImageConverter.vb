' Picks an icon for an integer content type: 0 gives the text image and any other value gives the
' table image. A null parameter selects the grey versions. Any non-null parameter, whatever its
' value, selects the active versions used for hover. Each call loads a new BitmapImage from an
' absolute path on the local disk.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports System.Windows

Public Class IntToImageConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A null value converts to 0 and so shows the text image.
        Dim typeVal As Integer = CType(value, Integer)

        ' Only the parameter's presence is tested, so "Hover" and any other text both select the
        ' active images.
        If parameter Is Nothing Then

            'State 0 - Paragraph
            'State 1 - Table

            If (typeVal = 0) Then
                Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-text-grey.png", UriKind.RelativeOrAbsolute))
            Else
                ' Any value other than 0 lands here, including 2 or -1 as well as 1.
                Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-excel-grey.png", UriKind.RelativeOrAbsolute))
            End If

            '-----------------------------

        Else
            'Hover Section
            'State 0 - Paragraph
            'State 1 - Table

            If (typeVal = 0) Then
                Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-text-active.png", UriKind.RelativeOrAbsolute))
            Else
                ' Mirrors the grey branch, so a value of 1 with any non-null parameter gives this
                ' image.
                Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-excel-active.png", UriKind.RelativeOrAbsolute))
            End If

            '-----------------------------
        End If


    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
