' Dialog that lists the keynote display exception rules from the shared credentials, one per line.
' Each rule is labelled by its preceding-character code. A second button awaits a regeneration of
' the company spec source and then rebuilds the list the same way.
Imports System.Windows

Public Class frm_Exceptions
    Private Sub frm_Exceptions_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Dim excep = SharedVM.Mk_Credentials.KeynoteDisplayExceptions
        Dim exp As String = ""
        For Each excp In excep
            ' Code "1" is shown as space and "2" as number; any other code, including empty, falls
            ' to char, so code "2" with text "x" gives "number + x".
            If excp.precedingChar = "1" Then
                exp = exp & "space" & " + " & excp.exceptionText & vbCrLf
            ElseIf excp.precedingChar = "2" Then
                exp = exp & "number" & " + " & excp.exceptionText & vbCrLf
            Else
                exp = exp & "char" & " + " & excp.exceptionText & vbCrLf
            End If

        Next
        txtRuleExceptions.Text = exp
    End Sub
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Async Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        ' The list is read only after the awaited call completes, and the box is cleared first so
        ' old rules are not left showing.
        Await SharedVM.GenerateCompanySpecSource(False)
        txtRuleExceptions.Text = ""
        Dim excep = SharedVM.Mk_Credentials.KeynoteDisplayExceptions
        Dim exp As String = ""
        For Each excp In excep
            If excp.precedingChar = "1" Then
                exp = exp & "space" & " + " & excp.exceptionText & vbCrLf
            ElseIf excp.precedingChar = "2" Then
                exp = exp & "number" & " + " & excp.exceptionText & vbCrLf
            Else
                exp = exp & "char" & " + " & excp.exceptionText & vbCrLf
            End If

        Next
        txtRuleExceptions.Text =   exp

    End Sub
End Class
