' Defines data holders for keynotes and for the Revit elements that carry them, with little logic
' beyond storing values. Post_KeynoteClauseSub_Ret nests a state, a Message, a version and a Data,
' and Data pairs a specification with an array of KeynotesCustom. The element classes keep keynote
' numbers, texts and GUIDs next to a Revit ElementId, and cl_kn_NextGenDoc adds added, modified
' and deleted flags. RMC_MenuItems and Audit_UnassignedElements raise PropertyChanged from their
' setters so bound views refresh. No type here calls another, so callers fill and read them
' directly.
Imports System.ComponentModel
Imports Autodesk.Revit.DB

Namespace NS_Post_KeynoteClauseSub_Ret
    ''' <summary>
    ''' All members are auto-properties with language defaults: strings start as Nothing, the date
    ''' starts as Date.MinValue, and both flags start False. A new instance is therefore neither
    ''' active nor deleted until a caller sets one of them. The two flags are independent, and
    ''' nothing here stops both from being True.
    ''' </summary>
    Public Class KeynotesCustom
        Public Property keynoteGUID_Custom As String
        Public Property keynoteID_Custom As String
        Public Property keynoteText_Custom As String
        Public Property keynoteText2_Custom As String
        Public Property dateLastUpdated_Custom As Date
        Public Property peopleGUID_UpdatedBy_Custom As String
        Public Property isDeleted_Custom As Boolean
        Public Property isActive_Custom As Boolean
    End Class

    ''' <summary>
    ''' keynotes_Custom is Nothing until it is assigned. Code that iterates it has to tell Nothing
    ''' apart from a zero-length array, because only the second can be looped over safely.
    ''' </summary>
    Public Class Data
        Public Property specification As NS_SpecData.Specification
        Public Property keynotes_Custom As KeynotesCustom()

    End Class

    ''' <summary>
    ''' state is a bare Integer and nothing here gives its values a meaning. The message and data
    ''' members stay Nothing until they are set, so a reader must check them before it walks into
    ''' them.
    ''' </summary>
    Public Class Post_KeynoteClauseSub_Ret
        Public Property state As Integer
        Public Property message As NS_SpecData.Message
        Public Property version As String
        Public Property data As Data
    End Class
End Namespace

''' <summary>
''' The constructor sets every string field except vFamilyName to "", so comparisons on those fields
''' need no null check. FamilyName still starts as Nothing, and ElementID starts as Nothing.
''' </summary>
Public Class cl_ExistingRevitElements
    Public Sub New()
        vElementName = ""
        ' Stays Nothing until a caller assigns a Revit ElementId, so any code that passes it to
        ' the Revit API must check it first.
        vElementID = Nothing
        vKeynoteNo = ""
        vKeynoteText = ""
        vKeynoteWSGUID = ""
        vKeynoteClauseGUID = ""
        vOwnerName = ""
        vCat = ""
    End Sub
    ''' <summary>
    ''' The properties of this class only store and return their fields and raise no change event. A
    ''' view bound to an instance will therefore not refresh on its own when a value changes.
    ''' </summary>
    Private vCat As String
    Public Property Cat() As String
        Get
            Return vCat
        End Get
        Set(ByVal value As String)
            vCat = value
        End Set
    End Property

    Private vElementName As String
    Public Property ElementName() As String
        Get
            Return vElementName
        End Get
        Set(ByVal value As String)
            vElementName = value
        End Set
    End Property
    Private vFamilyName As String
    Public Property FamilyName() As String
        Get
            Return vFamilyName
        End Get
        Set(ByVal value As String)
            vFamilyName = value
        End Set
    End Property
    Private vKeynoteNo As String
    Public Property KeynoteNo() As String
        Get
            Return vKeynoteNo
        End Get
        Set(ByVal value As String)
            vKeynoteNo = value
        End Set
    End Property

    Private vKeynoteText As String
    Public Property KeynoteText() As String
        Get
            Return vKeynoteText
        End Get
        Set(ByVal value As String)
            vKeynoteText = value
        End Set
    End Property

    Private vKeynoteWSGUID As String
    Public Property KeynoteWSGUID() As String
        Get
            Return vKeynoteWSGUID
        End Get
        Set(ByVal value As String)
            vKeynoteWSGUID = value
        End Set
    End Property

    Private vKeynoteClauseGUID As String
    Public Property KeynoteClauseGUID() As String
        Get
            Return vKeynoteClauseGUID
        End Get
        Set(ByVal value As String)
            vKeynoteClauseGUID = value
        End Set
    End Property

    Private vElementID As ElementId
    Public Property ElementID() As ElementId
        Get
            Return vElementID
        End Get
        Set(ByVal value As ElementId)
            vElementID = value
        End Set
    End Property

    Private vOwnerName As String
    Public Property OwnerName() As String
        Get
            Return vOwnerName
        End Get
        Set(ByVal value As String)
            vOwnerName = value
        End Set
    End Property

End Class

''' <summary>
''' Mirrors cl_ExistingRevitElements member for member, but it shares no base type or interface with
''' it. An instance of one type cannot be assigned to a variable of the other, so data is moved
''' between them one property at a time.
''' </summary>
Public Class cl_ExistingUnrelatedKNRevitElements
    Public Sub New()
        vElementName = ""
        vElementID = Nothing
        vKeynoteNo = ""
        vKeynoteText = ""
        vKeynoteWSGUID = ""
        vKeynoteClauseGUID = ""
        vOwnerName = ""
        vCat = ""
    End Sub
    ''' <summary>
    ''' The constructor does not initialise this field, so familyname reads as Nothing until it is
    ''' set, while the other strings start as "".
    ''' </summary>
    Private vFamilyname As String
    Public Property familyname() As String
        Get
            Return vFamilyname
        End Get
        Set(ByVal value As String)
            vFamilyname = value
        End Set
    End Property

    Private vElementName As String
    Public Property ElementName() As String
        Get
            Return vElementName
        End Get
        Set(ByVal value As String)
            vElementName = value
        End Set
    End Property

    Private vKeynoteNo As String
    Public Property KeynoteNo() As String
        Get
            Return vKeynoteNo
        End Get
        Set(ByVal value As String)
            vKeynoteNo = value
        End Set
    End Property

    Private vCat As String
    Public Property Cat() As String
        Get
            Return vCat
        End Get
        Set(ByVal value As String)
            vCat = value
        End Set
    End Property


    Private vKeynoteText As String
    Public Property KeynoteText() As String
        Get
            Return vKeynoteText
        End Get
        Set(ByVal value As String)
            vKeynoteText = value
        End Set
    End Property

    Private vKeynoteWSGUID As String
    Public Property KeynoteWSGUID() As String
        Get
            Return vKeynoteWSGUID
        End Get
        Set(ByVal value As String)
            vKeynoteWSGUID = value
        End Set
    End Property

    Private vKeynoteClauseGUID As String
    Public Property KeynoteClauseGUID() As String
        Get
            Return vKeynoteClauseGUID
        End Get
        Set(ByVal value As String)
            vKeynoteClauseGUID = value
        End Set
    End Property

    Private vElementID As ElementId
    Public Property ElementID() As ElementId
        Get
            Return vElementID
        End Get
        Set(ByVal value As ElementId)
            vElementID = value
        End Set
    End Property

    Private vOwnerName As String
    Public Property OwnerName() As String
        Get
            Return vOwnerName
        End Get
        Set(ByVal value As String)
            vOwnerName = value
        End Set
    End Property


