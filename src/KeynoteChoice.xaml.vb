Imports System.Windows

''' <summary>
''' Asks whether a dropped keynote uses its short text (the title) or its long text (the second
''' line) and sets SharedCode.ShortKeynote accordingly. Closing the window keeps the short keynote.
''' </summary>
Public Class KeynoteChoice

    Sub New(shortText As String, longText As String)
        InitializeComponent()
        txtShort.Text = "Short: " & shortText
        txtLong.Text = "Long: " & longText
        SharedCode.ShortKeynote = True
    End Sub

    Private Sub btnShort_Click(sender As Object, e As RoutedEventArgs)
        SharedCode.ShortKeynote = True
        Close()
    End Sub

    Private Sub btnLong_Click(sender As Object, e As RoutedEventArgs)
        SharedCode.ShortKeynote = False
        Close()
    End Sub
End Class
