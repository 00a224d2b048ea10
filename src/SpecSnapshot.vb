''' <summary>
''' Describes a snapshot request for one specification: which parts to include, the access type and
''' recipients, the work-section choice, and naming.
''' </summary>
Public Class AccessString
    Public Property email As String
    Public Property isSend As Boolean
End Class
Public Class SpecSnapshot
    Public Property specGUID As String
    Public Property includeSpecification As Boolean
    Public Property includeContractAppendix As Boolean
    Public Property includeManfacturerAppendix As Boolean
    Public Property accessType As Integer
    ''' <summary>
    ''' Each entry pairs an email with its own isSend flag.
    ''' </summary>
    Public Property accessString As AccessString()
    Public Property snapshotPurpose As String
    Public Property includeAllWorkSections As Boolean
    Public Property selectedWorkSections As String
    Public Property snapshotName As String
    Public Property versionKey As String
End Class