End Class

''' <summary>
''' The constructor sets the strings to "", the flags to False and EleID to Nothing. vdateModified
''' and vPersonModified are not set, so they stay Nothing.
''' </summary>
Public Class cl_kn_NextGenDoc
    Public Sub New()
        vKeynoteNo = ""
        vKeynoteText = ""
        vKeynoteText2 = ""
        vKeynoteParant = ""
        vKeynoteGUID = ""
        vKeynoteType = ""
        vKeynoteStatus = ""
        vEleID = Nothing
        vKeynoteDeleted = False
        vKeynoteAdded = False
        vKeynoteModified = False
        vKeynoteURL = ""
    End Sub

    Private vKeynoteNo As String
    Private vKeynoteText As String
    Private vKeynoteText2 As String
    Private vKeynoteParant As String
    Private vKeynoteGUID As String
    Private vKeynoteType As String
    Private vKeynoteStatus As String
    ''' <summary>
    ''' KeynoteDeleted, KeynoteAdded and KeynoteModified are independent Booleans. Nothing here
    ''' keeps them mutually exclusive, so a caller that needs one state per keynote must enforce
    ''' that itself.
    ''' </summary>
    Private vKeynoteDeleted As Boolean
    Private vKeynoteAdded As Boolean
    Private vKeynoteModified As Boolean
    ''' <summary>
    ''' The date is kept as a String, so no parsing or validation happens here. Its format is
    ''' whatever the caller stores.
    ''' </summary>
    Private vdateModified As String
    Private vPersonModified As String
    Private vEleID As ElementId
    Private vKeynoteURL As String

    ''' <summary>
    ''' Returns the parent value rather than the number or the text. A list that shows items through
    ''' ToString displays KeynoteParant, and with the constructor default of "" an item shows as
    ''' blank until KeynoteParant is set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return vKeynoteParant
    End Function

    Public Property EleID() As ElementId
        Get
            Return vEleID
        End Get
        Set(ByVal value As ElementId)
            vEleID = value
        End Set
    End Property

    Public Property KeynoteModified() As Boolean
        Get
            Return vKeynoteModified
        End Get
        Set(ByVal value As Boolean)
            vKeynoteModified = value
        End Set
    End Property

    Public Property KeynoteAdded() As Boolean
        Get
            Return vKeynoteAdded
        End Get
        Set(ByVal value As Boolean)
            vKeynoteAdded = value
        End Set
    End Property

    Public Property KeynoteDeleted() As Boolean
        Get
            Return vKeynoteDeleted
        End Get
        Set(ByVal value As Boolean)
            vKeynoteDeleted = value
        End Set
    End Property

    ''' <summary>
    ''' Has no access modifier, and a VB property declared in a class defaults to Public, so it is
    ''' as reachable as the others.
    ''' </summary>
    Property PersonModified() As String
        Get
            Return vPersonModified
        End Get
        Set(ByVal value As String)
            vPersonModified = value
        End Set
    End Property

    Property dateModified() As String
        Get
            Return vdateModified
        End Get
        Set(ByVal value As String)
            vdateModified = value
        End Set
    End Property

    Public Property KeynoteType() As String
        Get
            Return vKeynoteType
        End Get
        Set(ByVal value As String)
            vKeynoteType = value
        End Set
    End Property

    Public Property KeynoteStatus() As String
        Get
            Return vKeynoteStatus
        End Get
        Set(ByVal value As String)
            vKeynoteStatus = value
        End Set
    End Property

    Public Property KeynoteNo() As String
        Get
            Return vKeynoteNo
        End Get
        Set(ByVal value As String)
            vKeynoteNo = value
        End Set
    End Property

    Public Property KeynoteText() As String
        Get
            Return vKeynoteText
        End Get
        Set(ByVal value As String)
            vKeynoteText = value
        End Set
    End Property

    Public Property KeynoteText2() As String
        Get
            Return vKeynoteText2
        End Get
        Set(ByVal value As String)
            vKeynoteText2 = value
        End Set
    End Property

    Public Property KeynoteParant() As String
        Get
            Return vKeynoteParant
        End Get
        Set(ByVal value As String)
            vKeynoteParant = value
        End Set
    End Property

    Public Property KeynoteGUID() As String
        Get
            Return vKeynoteGUID
        End Get
        Set(ByVal value As String)
            vKeynoteGUID = value
        End Set
    End Property

    Public Property KeynoteURL() As String
        Get
            Return vKeynoteURL
        End Get
        Set(ByVal value As String)
            vKeynoteURL = value
        End Set
    End Property


End Class

''' <summary>
''' All three flags start True, so a fresh instance enables edit, delete and reinstate. The backing
''' fields are Public, and writing them directly skips PropertyChanged. Only assignments through the
''' properties refresh bound controls.
''' </summary>
Public Class RMC_MenuItems
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public _edit As Boolean = True
    Public _delete As Boolean = True
    Public _reinstate As Boolean = True
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Raises PropertyChanged for whatever name it is given. Because it is Public, outside code can
    ''' use it to force a refresh after writing a field directly.
    ''' </summary>
    Public Sub RaisedOnPropertyChanged(_PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(_PropertyName))
    End Sub

    Public Property Edit() As Boolean
        Get
            Return _edit
        End Get
        Set(ByVal value As Boolean)
            _edit = value
            RaisedOnPropertyChanged("Edit")
        End Set
    End Property
    Public Property Delete() As Boolean
        Get
            Return _delete
        End Get
        Set(ByVal value As Boolean)
            _delete = value
            RaisedOnPropertyChanged("Delete")
        End Set
    End Property
    Public Property Reinstate() As Boolean
        Get
            Return _reinstate
        End Get
        Set(ByVal value As Boolean)
            _reinstate = value
            RaisedOnPropertyChanged("Reinstate")
        End Set
    End Property
