Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExternalService

''' <summary>
''' External resource server that fills Revit's keynote table from kn_NextGenDoc through
''' KeynotesDatabase. Registered with the ExternalResourceService in ExtApp.OnStartup.
''' </summary>
Public Class ExtKNServer
    Implements IExternalResourceServer

    ''' <summary>
    ''' The id that ExtEvent_ChangeSpec.changeResource browses.
    ''' </summary>
    Private Shared ReadOnly ServerId As New Guid("c0de18ec-d48b-4db5-9403-c3362db09fe9")

    ''' <summary>
    ''' The same fixed id is checked in IsResourceWellFormed, so changing it makes every reference
    ''' created under the old id count as malformed.
    ''' </summary>
    Public Function GetServerId() As Guid Implements IExternalServer.GetServerId
        Return ServerId
    End Function

    ''' <summary>
    ''' Attaches this server to Revit's built-in external resource service, the one ExtApp.OnStartup
    ''' registers it with.
    ''' </summary>
    Public Function GetServiceId() As ExternalServiceId Implements IExternalServer.GetServiceId
        Return ExternalServices.BuiltInExternalServices.ExternalResourceService
    End Function

    Public Function GetName() As String Implements IExternalServer.GetName
        Return "CyviZo Keynotes"
    End Function

    Public Function GetVendorId() As String Implements IExternalServer.GetVendorId
        Return "CYVIZO"
    End Function

    Public Function GetDescription() As String Implements IExternalServer.GetDescription
        Return "Keynote tables from the project specification"
    End Function

    ''' <summary>
    ''' SetupBrowserData and LoadResource both call this check, so any resource type other than a
    ''' keynote table is neither listed nor loaded.
    ''' </summary>
    Public Function SupportsExternalResourceType(resourceType As ExternalResourceType) As Boolean Implements IExternalResourceServer.SupportsExternalResourceType
        Return resourceType = ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable
    End Function

    ''' <summary>
    ''' Offers one resource, "&lt;project name&gt;.txt" of the active document with DBKey "1", at the
    ''' root folder only.
    ''' </summary>
    Public Sub SetupBrowserData(browserData As ExternalResourceBrowserData) Implements IExternalResourceServer.SetupBrowserData
        ' Requests for any folder other than the root return without adding anything, so the
        ' browser shows one flat level.
        If browserData.FolderPath <> "/" Then Return
        If Not SupportsExternalResourceType(browserData.GetMatchOptions().ResourceType) Then Return
        Dim project As Cl_SelectedProject = Nothing
        ' If reading the project data throws, for example when no document is active, project
        ' stays Nothing and nothing is offered.
        Try
            project = SharedCode.readPGUIDData(SharedCode.SharedUIApplication.ActiveUIDocument.Document)
        Catch ex As Exception
        End Try
        If project Is Nothing OrElse String.IsNullOrEmpty(project.ProjectName) Then Return
        ' Every offered resource carries the same DBKey "1", and AreSameResources compares only
        ' this value, so references with different display names still count as the same resource.
        Dim refMap As New Dictionary(Of String, String)
        refMap("DBKey") = "1"
        ' The resource is stamped with the current version, which GetResourceVersionStatus later
        ' compares against.
        browserData.AddResource(project.ProjectName & ".txt", KeynotesDatabase.CurrentVersion, refMap)
    End Sub

    Public Function IsResourceWellFormed(extRef As ExternalResourceReference) As Boolean Implements IExternalResourceServer.IsResourceWellFormed
        ' A reference is accepted only when it came from this server and has a DBKey entry,
        ' whatever that entry's value.
        If extRef Is Nothing OrElse extRef.ServerId <> ServerId Then Return False
        Return extRef.GetReferenceInformation().ContainsKey("DBKey")
    End Function

    Public Function AreSameResources(reference1 As IDictionary(Of String, String), reference2 As IDictionary(Of String, String)) As Boolean Implements IExternalResourceServer.AreSameResources
        Dim key1 As String = Nothing
        Dim key2 As String = Nothing
        ' TryGetValue leaves the key as Nothing when it is missing, and VB string equality treats
        ' Nothing as an empty string, so a missing DBKey matches an empty one.
        reference1.TryGetValue("DBKey", key1)
        reference2.TryGetValue("DBKey", key2)
        Return key1 = key2
    End Function

    ''' <summary>
    ''' The palette (MKPalette.SpecListAndDetailFilter.vb) recognises in-session paths that start with this name and "://".
    ''' </summary>
    Public Function GetShortName() As String Implements IExternalResourceServer.GetShortName
        Return "MasterKey ver 4"
    End Function

    Public Function GetIconPath() As String Implements IExternalResourceServer.GetIconPath
        Return ""
    End Function

    Public Function GetInformationLink() As String Implements IExternalResourceServer.GetInformationLink
        Return ""
    End Function

    Public Function GetInSessionPath(reference As ExternalResourceReference, originalDisplayPath As String) As String Implements IExternalResourceServer.GetInSessionPath
        Return GetShortName() & "://" & If(originalDisplayPath, "").TrimStart("/"c)
    End Function

    Public Function GetResourceVersionStatus(reference As ExternalResourceReference) As ResourceVersionStatus Implements IExternalResourceServer.GetResourceVersionStatus
        ' Any version other than the current one, older or newer, is reported as OutOfDate.
        If reference.Version = KeynotesDatabase.CurrentVersion Then Return ResourceVersionStatus.Current
        Return ResourceVersionStatus.OutOfDate
    End Function

    ''' <summary>
    ''' Fills the keynote table content from kn_NextGenDoc through KeynotesDatabase.LoadKeynoteEntries.
    ''' </summary>
    Public Sub LoadResource(loadRequestId As Guid, resourceType As ExternalResourceType, resourceReference As ExternalResourceReference, loadContext As ExternalResourceLoadContext, loadContent As ExternalResourceLoadContent) Implements IExternalResourceServer.LoadResource
        ' Failure is set first, so every early return below leaves the load marked as failed; only
        ' the full path reaches Success.
        loadContent.LoadStatus = ExternalResourceLoadStatus.Failure
        If Not SupportsExternalResourceType(resourceType) Then Return
        ' Only tree-entry content can be filled; any other content object fails the load.
        Dim entriesContent As KeyBasedTreeEntriesLoadContent = TryCast(loadContent, KeyBasedTreeEntriesLoadContent)
        If entriesContent Is Nothing Then Return
        Dim key As String = Nothing
        If Not resourceReference.GetReferenceInformation().TryGetValue("DBKey", key) Then Return
        ' Reset clears earlier entries before LoadKeynoteEntries adds new ones, and BuildEntries
        ' must follow the additions.
        entriesContent.Reset()
        KeynotesDatabase.LoadKeynoteEntries(key, entriesContent)
        entriesContent.BuildEntries()
        ' Stamping the current version makes GetResourceVersionStatus report Current until
        ' KeynotesDatabase.CurrentVersion changes.
        loadContent.Version = KeynotesDatabase.CurrentVersion
        loadContent.LoadStatus = ExternalResourceLoadStatus.Success
    End Sub

    Public Sub GetTypeSpecificServerOperations(extensions As ExternalResourceServerExtensions) Implements IExternalResourceServer.GetTypeSpecificServerOperations
    End Sub
End Class
