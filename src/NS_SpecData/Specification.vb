' Models a specification payload inside a status envelope. SpecDataRoot wraps Data, which names
' the user and carries SpecData. SpecData holds one Specification and a separate Keynotes_Custom
' array. Text is reached by walking workSections, then clauses, then keynotes. The classes hold
' only properties, and unset arrays stay Nothing.
Namespace NS_SpecData
Public Class Claus
    Public Property clauseGUID As String
    Public Property clauseNumber As String
    ''' <summary>
    ''' This flag is a String, unlike the Boolean flags on Keynotes, so callers must interpret its
    ''' text themselves.
    ''' </summary>
    Public Property isSoftDeleted As String
    Public Property clauseTitle As String
    Public Property keynoteText2 As String
    Public Property keynotes As Keynotes()
End Class

Public Class Keynotes
    Public Property keynoteGUID As String
    Public Property keynoteID_Dortedex As String
    Public Property keynoteText As String
    Public Property keynoteText2 As String
    Public Property dateLastUpdated As Date
    Public Property peopleGUID_UpdatedBy As String
    Public Property isDeleted As Boolean
    Public Property isActive As Boolean
    Public Property isDortedexGenerated As Boolean
End Class

Public Class WorkSection
    Public Property workSectionGUID As String
    Public Property workSectionCBINumber As String
    Public Property workSectionSuffix As String
    Public Property workSectionTitle As String
    Public Property clauses As Claus()
End Class

Public Class Specification
    Public Property specGUID As String
    Public Property projectName As String
    Public Property projectRef As String
    Public Property specificationName As String
    ''' <summary>
    ''' This is a specification-level flag, while both Claus and Keynotes carry a keynoteText2
    ''' beside their primary text.
    ''' </summary>
    Public Property isUseKeynoteText2 As Boolean
    Public Property dateUpdated As Date
    Public Property userHistory As UserHistory()
    Public Property workSections As WorkSection()
End Class

Public Class SpecData
    Public Property specification As Specification
    ''' <summary>
    ''' Custom keynotes sit beside the specification rather than under any clause. They mirror the
    ''' Keynotes fields with a _Custom suffix but have no isDortedexGenerated.
    ''' </summary>
    Public Property keynotes_Custom As Keynotes_Custom()
End Class


Public Class Keynotes_Custom
    Public Property keynoteGUID_Custom As String
    Public Property keynoteID_Custom As String
    Public Property keynoteText_Custom As String
    Public Property keynoteText2_Custom As String
    Public Property dateLastUpdated_Custom As Date
    Public Property peopleGUID_UpdatedBy_Custom As String
    Public Property isDeleted_Custom As Boolean
    Public Property isActive_Custom As Boolean
End Class

Public Class Data
    Public Property peopleGUID_User As String
    Public Property peopleName_User As String
    Public Property specData As SpecData
End Class

Public Class SpecDataRoot
    Public Property state As Integer
    Public Property message As Message
    Public Property version As String
    Public Property data As Data
End Class
End Namespace
