''' <summary>
''' Login details; sessionKey starts as an empty string, not Nothing.
''' </summary>
Public Class UsersLoginInfo

    Public Property username As String
    Public Property password As String
    Public Property sessionKey As String = ""
End Class
