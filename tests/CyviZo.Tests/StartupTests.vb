Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports CyviZo
Imports Xunit

''' <summary>What ExtApp.OnStartup sets up and the support assemblies its resolve handler loads.
''' Host.Start placed the address file and the old journals beforehand.</summary>
Public Class StartupTests
    Inherits HostedTest

    <Fact>
    Public Sub Startup_RegistersTheKeynoteServer_BothUpdaters_AndTheRibbonCommands()
        Assert.Equal(Result.Succeeded, Started)
        Assert.IsType(Of ExtKNServer)(ServerAtStart)
        Dim addIn As New AddInId(New Guid("7bd38365-5059-4eb0-9190-865649cec5a8"))
        Assert.True(UpdaterRegistry.IsUpdaterRegistered(New UpdaterId(addIn, New Guid("948bee13-f710-44e4-8f9f-4a15021b46c5"))))
        Assert.True(UpdaterRegistry.IsUpdaterRegistered(New UpdaterId(addIn, New Guid("24b3eaa1-b364-4051-bd40-37ab8f0ef599"))))
        Dim classes = UiApp.GetRibbonPanels("CyviZo").SelectMany(Function(p) p.GetItems()).OfType(Of PushButton)().Select(Function(b) b.ClassName)
        Assert.Equal({GetType(ExtCmd_Show).FullName, GetType(ExtCmd_Settings).FullName}, classes)
    End Sub

    ''' <summary>The second start, without the file, is Revit starting again.</summary>
    <Fact>
    Public Sub APIServerFile_BecomesTheAddress_WithoutItTheAddressStays()
        Assert.Equal(ApiServerText, SharedCode.mkAPIAddress)
        File.Delete(ApiServerFile())
        SharedCode.mkAPIAddress = "http://kept"
        Assert.Equal(Result.Succeeded, New ExtApp().OnStartup(New UIControlledApplication(New Application("Again"))))
        Assert.Equal("http://kept", SharedCode.mkAPIAddress)
    End Sub

    <Fact>
    Public Sub Startup_WritesTheJournalHeader_DeletesJournalsOlderThanSevenDays()
        Assert.StartsWith("Starting Revit " & App.VersionNumber & Environment.NewLine & "=====", File.ReadAllText(SharedCode.journalFile))
        Assert.False(File.Exists(OldJournal(8)))
        Assert.True(File.Exists(OldJournal(7)))
    End Sub

    ''' <summary>A support assembly is loaded by its simple name whatever version is asked for.</summary>
    <Fact>
    Public Sub SupportAssembly_IsLoadedBySimpleName_AnyVersion()
        Dim cwd = Environment.CurrentDirectory
        ' Off Windows the handler's support path is a file name in the current directory.
        Environment.CurrentDirectory = Home
        Try
            Dim dll = Path.GetFullPath("C:\Program Files\Dortedex\MasterkeyVer3\2025\Support\CyviZoSupport.dll")
            Dim built As New PersistedAssemblyBuilder(New AssemblyName("CyviZoSupport, Version=1.0.0.0"), GetType(Object).Assembly)
            built.DefineDynamicModule("CyviZoSupport").DefineType("Marker", TypeAttributes.Public).CreateType()
            built.Save(dll)

            Dim loaded = Assembly.Load(New AssemblyName("CyviZoSupport, Version=9.9.0.0"))
            Assert.Equal(dll, loaded.Location)
        Finally
            Environment.CurrentDirectory = cwd
        End Try
    End Sub
End Class