End Class

''' <summary>
''' Plain carrier with no change notification or validation. DateLastUpdated reads as Date.MinValue
''' if it is never set, and the strings read as Nothing.
''' </summary>
Public Class SignalRMsg
    Private _SpecGUID As String

    Public Property SpecGUID() As String
        Get
            Return _SpecGUID
        End Get
        Set(ByVal value As String)
            _SpecGUID = value
        End Set
    End Property

    Private _Email_UpdatedBy As String
    Public Property Email_UpdatedBy() As String
        Get
            Return _Email_UpdatedBy
        End Get
        Set(ByVal value As String)
            _Email_UpdatedBy = value
        End Set
    End Property

    Private _Name_UpdatedBy As String

    Public Property Name_UpdatedBy() As String
        Get
            Return _Name_UpdatedBy
        End Get
        Set(ByVal value As String)
            _Name_UpdatedBy = value
        End Set
    End Property

    Private _DateLastUpdated As Date

    Public Property DateLastUpdated() As Date
        Get
            Return _DateLastUpdated
        End Get
        Set(ByVal value As Date)
            _DateLastUpdated = value
        End Set
    End Property
End Class

''' <summary>
''' Row model in which every setter raises PropertyChanged after storing its value. ElementID is a
''' String here rather than a Revit ElementId, so callers convert between the two themselves.
''' </summary>
Public Class Audit_UnassignedElements
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub RaisedOnPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Private _ElementID As String
    Public Property ElementID As String
        Get
            Return _ElementID
        End Get
        Set(value As String)
            _ElementID = value
            RaisedOnPropertyChanged("ElementID")
        End Set
    End Property

    Private _ElementName As String
    Public Property ElementName As String
        Get
            Return _ElementName
        End Get
        Set(value As String)
            _ElementName = value
            RaisedOnPropertyChanged("ElementName")
        End Set
    End Property

    Private _ExistingKeynote As String
    Public Property ExistingKeynote As String
        Get
            Return _ExistingKeynote
        End Get
        Set(value As String)
            _ExistingKeynote = value
            RaisedOnPropertyChanged("ExistingKeynote")
        End Set
    End Property

    Private _ElementCategory As String
    Public Property ElementCategory As String
        Get
            Return _ElementCategory
        End Get
        Set(value As String)
            _ElementCategory = value
            RaisedOnPropertyChanged("ElementCategory")
        End Set
    End Property

    ''' <summary>
    ''' The default "Leave Unassigned" is the value a row keeps until someone changes it. Code that
    ''' must tell untouched rows from assigned ones can compare against this exact text.
    ''' </summary>
    Private _NewAssignedKeynote As String = "Leave Unassigned"
    Public Property NewAssignedKeynote As String
        Get
            Return _NewAssignedKeynote
        End Get
        Set(value As String)
            _NewAssignedKeynote = value
            RaisedOnPropertyChanged("NewAssignedKeynote")
        End Set
    End Property

    ''' <summary>
    ''' Nothing here sets Modified when another property changes. Flipping it to True after an edit
    ''' is left to the caller.
    ''' </summary>
    Private _Modified As Boolean = False
    Public Property Modified As Boolean
        Get
            Return _Modified
        End Get
        Set(value As Boolean)
            _Modified = value
            RaisedOnPropertyChanged("Modified")
        End Set
    End Property

    Private _Owner As String
    Public Property Owner As String
        Get
            Return _Owner
        End Get
        Set(value As String)
            _Owner = value
            RaisedOnPropertyChanged("Owner")
        End Set
    End Property
End Class
