' Stand-in for Revit (Autodesk.Revit.DB.ExtensibleStorage): only the members that CyviZo calls.
' Schemas live for the session (process).
Namespace Autodesk.Revit.DB.ExtensibleStorage

    Public Enum AccessLevel
        [Public] = 1
        Vendor = 2
        Application = 3
    End Enum

    Public Class Schema
        Private Shared ReadOnly registered As New Dictionary(Of Guid, Schema)
        Private ReadOnly fields As New Dictionary(Of String, Field)

        Friend Sub New(guid As Guid, fieldNames As IEnumerable(Of String))
            Me.GUID = guid
            For Each n In fieldNames
                fields.Add(n, New Field(n, Me))
            Next
        End Sub

        Public ReadOnly Property GUID As Guid

        ''' <summary>The schema registered by SchemaBuilder.Finish, or Nothing.</summary>
        Public Shared Function Lookup(guid As Guid) As Schema
            Dim s As Schema = Nothing
            Return If(registered.TryGetValue(guid, s), s, Nothing)
        End Function

        ''' <summary>Nothing when the schema has no such field.</summary>
        Public Function GetField(name As String) As Field
            Dim f As Field = Nothing
            Return If(fields.TryGetValue(name, f), f, Nothing)
        End Function

        Friend Shared Function Register(s As Schema) As Schema
            SyncLock registered
                If Not registered.ContainsKey(s.GUID) Then registered.Add(s.GUID, s)
                Return registered(s.GUID)
            End SyncLock
        End Function
    End Class

    Public Class Field
        Friend Sub New(name As String, schema As Schema)
            FieldName = name
            Me.Schema = schema
        End Sub
        Public ReadOnly Property FieldName As String
        Friend ReadOnly Schema As Schema
    End Class

    Public Class FieldBuilder
        Friend Sub New()
        End Sub
        Public Function SetDocumentation(documentation As String) As FieldBuilder
            Return Me
        End Function
    End Class

    Public Class SchemaBuilder
        Private ReadOnly guid As Guid
        Private ReadOnly fieldNames As New List(Of String)

        Public Sub New(guid As Guid)
            Me.guid = guid
        End Sub

        ''' <summary>
        ''' This setter and the next three ignore their argument and validate nothing; Revit's
        ''' SchemaBuilder checks the vendor id and the schema name and enforces the access levels.
        ''' </summary>
        Public Function SetReadAccessLevel(level As AccessLevel) As SchemaBuilder
            Return Me
        End Function
        Public Function SetWriteAccessLevel(level As AccessLevel) As SchemaBuilder
            Return Me
        End Function
        Public Function SetVendorId(vendorId As String) As SchemaBuilder
            Return Me
        End Function
        Public Function SetSchemaName(schemaName As String) As SchemaBuilder
            Return Me
        End Function

        Public Function AddSimpleField(fieldName As String, fieldType As Type) As FieldBuilder
            ' fieldType is ignored, so any type is accepted and Entity.Get simply casts what was
            ' stored; Revit allows only its supported simple field types.
            If fieldNames.Contains(fieldName) Then Throw New ArgumentException("The field already exists.")
            fieldNames.Add(fieldName)
            Return New FieldBuilder()
        End Function

        ''' <summary>Registers the schema for the session; the same GUID again gives the schema already registered.</summary>
        Public Function Finish() As Schema
            Return Schema.Register(New Schema(guid, fieldNames))
        End Function
    End Class

    ''' <summary>Field values of one schema; New Entity() (or GetEntity without data) is invalid.</summary>
    Public Class Entity
        Private ReadOnly values As New Dictionary(Of String, Object)

        Public Sub New()
        End Sub

        Public Sub New(schema As Schema)
            If schema Is Nothing Then Throw New ArgumentNullException(NameOf(schema))
            Me.Schema = schema
        End Sub

        Public ReadOnly Property Schema As Schema

        Public Function IsValid() As Boolean
            Return Schema IsNot Nothing
        End Function

        ''' <summary>Throws on an invalid entity or a field of another schema; an unset String reads "".</summary>
        Public Function [Get](Of T)(field As Field) As T
            Check(field)
            Dim v As Object = Nothing
            If values.TryGetValue(field.FieldName, v) Then Return CType(v, T)
            If GetType(T) Is GetType(String) Then Return CType(CObj(""), T)
            Return Nothing
        End Function

        Public Sub [Set](Of T)(field As Field, value As T)
            Check(field)
            values(field.FieldName) = value
        End Sub

        Private Sub Check(field As Field)
            If Schema Is Nothing Then Throw New InvalidOperationException("The entity is not valid.")
            If field Is Nothing OrElse field.Schema IsNot Schema Then Throw New ArgumentException("The field does not belong to the entity's schema.")
        End Sub

        Friend Function Copy() As Entity
            Dim e As New Entity(Schema)
            For Each kv In values
                e.values.Add(kv.Key, kv.Value)
            Next
            Return e
        End Function
    End Class

End Namespace
