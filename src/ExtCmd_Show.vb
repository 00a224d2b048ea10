' Revit command that toggles a dockable pane: it hides the pane when it is shown and shows it
' otherwise.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.Attributes

<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class ExtCmd_Show
    Implements IExternalCommand

    Public Function Execute(
           ByVal commandData As ExternalCommandData,
           ByRef message As String,
           ByVal elements As ElementSet
       ) As Result Implements IExternalCommand.Execute


        Try
            ' This id must equal the one the pane was registered under. Any lookup or toggle error
            ' is only shown in a message box, and the command still returns Succeeded.
            Dim pane As DockablePane = commandData.Application.GetDockablePane(New DockablePaneId(New Guid("747d174f-331d-4474-aec9-a21e1be1818a")))

            If pane.IsShown Then
                pane.Hide()
            Else
                pane.Show()
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return Result.Succeeded


    End Function
End Class
