''' <summary>
''' One callout image entry; MKCalloutConverter reads its ImageName.
''' </summary>
Public Class mk_callout_data
    Public Property ImageName As String
End Class
