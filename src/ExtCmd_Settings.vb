' Revit command that opens the Settings form as a modal dialog, and shows any exception with its
' stack trace before reporting failure to Revit.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.Attributes

<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class ExtCmd_Settings
    Implements IExternalCommand

    Public Function Execute(
           ByVal commandData As ExternalCommandData,
           ByRef message As String,
           ByVal elements As ElementSet
       ) As Result Implements IExternalCommand.Execute

        Try
            Dim mainForm As New Settings

            ' ShowDialog blocks until the form closes, so Succeeded is returned only after the
            ' user dismisses it.
            mainForm.ShowDialog()

            Return Result.Succeeded
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            Return Result.Failed
        End Try


    End Function
End Class
