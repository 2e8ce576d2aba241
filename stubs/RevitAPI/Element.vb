' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On
Option Strict Off

Imports Autodesk.Revit.DB.ExtensibleStorage

Namespace Autodesk.Revit.DB

    ''' <summary>Base of every element held by a document.</summary>
    Public Class Element
        Private m_Params As New List(Of DB.Parameter)
        Friend Entities As New Dictionary(Of Guid, Entity)
        Friend AnalyticalModelItem As [Structure].AnalyticalModel
        Friend GeometryItem As GeometryElement
        Friend TypeId As ElementId = ElementId.InvalidElementId

        ''' <summary>Registers the new element in the document (fresh id and unique id).</summary>
        Protected Sub New(document As Document)
            Me.Document = document
            If document IsNot Nothing Then
                Id = document.AddElement(Me)
                UniqueId = Guid.NewGuid().ToString() & "-" & Id.IntegerValue.ToString("x8")
            Else
                Id = ElementId.InvalidElementId
                UniqueId = Guid.NewGuid().ToString()
            End If
        End Sub

        Public ReadOnly Property Id As ElementId
        Public ReadOnly Property UniqueId As String
        Public ReadOnly Property Document As Document
        Public Overridable Property Name As String = ""
        Public Property Pinned As Boolean

        Private m_Category As Category
        Public Overridable Property Category As Category
            Get
                Return m_Category
            End Get
            Friend Set(value As Category)
                m_Category = value
            End Set
        End Property

        Private m_LevelId As ElementId = ElementId.InvalidElementId
        Public Property LevelId As ElementId
            Get
                Return m_LevelId
            End Get
            Friend Set(value As ElementId)
                m_LevelId = value
            End Set
        End Property

        Private m_Location As Location
        Public Property Location As Location
            Get
                Return m_Location
            End Get
            Friend Set(value As Location)
                m_Location = value
                If value IsNot Nothing Then value.Owner = Me
            End Set
        End Property

        ''' <summary>The built-in parameter, or Nothing when the element has none.</summary>
        Public Function Parameter(bip As BuiltInParameter) As DB.Parameter
            UpdateParameters()
            Return FindParameter(bip)
        End Function

        Private Function FindParameter(bip As BuiltInParameter) As DB.Parameter
            Return m_Params.FirstOrDefault(Function(p) TypeOf p.Definition Is InternalDefinition AndAlso
                                               CType(p.Definition, InternalDefinition).BuiltInParameter = bip)
        End Function

        ''' <summary>Same as Parameter(bip), in the spelling the add-in uses.</summary>
        Public Function get_Parameter(bip As BuiltInParameter) As DB.Parameter
            Return Parameter(bip)
        End Function

        ''' <summary>First parameter with that name (bound shared parameters included).</summary>
        Public Function LookupParameter(name As String) As DB.Parameter
            UpdateParameters()
            AddBoundParameters()
            Return m_Params.FirstOrDefault(Function(p) p.Definition.Name = name)
        End Function

        Public ReadOnly Property Parameters As ParameterSet
            Get
                UpdateParameters()
                AddBoundParameters()
                Return New ParameterSet(m_Params)
            End Get
        End Property

        ''' <summary>Brings derived parameter values up to date before they are read.</summary>
        Friend Overridable Sub UpdateParameters()
        End Sub

        ''' <summary>The element this one is hosted by (deleted with it).</summary>
        Friend Overridable ReadOnly Property HostElementId As ElementId
            Get
                Return ElementId.InvalidElementId
            End Get
        End Property

        ''' <summary>Gives the element the parameters bound to its category (empty values).</summary>
        Private Sub AddBoundParameters()
            If Document Is Nothing OrElse Category Is Nothing Then Return
            For Each kv In Document.ParameterBindings.Items
                If Not kv.Value.Categories.Contains(Category) Then Continue For
                If m_Params.Any(Function(p) p.Definition.Name = kv.Key.Name) Then Continue For
                m_Params.Add(New DB.Parameter(Me, kv.Key, DB.Parameter.StorageOf(kv.Key.ParameterType)))
            Next
        End Sub

        ''' <summary>Creates or updates a built-in parameter; the storage type follows the value.</summary>
        Friend Function SetParameter(bip As BuiltInParameter, value As Object) As DB.Parameter
            Dim p = FindParameter(bip)
            If p Is Nothing Then
                p = New DB.Parameter(Me, New InternalDefinition(bip), DB.Parameter.StorageOfValue(value))
                m_Params.Add(p)
            End If
            p.Value = value
            Return p
        End Function

        ''' <summary>Creates or updates a named parameter; the storage type follows the value.</summary>
        Friend Function SetParameter(name As String, value As Object) As DB.Parameter
            Dim p = m_Params.FirstOrDefault(Function(x) x.Definition.Name = name)
            If p Is Nothing Then
                p = New DB.Parameter(Me, New InternalDefinition(name), DB.Parameter.StorageOfValue(value))
                m_Params.Add(p)
            End If
            p.Value = value
            Return p
        End Function

        ''' <summary>Called after a parameter or the location was changed through the API.</summary>
        Friend Overridable Sub OnChanged()
        End Sub

        ''' <summary>Puts a model with these curves in place of the analytical model, keeping its settings and parameter values.</summary>
        Friend Sub ReplaceAnalyticalModel(curves As IEnumerable(Of Curve))
            Dim old = AnalyticalModelItem
            If old Is Nothing Then Return
            Document.Delete(old.Id)
            Dim am As New [Structure].AnalyticalModel(Me, curves) With {.Enabled = old.Enabled}
            For Each p In old.m_Params
                am.SetParameter(CType(p.Definition, InternalDefinition).BuiltInParameter, p.Value)
            Next
            For Each kv In old.Offsets
                am.Offsets(kv.Key) = kv.Value
            Next
            For Each kv In old.RigidLinks
                am.RigidLinks(kv.Key) = kv.Value
            Next
        End Sub

        Public Overridable Function GetAnalyticalModel() As [Structure].AnalyticalModel
            Return AnalyticalModelItem
        End Function

        ''' <summary>The stored entity of that schema, or an invalid entity.</summary>
        Public Function GetEntity(schema As Schema) As Entity
            Dim e As Entity = Nothing
            If Entities.TryGetValue(schema.GUID, e) Then Return e
            Return New Entity()
        End Function

        Public Sub SetEntity(entity As Entity)
            Entities(entity.Schema.GUID) = entity
        End Sub

        ''' <summary>Materials named by the element's and its type's parameters and layers.</summary>
        Public Function GetMaterialIds(returnPaintMaterials As Boolean) As ICollection(Of ElementId)
            Dim ids As New List(Of ElementId)
            Dim srcs As New List(Of Element) From {Me}
            Dim typ = If(Document Is Nothing, Nothing, Document.GetElement(TypeId))
            If typ IsNot Nothing Then srcs.Add(typ)
            For Each src In srcs
                For Each p In src.m_Params
                    If p.StorageType = StorageType.ElementId AndAlso TypeOf Document.GetElement(p.AsElementId()) Is Material Then ids.Add(p.AsElementId())
                Next
                Dim hoa = TryCast(src, HostObjAttributes)
                If hoa IsNot Nothing AndAlso hoa.GetCompoundStructure() IsNot Nothing Then
                    For Each l In hoa.GetCompoundStructure().GetLayers()
                        If l.MaterialId <> ElementId.InvalidElementId Then ids.Add(l.MaterialId)
                    Next
                End If
            Next
            Return ids.Distinct().ToList()
        End Function

        ''' <summary>Box around the element's location (its curve's points, or its point).</summary>
        Public ReadOnly Property BoundingBox(view As View) As BoundingBoxXYZ
            Get
                Dim pts As IList(Of XYZ) = Nothing
                If TypeOf Location Is LocationCurve Then pts = CType(Location, LocationCurve).Curve.Tessellate()
                If TypeOf Location Is LocationPoint Then pts = {CType(Location, LocationPoint).Point}
                If pts Is Nothing OrElse pts.Count = 0 Then Return Nothing
                Dim bb As New BoundingBoxXYZ()
                bb.Min = New XYZ(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z))
                bb.Max = New XYZ(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z))
                Return bb
            End Get
        End Property

        Public ReadOnly Property Geometry(options As Options) As GeometryElement
            Get
                Return BuildGeometry()
            End Get
        End Property

        ''' <summary>The element's geometry (the Friend field unless a subclass builds it).</summary>
        Friend Overridable Function BuildGeometry() As GeometryElement
            Return GeometryItem
        End Function
    End Class

End Namespace
