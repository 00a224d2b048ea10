''' <summary>
''' Declares an empty public class that has no members.
''' </summary>
Public Class Class1

End Class
