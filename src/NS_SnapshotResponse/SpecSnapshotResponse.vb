' Response envelope for a snapshot request, with a status code, message and version, plus a Data
' payload giving the snapshot ID, version ID and link.
Namespace NS_SnapshotResponse
Public Class Data
    Public Property specVersionID As Integer
    Public Property specSnapshotID As String
    Public Property linkURL As String
End Class

Public Class SpecSnapshotResponse
    Public Property state As Integer
    Public Property message As Message
    Public Property version As String
    Public Property data As Data
End Class
End Namespace
