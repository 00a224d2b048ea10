''' <summary>
''' Holds clause and keynote identifiers, two keynote texts and a version key.
''' </summary>
Public Class Post_KeynoteClauseSub
    Public Property clauseGUID As String
    Public Property keynoteGUID As String
    Public Property keynoteText As String
    Public Property keynoteText2 As String
    Public Property versionKey As String
End Class
