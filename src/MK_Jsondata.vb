' Plain data classes shaped to match the server's JSON and local state. Account is the login
' request, and Account_Ret is the reply, carrying a state code, Message/Display texts and the
' session key. Cl_SelectedProject is the saved project whose ProjectGUID selects the spec and
' names its cache file.
#Region "Login Credentials Classes"
Public Class Account
    Public Property grant_type As String
    Public Property username As String
    Public Property password As String
    Public Property userStatCADDesc As String
    Public Property userStatOS As String
End Class

Public Class Message
    Public Property title As String
    Public Property desc As String
    Public Property display As Display
End Class

Public Class Display
    Public Property title As String
    Public Property content As String
End Class

Public Class Data
    Public Property sessionkey As String
End Class

Public Class Account_Ret
    Public Property state As Integer
    Public Property message As Message
    Public Property version As Object
    Public Property data As Data
End Class

#End Region

Public Class Cl_SelectedProject
    Public Property ProjectName As String
    Public Property ProjectGUID As String
    Public Property CompanyName As String
    Public Property CompanyGUID As String
End Class

''' <summary>
''' Uses public fields rather than properties; the keynote number and texts have no defaults.
''' </summary>
Public Class EditKeynoteData
    Public KeynoteNumber As String
    Public KeynoteText As String
    Public KeynoteText2 As String
    Public isCustomKN As Boolean
    ''' <summary>
    ''' Both flags start False, so a new instance describes an ordinary, non-add keynote edit unless
    ''' set otherwise.
    ''' </summary>
    Public isClaus As Boolean = False
    Public pKeynoteNumbers As List(Of String)
    Public isAddKeynote As Boolean = False
End Class

Public Class ExpandedNode
    Public Property Number As String
    Public Property Title As String
End Class
