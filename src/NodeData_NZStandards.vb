' One node of a title-and-url tree that notifies on change, so a hierarchical view bound to it
' redraws when a title, url or child list is set. Each node owns an ObservableCollection of child
' nodes of the same type, which stays Nothing until assigned.
Imports System.ComponentModel

Public Class NodeData_NZStandards
    Implements INotifyPropertyChanged

    Private _title As String
    Private _url As String
    Private _subNodes As ObjectModel.ObservableCollection(Of NodeData_NZStandards)

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property SubNodes As ObjectModel.ObservableCollection(Of NodeData_NZStandards)
        Get
            Return _subNodes
        End Get
        Set(value As ObjectModel.ObservableCollection(Of NodeData_NZStandards))
            ' Replacing the whole collection raises SubNodes; adding or removing items relies on
            ' the collection's own change events instead.
            _subNodes = value
            RaisedOnPropertyChanged("SubNodes")
        End Set
    End Property

    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
            RaisedOnPropertyChanged("Title")
        End Set
    End Property


    Public Property Url() As String
        Get
            Return _url
        End Get
        Set(ByVal value As String)
            _url = value
            RaisedOnPropertyChanged("Url")
        End Set
    End Property

    Public Sub RaisedOnPropertyChanged(_PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(_PropertyName))
    End Sub
End Class
