' Property-only classes nesting a specification into work sections, each with clauses, each with
' keynotes; the arrays are the only links, so walking them goes top down with no parent
' references.
Namespace NS_Post_KeynoteClauseSub_Ret

''' <summary>
''' Shares its name with the Message class in NS_MKVersion, so code importing both namespaces must
''' qualify it; here display is a loose Object.
''' </summary>
Public Class Message
    Public Property title As String
    Public Property desc As String
    Public Property display As Object
End Class

Public Class Keynote
    Public Property keynoteGUID As String
    Public Property keynoteID_Dortedex As String
    Public Property keynoteText As String
    Public Property keynoteText2 As String
    Public Property dateLastUpdated As DateTime
    Public Property peopleGUID_UpdatedBy As String
    Public Property isDeleted As Boolean
    Public Property isActive As Boolean
    Public Property isDortedexGenerated As Boolean
End Class

Public Class Claus
    Public Property clauseGUID As String
    Public Property clauseNumber As String
    ''' <summary>
    ''' Typed as String while NodeData_SpecDetail.IsSoftDeleted is Boolean, so copying one into the
    ''' other needs a conversion.
    ''' </summary>
    Public Property isSoftDeleted As String
    Public Property clauseTitle As String
    Public Property keynoteText2 As Object
    Public Property keynotes As Keynote()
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
    Public Property dateUpdated As DateTime
    Public Property workSections As WorkSection()
End Class

End Namespace
