' Holds the login, session and message values plus keynote display settings in one object that
' raises PropertyChanged, so a view bound to it refreshes when any of the first five properties is
' set. Each notifying setter stores the new value first and then calls RaisedOnPropertyChanged
' with the property's own name, so a handler that reads the property back sees the new value.
Imports System.ComponentModel

Public Class MK_Credentials
    Implements ComponentModel.INotifyPropertyChanged

    Private _UserEmail As String = ""
    Private _UserPassword As String = ""
    ''' <summary>
    ''' Starts as Nothing rather than an empty string, unlike the other text fields, so callers must
    ''' check for Nothing before using it.
    ''' </summary>
    Private _SessionToken As String
    Private _VersionKey As String = "YOUR_VERSION_KEY"
    Private _Message As String = ""
    Private _KeynoteDisplayExceptions As NS_SpecSummary.KeynoteDisplayException()
    Private _KeynoteDisplayPrefID As String

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property UserEmail() As String
        Get
            Return _UserEmail
        End Get
        Set(ByVal value As String)
            _UserEmail = value
            RaisedOnPropertyChanged("UserEmail")
        End Set
    End Property

    Public Property UserPassword() As String
        Get
            Return _UserPassword
        End Get
        Set(ByVal value As String)
            _UserPassword = value
            RaisedOnPropertyChanged("UserPassword")
        End Set
    End Property

    Public Property SessionToken() As String
        Get
            Return _SessionToken
        End Get
        Set(ByVal value As String)
            _SessionToken = value
            RaisedOnPropertyChanged("SessionToken")
        End Set
    End Property

    Public Property VersionKey() As String
        Get
            Return _VersionKey
        End Get
        Set(value As String)
            _VersionKey = value
            RaisedOnPropertyChanged("VersionKey")
        End Set
    End Property

    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
            RaisedOnPropertyChanged("Message")
        End Set
    End Property

    ''' <summary>
    ''' This setter and the KeynoteDisplayPrefID setter raise no notification, so a binding on
    ''' either keeps showing its old value after a change.
    ''' </summary>
    Public Property KeynoteDisplayExceptions As NS_SpecSummary.KeynoteDisplayException()
        Get
            Return _KeynoteDisplayExceptions
        End Get
        Set(ByVal value As NS_SpecSummary.KeynoteDisplayException())
            _KeynoteDisplayExceptions = value
        End Set
    End Property
    Public Property KeynoteDisplayPrefID As String
        Get
            Return _KeynoteDisplayPrefID
        End Get
        Set(value As String)
            _KeynoteDisplayPrefID = value
        End Set
    End Property

    ''' <summary>
    ''' The name passed must match a property name exactly, including case, or bound views ignore
    ''' the event; it fires even when the new value equals the old one.
    ''' </summary>
    Public Sub RaisedOnPropertyChanged(_PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(_PropertyName))
    End Sub
End Class
