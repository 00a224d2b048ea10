' Status envelope whose payload pairs a specification GUID with only its last-updated date.
Namespace NS_SpecLastUpdated
Public Class Data
    Public Property specGUID As String
    Public Property dateUpdated As Date
End Class

Public Class SpecLastUpdated
    Public Property state As Integer
    Public Property message As Message
    Public Property version As String
    Public Property data As Data
End Class
End Namespace
