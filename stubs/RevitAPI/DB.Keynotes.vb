' Stand-in for Revit (Autodesk.Revit.DB keynote table and external resources): only the members that
' CyviZo calls and that its keynote resource server implements. Loading asks the registered
' IExternalResourceServer to fill a KeyBasedTreeEntriesLoadContent, as Revit does.
Imports Autodesk.Revit.DB.ExternalService

Namespace Autodesk.Revit.DB

    Public Enum ExternalResourceLoadStatus
        Success = 0
        Failure = 1
        ResourceAlreadyCurrent = 2
        Uninitialized = 3
    End Enum

    Public Enum ResourceVersionStatus
        Current = 0
        OutOfDate = 1
    End Enum

    Public Enum ExternalDBApplicationResult
        Failed = -1
        Succeeded = 0
        Cancelled = 1
    End Enum

    Public Class ExternalResourceType
        Friend Sub New(guid As Guid)
            Me.Guid = guid
        End Sub
        Public ReadOnly Property Guid As Guid
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ExternalResourceType AndAlso CType(obj, ExternalResourceType).Guid = Guid
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Guid.GetHashCode()
        End Function
        Public Shared Operator =(a As ExternalResourceType, b As ExternalResourceType) As Boolean
            Return Object.Equals(a, b)
        End Operator
        Public Shared Operator <>(a As ExternalResourceType, b As ExternalResourceType) As Boolean
            Return Not Object.Equals(a, b)
        End Operator
    End Class

    Public NotInheritable Class ExternalResourceTypes
        Private Sub New()
        End Sub
        Public NotInheritable Class BuiltInExternalResourceTypes
            Private Sub New()
            End Sub
            Public Shared ReadOnly Property KeynoteTable As New ExternalResourceType(New Guid("8a7c3c8e-4f31-4e4b-9a0d-1b6c2f0e7d21"))
        End Class
    End Class

    Public Class ExternalResourceReference
        Private ReadOnly info As Dictionary(Of String, String)
        Private ReadOnly shortName As String

        Public Sub New(serverId As Guid, referenceInformation As IDictionary(Of String, String), version As String, inSessionPath As String)
            Me.New(serverId, referenceInformation, version, inSessionPath, Nothing)
        End Sub

        Friend Sub New(serverId As Guid, referenceInformation As IDictionary(Of String, String), version As String, inSessionPath As String, shortName As String)
            Me.ServerId = serverId
            info = If(referenceInformation Is Nothing, New Dictionary(Of String, String), New Dictionary(Of String, String)(referenceInformation))
            Me.Version = version
            Me.InSessionPath = inSessionPath
            Me.shortName = If(shortName, If(inSessionPath, "").Split({"/"c, "\"c}).Last())
        End Sub

        Public ReadOnly Property ServerId As Guid
        Public ReadOnly Property Version As String
        Public Property InSessionPath As String
            Get
                Return _inSessionPath
            End Get
            Friend Set(value As String)
                _inSessionPath = value
            End Set
        End Property
        Private _inSessionPath As String

        Public Function GetReferenceInformation() As IDictionary(Of String, String)
            Return New Dictionary(Of String, String)(info)
        End Function

        Public Function GetResourceShortDisplayName() As String
            Return shortName
        End Function

        Friend Function WithVersion(newVersion As String) As ExternalResourceReference
            Return New ExternalResourceReference(ServerId, info, newVersion, InSessionPath, shortName)
        End Function
    End Class

    Public Class ExternalResourceMatchOptions
        Public Sub New(resourceType As ExternalResourceType)
            Me.ResourceType = resourceType
        End Sub
        Public ReadOnly Property ResourceType As ExternalResourceType
    End Class

    ''' <summary>What a resource server offers in one folder.</summary>
    Public Class ExternalResourceBrowserData
        Private ReadOnly serverId As Guid
        Private ReadOnly matchOptions As ExternalResourceMatchOptions
        Private ReadOnly resources As New List(Of ExternalResourceReference)

        Public Sub New(document As Document, serverId As Guid, folderPath As String, matchOptions As ExternalResourceMatchOptions)
            Me.serverId = serverId
            Me.FolderPath = folderPath
            Me.matchOptions = matchOptions
        End Sub

        Public ReadOnly Property FolderPath As String

        Public Function GetMatchOptions() As ExternalResourceMatchOptions
            Return matchOptions
        End Function

        ''' <summary>The reference's in-session path comes from the server when it is registered.</summary>
        Public Sub AddResource(resourceName As String, resourceVersion As String, referenceInformation As IDictionary(Of String, String))
            Dim path = FolderPath.TrimEnd("/"c) & "/" & resourceName
            Dim ref As New ExternalResourceReference(serverId, referenceInformation, resourceVersion, path, resourceName)
            Dim server = TryCast(ExternalServiceRegistry.GetService(ExternalServices.BuiltInExternalServices.ExternalResourceService).GetServer(serverId), IExternalResourceServer)
            If server IsNot Nothing Then ref.InSessionPath = server.GetInSessionPath(ref, path)
            resources.Add(ref)
        End Sub

        Public Function GetResources() As IList(Of ExternalResourceReference)
            Return New List(Of ExternalResourceReference)(resources)
        End Function
    End Class

    Public Class ExternalResourceLoadContext
        Friend Sub New()
        End Sub
    End Class

    Public Class ExternalResourceServerExtensions
        Friend Sub New()
        End Sub
    End Class

    Public Class ExternalResourceLoadContent
        Friend Sub New()
        End Sub
        ''' <summary>Set by the server; anything but Failure counts as loaded.</summary>
        Public Property LoadStatus As ExternalResourceLoadStatus = ExternalResourceLoadStatus.Uninitialized
        ''' <summary>Set by the server: the loaded version, kept on the table's reference.</summary>
        Public Property Version As String
    End Class

    Public Class KeyBasedTreeEntriesLoadContent
        Inherits ExternalResourceLoadContent
        Friend ReadOnly Entries As New List(Of KeyBasedTreeEntry)
        Friend ReadOnly Problems As New List(Of FailureMessage)

        Friend Sub New()
        End Sub

        ''' <summary>False (and a failure message) when the key was already added.</summary>
        Public Function AddEntry(entry As KeyBasedTreeEntry) As Boolean
            If Entries.Any(Function(e) e.Key = entry.Key) Then
                Problems.Add(New FailureMessage("Duplicate key: " & entry.Key))
                Return False
            End If
            Entries.Add(entry)
            Return True
        End Function

        Public Sub Reset()
            Entries.Clear()
            Problems.Clear()
        End Sub

        Public Function BuildEntries() As Boolean
            ' Always True, and it builds or checks nothing; Load takes the added entries whether
            ' or not the server called this, while Revit's BuildEntries assembles the entry tree
            ' and reports whether that worked.
            Return True
        End Function
    End Class

    Public Class FailureMessage
        Private ReadOnly text As String
        Friend Sub New(text As String)
            Me.text = text
        End Sub
        Public Function GetDescriptionText() As String
            Return text
        End Function
    End Class

    Public Class KeyBasedTreeEntriesLoadResults
        Friend ReadOnly Messages As New List(Of FailureMessage)
        Public Function GetFailureMessages() As IList(Of FailureMessage)
            Return New List(Of FailureMessage)(Messages)
        End Function
    End Class

    Public Class KeyBasedTreeEntry
        Protected Sub New(key As String, parentKey As String)
            Me.Key = key
            Me.ParentKey = If(parentKey, "")
        End Sub
        Public ReadOnly Property Key As String
        ''' <summary>"" for a root entry.</summary>
        Public ReadOnly Property ParentKey As String
    End Class

    Public Class KeynoteEntry
        Inherits KeyBasedTreeEntry
        Public Sub New(key As String, keynoteText As String)
            Me.New(key, "", keynoteText)
        End Sub
        Public Sub New(key As String, parentKey As String, keynoteText As String)
            MyBase.New(key, parentKey)
            Me.KeynoteText = keynoteText
        End Sub
        Public ReadOnly Property KeynoteText As String
    End Class

    Public Class KeyBasedTreeEntries
        Implements IEnumerable(Of KeyBasedTreeEntry)
        Private ReadOnly items As List(Of KeyBasedTreeEntry)
        Friend Sub New(items As IEnumerable(Of KeyBasedTreeEntry))
            Me.items = items.ToList()
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of KeyBasedTreeEntry) Implements IEnumerable(Of KeyBasedTreeEntry).GetEnumerator
            Return items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class KeynoteEntries
        Inherits KeyBasedTreeEntries
        Friend Sub New(items As IEnumerable(Of KeyBasedTreeEntry))
            MyBase.New(items)
        End Sub
    End Class

    ''' <summary>A table filled from an external resource; starts empty with no resource.</summary>
    Public Class KeyBasedTreeEntryTable
        Inherits Element
        Private entries As New List(Of KeyBasedTreeEntry)
        Private reference As ExternalResourceReference

        Friend Sub New(name As String)
            MyBase.New(name)
        End Sub

        ''' <summary>The table's current source, or Nothing before the first load.</summary>
        Public Function GetExternalResourceReference(resourceType As ExternalResourceType) As ExternalResourceReference
            ' This ignores resourceType and returns the one reference the table keeps; in Revit
            ' the argument selects which of the element's external resource references is
            ' returned.
            Return reference
        End Function

        Public Function GetKeyBasedTreeEntries() As KeyBasedTreeEntries
            Return New KeynoteEntries(entries)
        End Function

        ''' <summary>Loads the current source again (open transaction needed).</summary>
        Public Function Reload(results As KeyBasedTreeEntriesLoadResults) As ExternalResourceLoadStatus
            If reference Is Nothing Then Throw New InvalidOperationException("The table has no external resource.")
            Return Load(reference, results)
        End Function

        ''' <summary>Loads from another source, which becomes the table's source (open transaction needed).</summary>
        Public Function LoadFrom(resourceReference As ExternalResourceReference, results As KeyBasedTreeEntriesLoadResults) As ExternalResourceLoadStatus
            If resourceReference Is Nothing Then Throw New ArgumentNullException(NameOf(resourceReference))
            Return Load(resourceReference, results)
        End Function

        Private Function Load(ref As ExternalResourceReference, results As KeyBasedTreeEntriesLoadResults) As ExternalResourceLoadStatus
            Dim oldEntries = entries, oldRef = reference
            Modify(Sub()
                       entries = oldEntries
                       reference = oldRef
                   End Sub)
            Dim server = TryCast(ExternalServiceRegistry.GetService(ExternalServices.BuiltInExternalServices.ExternalResourceService).GetServer(ref.ServerId), IExternalResourceServer)
            If server Is Nothing Then
                results?.Messages.Add(New FailureMessage("The server of the external resource is not available."))
                Return ExternalResourceLoadStatus.Failure
            End If
            Dim content As New KeyBasedTreeEntriesLoadContent()
            Try
                server.LoadResource(Guid.NewGuid(), ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable, ref, New ExternalResourceLoadContext(), content)
            Catch ex As Exception
                results?.Messages.Add(New FailureMessage(ex.Message))
                Return ExternalResourceLoadStatus.Failure
            End Try
            results?.Messages.AddRange(content.Problems)
            ' Any status but Failure, including ResourceAlreadyCurrent and Uninitialized, ends as
            ' Success with the server's entries taken; Revit can pass ResourceAlreadyCurrent back
            ' to the caller.
            If content.LoadStatus = ExternalResourceLoadStatus.Failure Then Return ExternalResourceLoadStatus.Failure
            entries = content.Entries.ToList()
            reference = If(String.IsNullOrEmpty(content.Version), ref, ref.WithVersion(content.Version))
            Return ExternalResourceLoadStatus.Success
        End Function
    End Class

    Public Class KeynoteTable
        Inherits KeyBasedTreeEntryTable
        Friend Sub New()
            MyBase.New("Keynote Table")
        End Sub

        Public Shared Function GetKeynoteTable(document As Document) As KeynoteTable
            Return document.KeynoteTable
        End Function
    End Class

    Public Interface IExternalResourceServer
        Inherits IExternalServer
        Function SupportsExternalResourceType(resourceType As ExternalResourceType) As Boolean
        Sub SetupBrowserData(browserData As ExternalResourceBrowserData)
        Function IsResourceWellFormed(extRef As ExternalResourceReference) As Boolean
        Function AreSameResources(reference1 As IDictionary(Of String, String), reference2 As IDictionary(Of String, String)) As Boolean
        Function GetShortName() As String
        Function GetIconPath() As String
        Function GetInformationLink() As String
        Function GetInSessionPath(reference As ExternalResourceReference, originalDisplayPath As String) As String
        Function GetResourceVersionStatus(reference As ExternalResourceReference) As ResourceVersionStatus
        Sub LoadResource(loadRequestId As Guid, resourceType As ExternalResourceType, resourceReference As ExternalResourceReference, loadContext As ExternalResourceLoadContext, loadContent As ExternalResourceLoadContent)
        Sub GetTypeSpecificServerOperations(extensions As ExternalResourceServerExtensions)
    End Interface

End Namespace

Namespace Autodesk.Revit.DB.Architecture
    ''' <summary>Placeholder: the add-in imports this namespace but uses nothing from it.</summary>
    Public Class Room
        Inherits Element
    End Class
End Namespace
