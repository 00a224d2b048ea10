Imports System.Windows
Imports System.Windows.Input

Public Class Frm_SnapShotSucess
    ''' <summary>
    ''' The labels show snapshotID and SnapShotPDFPath as they are when the window is built.
    ''' Clicking a label passes that same value to RunProcess.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.lbl_snapshotURL.Content = snapshotID
        Me.lbl_pdfLocation.Content = SnapShotPDFPath


    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
    Private Sub lbl_pdfLocation_MouseDown(sender As Object, e As MouseButtonEventArgs)
        RunProcess(SnapShotPDFPath)
    End Sub

    Private Sub lbl_snapshotURL_MouseDown(sender As Object, e As MouseButtonEventArgs)
        RunProcess(snapshotID)
    End Sub
End Class
