Imports System.Windows.Threading
Imports Autodesk.Revit.UI

''' <summary>
''' Does Revit's part on the stand-in, as Revit does after reading CyviZo.addin: starts the add-in,
''' opens a project, shows the registered palette in a window and goes idle so that external events run.
''' </summary>
Module Program

    <STAThread>
    Sub Main()
        Dim wpf As New System.Windows.Application()
        Dim app As New Autodesk.Revit.ApplicationServices.Application()
        Dim uiApp As New UIControlledApplication(app)
        If New CyviZo.ExtApp().OnStartup(uiApp) <> Result.Succeeded Then Return
        ' Registers the palette.
        app.RaiseApplicationInitialized()

        Dim path As String = "C:\Revit\Project1.rvt"
        app.RaiseDocumentOpening(path)
        Dim doc = app.OpenDocument("Project1", pathName:=path)
        app.RaiseDocumentOpened(doc)

        Dim pane As DockablePane = New UIApplication(app).GetDockablePane(New DockablePaneId(New Guid("747d174f-331d-4474-aec9-a21e1be1818a")))
        Dim timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(200)}
        AddHandler timer.Tick, Sub(s, e) uiApp.Idle()
        timer.Start()
        wpf.Run(New System.Windows.Window With {.Title = pane.Title, .Content = pane.FrameworkElement, .Width = 420, .Height = 820})
    End Sub

End Module
