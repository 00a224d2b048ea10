' Simple holders: Message has a title, a description and an untyped display value, and UserHistory
' records a person, a key version and a last-used date.
Namespace NS_SpecData
    Public Class Message
        Public Property title As String
        Public Property desc As String
        Public Property display As Object
    End Class

    Public Class UserHistory
        Public Property peopleGUID As String
        Public Property peopleName As String
        Public Property masterKeyVersion As String
        Public Property dateLastUsed As Date
    End Class
End Namespace
