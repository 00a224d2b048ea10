' Plain classes shaped to a JSON reply. SpecSummary carries a numeric state, a message, a version
' and a Data payload. Data holds the user's GUID, name and email, keynote display preferences and
' exceptions, and an array of SpecData entries. Each SpecData entry describes one specification:
' its project, practice, status, type and creation and update dates.
Namespace NS_SpecSummary


    Public Class SpecSummary

        Public Property state As Integer
        Public Property message As Message
        Public Property version As String
        Public Property data As Data
    End Class

    Public Class Data
        Public Property peopleGUID_User As String
        Public Property peopleName_User As String
        Public Property peopleEmail As String
        Public Property keynoteDisplayPrefID As Integer
        Public Property keynoteDisplayExceptions As KeynoteDisplayException()
        Public Property specData As SpecData()
    End Class

    Public Class SpecData
        Public Property specGUID As String
        Public Property projectName As String
        Public Property projectRef As String
        Public Property specificationName As String
        ''' <summary>
        ''' Flag read by name only; nothing in these classes acts on it.
        ''' </summary>
        Public Property isUseKeynoteText2 As Boolean
        Public Property specStatus As String
        Public Property dateCreated As Date
        Public Property dateUpdated As Date
        Public Property msSubSpecVersionID As String
        Public Property practiceGUID As String
        Public Property practiceName As String
        Public Property spectype As String

    End Class


End Namespace
