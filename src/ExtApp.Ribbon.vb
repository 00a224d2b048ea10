Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Autodesk.Revit.UI

Partial Public Class ExtApp

    Private Const RibbonTabName As String = "CyviZo"

    ''' <summary>
    ''' Adds the CyviZo tab with one panel holding the palette (show/hide) and Settings buttons.
    ''' A ribbon failure is only logged, and a failure to load the images leaves the buttons
    ''' without images; neither stops start-up.
    ''' </summary>
    Private Sub setupRibbon(uiApp As UIControlledApplication)
        Try
            Try
                uiApp.CreateRibbonTab(RibbonTabName)
            Catch ex As Exception
                ' The tab already exists.
            End Try
            Dim panel As RibbonPanel = uiApp.CreateRibbonPanel(RibbonTabName, "Keynotes")
            Dim asmPath As String = Assembly.GetExecutingAssembly().Location

            Dim showData As New PushButtonData("CyviZo_Show", "Palette", asmPath, "CyviZo.ExtCmd_Show")
            showData.ToolTip = "Shows or hides the keynote palette."
            Dim settingsData As New PushButtonData("CyviZo_Settings", "Settings", asmPath, "CyviZo.ExtCmd_Settings")
            settingsData.ToolTip = "Sign in and keynote settings."

            Dim showButton As PushButton = TryCast(panel.AddItem(showData), PushButton)
            Dim settingsButton As PushButton = TryCast(panel.AddItem(settingsData), PushButton)

            Try
                setRibbonImages(showButton, settingsButton)
            Catch ex As Exception
                SharedCode.Logger("Ribbon images not loaded: " & ex.Message)
            End Try
        Catch ex As Exception
            SharedCode.Logger("Ribbon not set up: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Holds every WPF-typed expression of the ribbon, so setupRibbon itself loads no WPF type.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub setRibbonImages(ParamArray buttons As PushButton())
        For Each button As PushButton In buttons
            If button Is Nothing Then Continue For
            button.LargeImage = BmpImageSource("CyviZo.Resources.Blank32.png")
            button.Image = BmpImageSource("CyviZo.Resources.Blank16.png")
        Next
    End Sub
End Class
