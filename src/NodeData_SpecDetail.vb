' View-model for one node of a specification detail tree: number, title, a second text line,
' style, expansion, soft-deleted and up-to-date flags, each announced through PropertyChanged so
' bound templates restyle or expand without reloading. Children sit in an ObservableCollection of
' the same type, so nesting depth has no fixed limit. MkRawNodeData and cl_kn_NextGenDoc carry
' source objects for the node and raise no notification when set.
Imports System.ComponentModel
Imports System.Windows

Public Class NodeData_SpecDetail
    Implements INotifyPropertyChanged

    Private _number As String
    Private _title As String
    Private _lineTwoText As String
    ''' <summary>
    ''' Detail notes start hidden; Collapsed also takes no layout space, unlike Hidden.
    ''' </summary>
    Private _detailNoteViz As Visibility = Visibility.Collapsed
    ''' <summary>
    ''' Defaults to 1; the meaning of each style number is decided by whatever reads NodeStyle.
    ''' </summary>
    Private _nodeStyle As Integer = 1
    ''' <summary>
    ''' Typed as Object so any source record can be attached; readers must cast it back to the type
    ''' that was stored.
    ''' </summary>
    Private _mkRawNodeData As Object = Nothing
    Private _isSoftDeleted As Boolean = False
    Private _pNodeNumber As String
    Private _isExpanded As Boolean = False
    Private _cl_kn_NextGenDoc As cl_kn_NextGenDoc

    Public Property cl_kn_NextGenDoc As cl_kn_NextGenDoc
        Get
            Return _cl_kn_NextGenDoc
        End Get
        Set(value As cl_kn_NextGenDoc)
            _cl_kn_NextGenDoc = value
        End Set
    End Property

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Setting this raises IsExpanded, which lets a view bound to it open or close the node from
    ''' code.
    ''' </summary>
    Public Property IsExpanded As Boolean
        Get
            Return _isExpanded
        End Get
        Set(value As Boolean)
            _isExpanded = value
            RaisedOnPropertyChanged("IsExpanded")
        End Set
    End Property


    Public Property pNodeNumber As String
        Get
            Return _pNodeNumber
        End Get
        Set(value As String)
            _pNodeNumber = value
            RaisedOnPropertyChanged("pNodeNumber")
        End Set
    End Property

    Public Property IsSoftDeleted As Boolean
        Get
            Return _isSoftDeleted
        End Get
        Set(value As Boolean)
            _isSoftDeleted = value
            RaisedOnPropertyChanged("IsSoftDeleted")
        End Set
    End Property

    Private _subNodes As ObjectModel.ObservableCollection(Of NodeData_SpecDetail)
    ''' <summary>
    ''' Nodes start marked up to date, so a node only shows as stale once something sets this to
    ''' False.
    ''' </summary>
    Private _upToDate As Boolean = True

    Public Property SubNodes As ObjectModel.ObservableCollection(Of NodeData_SpecDetail)
        Get
            Return _subNodes
        End Get
        Set(value As ObjectModel.ObservableCollection(Of NodeData_SpecDetail))
            _subNodes = value
            RaisedOnPropertyChanged("SubNodes")
        End Set
    End Property

    Public Property MkRawNodeData As Object
        Get
            Return _mkRawNodeData
        End Get
        Set(value As Object)
            _mkRawNodeData = value
        End Set
    End Property

    Public Property Number() As String
        Get
            Return _number
        End Get
        Set(ByVal value As String)
            _number = value
            RaisedOnPropertyChanged("Number")
        End Set
    End Property

    Public Property NodeStyle() As Integer
        Get
            Return _nodeStyle
        End Get
        Set(ByVal value As Integer)
            _nodeStyle = value
            RaisedOnPropertyChanged("NodeStyle")
        End Set
    End Property

    Public Property UpToDate() As Boolean
        Get
            Return _upToDate
        End Get
        Set(ByVal value As Boolean)
            _upToDate = value
            RaisedOnPropertyChanged("UpToDate")
        End Set
    End Property


    Public Property DetailNoteViz() As Visibility
        Get
            Return _detailNoteViz
        End Get
        Set(ByVal value As Visibility)
            _detailNoteViz = value
            RaisedOnPropertyChanged("DetailNoteViz")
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

    Public Property LineTwoText() As String
        Get
            Return _lineTwoText
        End Get
        Set(ByVal value As String)
            _lineTwoText = value
            RaisedOnPropertyChanged("LineTwoText")
        End Set
    End Property

    ''' <summary>
    ''' Public, so outside code can raise a change for a property whose value it altered indirectly;
    ''' the name must match exactly, for example pNodeNumber with a lowercase p.
    ''' </summary>
    Public Sub RaisedOnPropertyChanged(_PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(_PropertyName))
    End Sub


End Class
