' A node of a specification summary tree that pairs a display title with the
' NS_SpecSummary.SpecData it came from and holds child nodes of the same type. Only Title, MkData
' and SubNodes raise PropertyChanged; Id, Level and ParentNode change silently, so a view bound to
' them will not refresh.
Imports System.ComponentModel

Public Class NodeData_SpecSummary
    Implements INotifyPropertyChanged

    Private _id As String
    ''' <summary>
    ''' Stored as given with no range check; nothing here ties it to the real depth in SubNodes, so
    ''' whatever builds the tree must keep the two consistent.
    ''' </summary>
    Private _level As Integer
    Private _title As String
    Private _mkData As NS_SpecSummary.SpecData
    Private _subNodes As ObjectModel.ObservableCollection(Of NodeData_SpecSummary)
    ''' <summary>
    ''' Holds the parent as a String rather than a node reference, so reaching the parent node means
    ''' looking it up elsewhere.
    ''' </summary>
    Private _parentNode As String

    Public Property Id() As String
        Get
            Return _id
        End Get
        Set(ByVal value As String)
            _id = value
        End Set
    End Property

    Public Property Level As Integer
        Get
            Return _level
        End Get
        Set(value As Integer)
            _level = value
        End Set
    End Property

    Public Property ParentNode() As String
        Get
            Return _parentNode
        End Get
        Set(ByVal value As String)
            _parentNode = value
        End Set
    End Property

    Public Property SubNodes As ObjectModel.ObservableCollection(Of NodeData_SpecSummary)
        Get
            Return _subNodes
        End Get
        Set(value As ObjectModel.ObservableCollection(Of NodeData_SpecSummary))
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

    Public Property MkData As NS_SpecSummary.SpecData
        Get
            Return _mkData
        End Get
        Set(value As NS_SpecSummary.SpecData)
            _mkData = value
            RaisedOnPropertyChanged("MkData")
        End Set
    End Property

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Sub RaisedOnPropertyChanged(_PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(_PropertyName))
    End Sub
End Class
