' Plain holders for keynote values. Each class keeps its values in private fields behind get/set
' properties, with no validation, defaults or change notification. Post_KeynoteProject carries a
' spec GUID and a keynote GUID plus the custom ID and both texts. The Put classes carry narrower
' sets: Put_KeynoteClause has only the second text, Put_KeynoteClauseSub adds the first text and a
' delete flag, and Put_KeynoteProject adds the custom ID as well. Every class includes versionKey.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Public Class Post_KeynoteProject
    Private _specGUID As String
    Public Property specGUID As String
        Get
            Return _specGUID
        End Get
        Set(value As String)
            _specGUID = value
        End Set
    End Property

    Private _keynoteGUID As String
    Public Property keynoteGUID As String
        Get
            Return _keynoteGUID
        End Get
        Set(value As String)
            _keynoteGUID = value
        End Set
    End Property

    Private _keynoteID_Custom As String
    Public Property keynoteID_Custom As String
        Get
            Return _keynoteID_Custom
        End Get
        Set(value As String)
            _keynoteID_Custom = value
        End Set
    End Property

    Private _keynoteText As String
    Public Property keynoteText As String
        Get
            Return _keynoteText
        End Get
        Set(value As String)
            _keynoteText = value
        End Set
    End Property

    Private _keynoteText2 As String
    Public Property keynoteText2 As String
        Get
            Return _keynoteText2
        End Get
        Set(value As String)
            _keynoteText2 = value
        End Set
    End Property


    ''' <summary>
    ''' Only stored and returned. Nothing here generates, checks or compares the key, so its value
    ''' is entirely the caller's responsibility.
    ''' </summary>
    Private _versionKey As String
    Public Property versionKey As String
        Get
            Return _versionKey
        End Get
        Set(value As String)
            _versionKey = value
        End Set
    End Property

End Class

''' <summary>
''' Carries only the second text and the version key. Any other keynote value has to travel in a
''' different type.
''' </summary>
Public Class Put_KeynoteClause
    Private _keynoteText2 As String
    Public Property keynoteText2 As String
        Get
            Return _keynoteText2
        End Get
        Set(value As String)
            _keynoteText2 = value
        End Set
    End Property

    Private _versionKey As String
    Public Property versionKey As String
        Get
            Return _versionKey
        End Get
        Set(value As String)
            _versionKey = value
        End Set
    End Property

End Class

Public Class Put_KeynoteClauseSub
    Private _keynoteText As String
    Public Property keynoteText As String
        Get
            Return _keynoteText
        End Get
        Set(value As String)
            _keynoteText = value
        End Set
    End Property

    Private _keynoteText2 As String
    Public Property keynoteText2 As String
        Get
            Return _keynoteText2
        End Get
        Set(value As String)
            _keynoteText2 = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False, so a new instance is not marked for deletion unless a caller sets it.
    ''' </summary>
    Private _isDelete As Boolean
    Public Property isDelete As Boolean
        Get
            Return _isDelete
        End Get
        Set(value As Boolean)
            _isDelete = value
        End Set
    End Property

    Private _versionKey As String
    Public Property versionKey As String
        Get
            Return _versionKey
        End Get
        Set(value As String)
            _versionKey = value
        End Set
    End Property

End Class
''' <summary>
''' Has the same members as Put_KeynoteClauseSub plus keynoteID_Custom. Every string starts as
''' Nothing and isDelete starts False until assigned.
''' </summary>
Public Class Put_KeynoteProject
    Private _keynoteID_Custom As String
    Public Property keynoteID_Custom As String
        Get
            Return _keynoteID_Custom
        End Get
        Set(value As String)
            _keynoteID_Custom = value
        End Set
    End Property

    Private _keynoteText As String
    Public Property keynoteText As String
        Get
            Return _keynoteText
        End Get
        Set(value As String)
            _keynoteText = value
        End Set
    End Property

    Private _keynoteText2 As String
    Public Property keynoteText2 As String
        Get
            Return _keynoteText2
        End Get
        Set(value As String)
            _keynoteText2 = value
        End Set
    End Property

    Private _isDelete As Boolean
    Public Property isDelete As Boolean
        Get
            Return _isDelete
        End Get
        Set(value As Boolean)
            _isDelete = value
        End Set
    End Property

    Private _versionKey As String
    Public Property versionKey As String
        Get
            Return _versionKey
        End Get
        Set(value As String)
            _versionKey = value
        End Set
    End Property

End Class
