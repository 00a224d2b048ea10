' Pairs an exception text with a preceding-character string, and has no behavior.
Namespace NS_SpecSummary
Public Class KeynoteDisplayException
    Public Property precedingChar As String
    Public Property exceptionText As String
End Class
End Namespace
