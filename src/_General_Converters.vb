' WPF binding converters that turn specification data, tree nodes and code strings into Visibility
' values, brushes, images and display text for XAML. Most choose a branch by the exact runtime
' type of the bound object or by a string value or converter parameter, with a fixed fallback for
' anything else. ToolTipTextConverter also reads the shared user history under SharedCode.SharedVM
' to turn a GUID into a name. All of them are one-way and throw NotImplementedException in
' ConvertBack, except SelectedItemsConverter. That one copies a bound collection into a list and
' turns it back into an ObservableCollection(Of WorkSection).
Imports System.Collections.ObjectModel
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Syncfusion.UI.Xaml.TreeView.Engine

''' <summary>
''' Shows an element only when the bound Keynotes or Claus has a non-empty keynoteText2; any other
''' object collapses it.
''' </summary>
Public Class mkRawDataToVizabilityConverter
    Implements IValueConverter

    Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' Matching is on exact type equality, so a subclass of Keynotes or Claus reaches Case
        ' Else; a null value makes GetType yield Nothing, which also falls to Case Else.
        Select Case value?.GetType
            Case GetType(NS_SpecData.Keynotes)
                Dim valueTemp As NS_SpecData.Keynotes = TryCast(value, NS_SpecData.Keynotes)
                If valueTemp.keynoteText2 IsNot Nothing Then
                    If valueTemp.keynoteText2 <> "" Then Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            Case GetType(NS_SpecData.Claus)
                Dim valueTemp As NS_SpecData.Claus = TryCast(value, NS_SpecData.Claus)
                If valueTemp.keynoteText2 IsNot Nothing Then
                    If valueTemp.keynoteText2 <> "" Then Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            Case Else
                Return Visibility.Collapsed
        End Select
    End Function

    Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
