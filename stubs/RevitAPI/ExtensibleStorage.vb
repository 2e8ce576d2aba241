' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On

Namespace Autodesk.Revit.DB.ExtensibleStorage

    Public Enum AccessLevel
        [Public] = 1
        Vendor = 2
        Application = 3
    End Enum

    ''' <summary>Named, typed field of a schema.</summary>
    Public Class Field
        Friend Sub New(schema As Schema, name As String, valueType As Type, isArray As Boolean)
            Me.Schema = schema : FieldName = name : Me.ValueType = valueType : Me.IsArray = isArray
        End Sub

        Public ReadOnly Property Schema As Schema
        Public ReadOnly Property FieldName As String
        Public ReadOnly Property ValueType As Type
        Friend ReadOnly IsArray As Boolean
        Public Property Documentation As String = ""
    End Class

    ''' <summary>Field under construction.</summary>
    Public Class FieldBuilder
        Friend ReadOnly Item As Field

        Friend Sub New(item As Field)
            Me.Item = item
        End Sub

        Public Function SetDocumentation(doc As String) As FieldBuilder
            Item.Documentation = doc
            Return Me
        End Function
    End Class

    ''' <summary>Data layout identified by a GUID; finished schemas live for the whole session.</summary>
    Public Class Schema
        Private Shared ReadOnly s_Registry As New Dictionary(Of Guid, Schema)
        Friend ReadOnly Fields As New List(Of Field)

        Friend Sub New(guid As Guid)
            Me.GUID = guid
        End Sub

        Public ReadOnly Property GUID As Guid
        Public Property SchemaName As String = ""
        Public Property VendorId As String = ""
        Public Property ReadAccessLevel As AccessLevel = AccessLevel.Public
        Public Property WriteAccessLevel As AccessLevel = AccessLevel.Public

        ''' <summary>The registered schema with that GUID, or Nothing.</summary>
        Public Shared Function Lookup(guid As Guid) As Schema
            Dim s As Schema = Nothing
            s_Registry.TryGetValue(guid, s)
            Return s
        End Function

        Friend Shared Sub Register(schema As Schema)
            If s_Registry.ContainsKey(schema.GUID) Then Throw New InvalidOperationException("A schema with this GUID already exists.")
            s_Registry.Add(schema.GUID, schema)
        End Sub

        ''' <summary>The field of that name, or Nothing.</summary>
        Public Function GetField(name As String) As Field
            Return Fields.FirstOrDefault(Function(f) f.FieldName = name)
        End Function
    End Class

    ''' <summary>Fluent builder; Finish registers the schema.</summary>
    Public Class SchemaBuilder
        Private ReadOnly m_Schema As Schema

        Public Sub New(guid As Guid)
            m_Schema = New Schema(guid)
        End Sub

        Public Function SetReadAccessLevel(level As AccessLevel) As SchemaBuilder
            m_Schema.ReadAccessLevel = level
            Return Me
        End Function

        Public Function SetWriteAccessLevel(level As AccessLevel) As SchemaBuilder
            m_Schema.WriteAccessLevel = level
            Return Me
        End Function

        Public Function SetVendorId(vendorId As String) As SchemaBuilder
            m_Schema.VendorId = vendorId
            Return Me
        End Function

        Public Function SetSchemaName(name As String) As SchemaBuilder
            m_Schema.SchemaName = name
            Return Me
        End Function

        Public Function AddSimpleField(fieldName As String, fieldType As Type) As FieldBuilder
            Return AddField(fieldName, fieldType, False)
        End Function

        Public Function AddArrayField(fieldName As String, fieldType As Type) As FieldBuilder
            Return AddField(fieldName, fieldType, True)
        End Function

        Private Function AddField(fieldName As String, fieldType As Type, isArray As Boolean) As FieldBuilder
            Dim f As New Field(m_Schema, fieldName, fieldType, isArray)
            m_Schema.Fields.Add(f)
            Return New FieldBuilder(f)
        End Function

        Public Function Finish() As Schema
            Schema.Register(m_Schema)
            Return m_Schema
        End Function
    End Class

    ''' <summary>Values of one schema attached to an element; New() gives an invalid entity.</summary>
    Public Class Entity
        Private ReadOnly m_Values As New Dictionary(Of String, Object)

        Public Sub New()
        End Sub

        Public Sub New(schema As Schema)
            Me.Schema = schema
        End Sub

        Public ReadOnly Property Schema As Schema

        Public Function IsValid() As Boolean
            Return Schema IsNot Nothing
        End Function

        ''' <summary>Stored value; an unset string field gives "", an unset array field an empty list.</summary>
        Public Function [Get](Of T)(field As Field) As T
            If Not IsValid() OrElse field Is Nothing Then Throw New InvalidOperationException("The entity or field is not valid.")
            Dim v As Object = Nothing
            If m_Values.TryGetValue(field.FieldName, v) Then Return CType(v, T)
            If field.IsArray Then Return CType(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(field.ValueType)), T)
            If field.ValueType Is GetType(String) Then Return CType(CObj(""), T)
            Return Nothing
        End Function

        Public Sub [Set](Of T)(field As Field, value As T)
            If Not IsValid() OrElse field Is Nothing OrElse field.Schema IsNot Schema Then Throw New InvalidOperationException("The field does not belong to this entity's schema.")
            m_Values(field.FieldName) = value
        End Sub
    End Class

End Namespace
