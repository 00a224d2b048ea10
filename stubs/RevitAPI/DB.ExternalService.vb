' Stand-in for Revit (Autodesk.Revit.DB.ExternalService): only the members that CyviZo calls.
' Nothing named ExternalService may sit directly in Autodesk.Revit.DB.
Namespace Autodesk.Revit.DB.ExternalService

    Public Class ExternalServiceId
        Friend Sub New(guid As Guid)
            Me.Guid = guid
        End Sub
        Public ReadOnly Property Guid As Guid
    End Class

    Public NotInheritable Class ExternalServices
        Private Sub New()
        End Sub
        Public NotInheritable Class BuiltInExternalServices
            Private Sub New()
            End Sub
            Public Shared ReadOnly Property ExternalResourceService As New ExternalServiceId(New Guid("5a0f7e63-5b6d-4a5e-9d3c-8c2f4f1e0a11"))
        End Class
    End Class

    Public Interface IExternalServer
        Function GetServerId() As Guid
        Function GetServiceId() As ExternalServiceId
        Function GetName() As String
        Function GetVendorId() As String
        Function GetDescription() As String
    End Interface

    ''' <summary>A service and its registered servers (one per server id).</summary>
    Public Class ExternalService
        Private ReadOnly servers As New Dictionary(Of Guid, IExternalServer)

        Friend Sub New()
        End Sub

        ''' <summary>Throws when a server with the same id is already registered.</summary>
        Public Sub AddServer(server As IExternalServer)
            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            Dim id = server.GetServerId()
            If servers.ContainsKey(id) Then Throw New ArgumentException("A server with this id is already registered.")
            servers.Add(id, server)
        End Sub

        ''' <summary>Throws when no server with this id is registered.</summary>
        Public Sub RemoveServer(serverId As Guid)
            If Not servers.Remove(serverId) Then Throw New ArgumentException("No server with this id is registered.")
        End Sub

        Public Function IsRegisteredServerId(serverId As Guid) As Boolean
            Return servers.ContainsKey(serverId)
        End Function

        ''' <summary>The registered server, or Nothing.</summary>
        Public Function GetServer(serverId As Guid) As IExternalServer
            Dim s As IExternalServer = Nothing
            Return If(servers.TryGetValue(serverId, s), s, Nothing)
        End Function
    End Class

    Public NotInheritable Class ExternalServiceRegistry
        Private Sub New()
        End Sub
        Private Shared ReadOnly resourceService As New ExternalService()

        ''' <summary>The session's service for the id (only the external resource service exists).</summary>
        Public Shared Function GetService(serviceId As ExternalServiceId) As ExternalService
            Return If(serviceId IsNot Nothing AndAlso serviceId.Guid = ExternalServices.BuiltInExternalServices.ExternalResourceService.Guid, resourceService, Nothing)
        End Function
    End Class

End Namespace