''' <summary>
''' Chooses the expand/collapse glyph for a Syncfusion TreeViewNode. Parameter "Collapse" gives a
''' plus image and "Expand" gives a minus image. Nodes whose NodeData_SpecDetail is not UpToDate get
''' the images with the "C" suffix.
''' </summary>
Public Class NodeToImageConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try


            Dim n As TreeViewNode = TryCast(value, TreeViewNode)
            ' If value is not a TreeViewNode, or its Content is not NodeData_SpecDetail, this line
            ' or the UpToDate check throws a null reference; the Catch absorbs it, so the binding
            ' receives Nothing.
            Dim nData As NodeData_SpecDetail = TryCast(n.Content, NodeData_SpecDetail)

            If nData.UpToDate Then

                If parameter IsNot Nothing AndAlso parameter.ToString() = "Collapse" Then
                    Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\ExpandPlus.png", UriKind.RelativeOrAbsolute))
                ElseIf parameter IsNot Nothing AndAlso parameter.ToString() = "Expand" Then
                    Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\ExpandMinus.png", UriKind.RelativeOrAbsolute))
                End If
            Else
                If parameter IsNot Nothing AndAlso parameter.ToString() = "Collapse" Then
                    Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\ExpandPlusC.png", UriKind.RelativeOrAbsolute))
                ElseIf parameter IsNot Nothing AndAlso parameter.ToString() = "Expand" Then
                    Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\ExpandMinusC.png", UriKind.RelativeOrAbsolute))
                End If

            End If


        Catch ex As Exception

        End Try
        ' Also reached for any parameter other than "Collapse" or "Expand", so no image is shown
        ' in that case.
        Return Nothing
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
''' <summary>
''' As a MarkupExtension that returns itself, the converter can be written inline in a binding
''' without first being declared as a resource.
''' </summary>
Public Class SelectedItemsConverter
    Inherits MarkupExtension
    Implements IValueConverter

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Return Me
    End Function

    Private Function IValueConverter_Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Convert a collection to List(Of Object)
        If value IsNot Nothing Then
            ' The DirectCast depends on generic covariance: a collection of reference-type items,
            ' such as ObservableCollection(Of WorkSection), casts to IEnumerable(Of Object), but a
            ' value-type or non-generic collection throws InvalidCastException. The new list is a
            ' snapshot and does not follow later changes to the source.
            Return New List(Of Object)(DirectCast(value, IEnumerable(Of Object)))
        End If
        Return Nothing
    End Function

    Private Function IValueConverter_ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Convert from List(Of Object) to ObservableCollection(Of WorkSection)
        Dim sections As New ObservableCollection(Of WorkSection)
        ' CType throws if value is some other type. A null value passes through, and the method
        ' then returns an empty collection.
        Dim items As List(Of Object) = CType(value, List(Of Object))
        If items IsNot Nothing Then
            For Each item As Object In items
                ' Every item must be a WorkSection, or the conversion throws partway through the
                ' loop.
                sections.Add(CType(item, WorkSection))
            Next
        End If
        Return sections
    End Function
End Class
''' <summary>
''' Works out the text brush for the status bar from two Boolean bindings: whether the to-do area is
''' expanded and whether the mouse is over it.
''' </summary>
Public Class StatusBarColorConverter
    Implements IMultiValueConverter

    Private Function IMultiValueConverter_Convert(ByVal values As Object(), ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        ' Ensure values contain the expected number of bindings.
        If values Is Nothing OrElse values.Length <> 2 OrElse Not TypeOf values(0) Is Boolean OrElse Not TypeOf values(1) Is Boolean Then
            ' This also covers DependencyProperty.UnsetValue while a binding has not resolved yet,
            ' since that value is not a Boolean.
            Return New SolidColorBrush(Colors.Black)
        End If

        Dim toDoExpanded As Boolean = CBool(values(0))
        Dim mouseIsOver As Boolean = CBool(values(1))
        ' Update the TextBlock's Foreground only if the parameter is "Font".
        If parameter IsNot Nothing AndAlso parameter.ToString() = "Font" Then
            ' With "Font", the brush is light gray only when both flags are true; for example,
            ' (True, True) gives LightGray, while (True, False) and (False, True) both give Black.
            If mouseIsOver Then
                If toDoExpanded Then
                    Return New SolidColorBrush(Colors.LightGray)
                Else
                    Return New SolidColorBrush(Colors.Black)
                End If

            Else
                Return New SolidColorBrush(Colors.Black)
            End If
        End If
        ' Any other parameter gives Nothing, so this binding supplies no brush.
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As Type(), ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Maps "Element", "Material" and "User" to their icons; any non-null parameter picks the active
''' icon and a null parameter picks the grey one.
''' </summary>
Public Class StringToImageConverter
    Implements IValueConverter

    Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' CStr turns a null value into an empty string, so it goes to Case Else and gets the
        ' element icons; a value that CStr cannot convert throws.
        Select Case CStr(value)
            Case "Element"
                If parameter IsNot Nothing Then
                    Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-element-active.png", UriKind.RelativeOrAbsolute))
                Else
                    Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-element-grey.png", UriKind.RelativeOrAbsolute))
                End If
            Case "Material"
                If parameter IsNot Nothing Then
                    Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-material-active.png", UriKind.RelativeOrAbsolute))
                Else
                    Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-material-grey.png", UriKind.RelativeOrAbsolute))
                End If
            Case "User"
                If parameter IsNot Nothing Then
                    Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-user-active.png", UriKind.RelativeOrAbsolute))
                Else
                    Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-user-grey.png", UriKind.RelativeOrAbsolute))
                End If

            Case Else
                If parameter IsNot Nothing Then
                    Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-element-active.png", UriKind.RelativeOrAbsolute))
                Else
                    Return New BitmapImage(New Uri("C:\Program Files\Dortedex\MasterkeyVer3\2025\Images\btnImages\mk-icon-element-grey.png", UriKind.RelativeOrAbsolute))
                End If
        End Select
    End Function

    Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
''' <summary>
''' Maps the case-style codes "1" to "5" to display labels. "1" returns "As Typed" unchanged, and
''' the other codes pass a label through SharedCode.formatCaseString.
''' </summary>
Public Class StringToStringConverter
    Implements IValueConverter

    Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' CStr lets numeric values match too; for example, the integer 3 becomes "3" and gives the
        ' formatted "upper case" label, while a null value returns Nothing.
        If CStr(value) IsNot Nothing Then
            Select Case CStr(value)
                Case "1"
                    Return "As Typed"
                Case "2"
                    Return SharedCode.formatCaseString("camel case")
                Case "3"
                    Return SharedCode.formatCaseString("upper case")
                Case "4"
                    Return SharedCode.formatCaseString("lower case")
                Case "5"
                    Return SharedCode.formatCaseString("sentence case")
                Case Else
                    Return SharedCode.formatCaseString("unknowen")
            End Select
        End If
        Return Nothing
    End Function

    Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
''' <summary>
''' Builds tooltip text in the form "name - date" from the user who last updated a standard or
''' custom keynote; any other type gives an empty string.
''' </summary>
Public Class ToolTipTextConverter
    Implements IValueConverter

    Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Select Case value?.GetType
            Case GetType(NS_SpecData.Keynotes)
                Dim keynote As NS_SpecData.Keynotes = value

                Dim updatedByName As String = ""
                ' Takes the first history entry whose GUID matches. If none matches, the name
                ' stays empty and the text starts with " - ". The whole SharedVM chain down to
                ' userHistory must be non-null, or this line throws.
                For Each historyEntry As NS_SpecData.UserHistory In SharedCode.SharedVM.SpecDataRoot.data.specData.specification.userHistory
                    If historyEntry.peopleGUID = keynote.peopleGUID_UpdatedBy Then
                        updatedByName = historyEntry.peopleName
                        Exit For
                    End If
                Next


                Return updatedByName & " - " & keynote.dateLastUpdated.ToString
            ' Custom keynotes keep their updater and date in separate _Custom fields, so this
            ' branch reads those instead.
            Case GetType(NS_SpecData.Keynotes_Custom)
                Dim customKeynote As NS_SpecData.Keynotes_Custom = value

                Dim updatedByName As String = ""
                For Each historyEntry As NS_SpecData.UserHistory In SharedCode.SharedVM.SpecDataRoot.data.specData.specification.userHistory
                    If historyEntry.peopleGUID = customKeynote.peopleGUID_UpdatedBy_Custom Then
                        updatedByName = historyEntry.peopleName
                        Exit For
                    End If
                Next


                Return updatedByName & " - " & customKeynote.dateLastUpdated_Custom.ToString
            Case Else
                Return ""
        End Select
    End Function

    Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
''' <summary>
''' With parameter "keynoteText2", Keynotes and Claus are visible only when that text is non-empty,
''' and Keynotes_Custom is always collapsed. Any other parameter shows all three types. Unknown
''' types and null collapse.
''' </summary>
Public Class ToolTipVizabiltyConverter
    Implements IValueConverter

    Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim v As Object = value
        ' A null parameter leaves p as Nothing, which does not equal "keynoteText2", so the known
        ' types become Visible.
        Dim p As String = parameter

