' Turns a Boolean into a Visibility, and the parameter adjusts the result. True shows the element
' under every parameter except "Invert", which hides it. False hides the element by default, shows
' it with "Invert", and collapses it with "SpecSearch" or "SpecDetailSearch". A null value hides
' the element.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows

Public Class BooleanToVizabilityConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' Null is handled first and hidden, before the comparison with True that follows.
        If value Is Nothing Then
            Return Visibility.Hidden
        ElseIf value = True Then

            ' "Reinstate", the two search parameters and "Cloud" all return Visible, which matches
            ' the default, so only "Invert" changes the True outcome.
            If parameter IsNot Nothing AndAlso parameter.ToString = "Invert" Then
                Return Visibility.Hidden
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "Reinstate" Then
                Return Visibility.Visible
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "SpecSearch" Then
                Return Visibility.Visible
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "SpecDetailSearch" Then
                Return Visibility.Visible
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "Cloud" Then
                Return Visibility.Visible
            Else
                Return Visibility.Visible
            End If
        Else
            ' "Reinstate" has no case here and falls to the default Hidden, and "Cloud" returns
            ' the same Hidden as the default.
            If parameter IsNot Nothing AndAlso parameter.ToString = "Invert" Then
                Return Visibility.Visible
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "SpecSearch" Then
                ' Collapsed, unlike Hidden, gives up the element's layout space, so neighbouring
                ' content moves into it.
                Return Visibility.Collapsed
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "SpecDetailSearch" Then
                Return Visibility.Collapsed
            ElseIf parameter IsNot Nothing AndAlso parameter.ToString = "Cloud" Then
                Return Visibility.Hidden
            Else
                Return Visibility.Hidden
            End If

        End If
    End Function

    ''' <summary>
    ''' Converting back throws, so this converter suits only bindings that flow from source to
    ''' target.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
