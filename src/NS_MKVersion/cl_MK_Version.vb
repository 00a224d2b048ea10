' Property-only classes that together describe a version check result: MK_Version holds a state
' number, version text, a Message with its own Display, and a Data block of heading, text and link
' fields.
Namespace NS_MKVersion
Public Class Display
    Public Property title As String
    Public Property content As String
End Class

Public Class Message
    Public Property title As String
    Public Property desc As String
    Public Property display As Display
End Class

Public Class Data
    Public Property mkVersionMessageHeading As String
    Public Property mkVersionMessage As String
    Public Property mkVersionMessageLink As String
    Public Property mkVersionMessageLinkText As String
End Class

Public Class MK_Version
    Public Property state As Integer
    Public Property message As Message
    Public Property version As String
    Public Property data As Data
End Class

End Namespace
