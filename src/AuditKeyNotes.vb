' Holds one keynote as a node in a tree for data binding. Each setter stores the new value in its
' private field and then raises PropertyChanged with the property's name, so a bound view reads
' the updated value. The event is raised even when the value has not changed. Child entries live
' in SubKeyNotes, a collection of the same type, so nesting can go to any depth.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Public Class AuditKeyNotes
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub RaisedOnPropertyChanged(_PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(_PropertyName))
    End Sub

    Private _KeyNoteNo As String
    Public Property KeyNoteNo As String
        Get
            Return _KeyNoteNo
        End Get
        Set(value As String)
            _KeyNoteNo = value
            RaisedOnPropertyChanged("KeyNoteNo")
        End Set
    End Property

    Private _KeyNoteText As String
    Public Property KeyNoteText As String
        Get
            Return _KeyNoteText
        End Get
        Set(value As String)
            _KeyNoteText = value
            RaisedOnPropertyChanged("KeyNoteText")
        End Set
    End Property

    Private _KeyNoteParent As String
    Public Property KeyNoteParent As String
        Get
            Return _KeyNoteParent
        End Get
        Set(value As String)
            _KeyNoteParent = value
            RaisedOnPropertyChanged("KeyNoteParent")
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing, so a collection must be assigned before children are added. Adding or
    ''' removing items raises the collection's own CollectionChanged; PropertyChanged for
    ''' SubKeyNotes fires only when the whole collection is replaced.
    ''' </summary>
    Private _SubKeyNotes As ObjectModel.ObservableCollection(Of AuditKeyNotes)
    Public Property SubKeyNotes As ObjectModel.ObservableCollection(Of AuditKeyNotes)
        Get
            Return _SubKeyNotes
        End Get
        Set(value As ObjectModel.ObservableCollection(Of AuditKeyNotes))
            _SubKeyNotes = value
            RaisedOnPropertyChanged("SubKeyNotes")
        End Set
    End Property

End Class