#Disable Warning BC42016 ' Conversion from 'Object' to 'Keynotes' is implied by a combination of widening and narrowing conversions.
        Select Case v?.GetType
#Enable Warning BC42016 ' Conversion from 'Object' to 'Keynotes' is implied by a combination of widening and narrowing conversions.

            Case GetType(NS_SpecData.Keynotes)
                Dim keynote As NS_SpecData.Keynotes = value

                If p = "keynoteText2" Then
                    ' Nothing and an empty string both collapse, so only text with at least one
                    ' character shows the element.
                    If keynote.keynoteText2 Is Nothing Then
                        Return Visibility.Collapsed
                    ElseIf keynote.keynoteText2 = "" Then
                        Return Visibility.Collapsed
                    Else
                        Return Visibility.Visible
                    End If
                Else
                    Return Visibility.Visible
                End If
            Case GetType(NS_SpecData.Claus)
                Dim clause As NS_SpecData.Claus = value

                If p = "keynoteText2" Then
                    If clause.keynoteText2 Is Nothing Then
                        Return Visibility.Collapsed
                    ElseIf clause.keynoteText2 = "" Then
                        Return Visibility.Collapsed
                    Else
                        Return Visibility.Visible
                    End If
                Else
                    Return Visibility.Visible
                End If
            Case GetType(NS_SpecData.Keynotes_Custom)
                If p = "keynoteText2" Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            Case Else
                Return Visibility.Collapsed
        End Select
    End Function

    Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
