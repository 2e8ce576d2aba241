' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On
Option Strict Off

Imports Autodesk.Revit.DB.Structure

Namespace Autodesk.Revit.DB

    ''' <summary>Base of element types (wall, floor, family types).</summary>
    Public MustInherit Class ElementType
        Inherits Element

        Protected Sub New(document As Document)
            MyBase.New(document)
        End Sub

        Public Overridable ReadOnly Property FamilyName As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>Copy of the type under a new name; a name in use throws.</summary>
        Public Function Duplicate(name As String) As ElementType
            If Document.AllElements.Any(Function(e) e.GetType() Is Me.GetType() AndAlso e.Name = name) Then
                Throw New ArgumentException("The name is already in use.")
            End If
            Dim t = NewOfSameKind()
            t.Name = name
            t.Category = Category
            For Each p As DB.Parameter In Parameters
                Dim q = If(TypeOf p.Definition Is InternalDefinition AndAlso CType(p.Definition, InternalDefinition).BuiltInParameter <> BuiltInParameter.INVALID,
                           t.SetParameter(CType(p.Definition, InternalDefinition).BuiltInParameter, p.Value), t.SetParameter(p.Definition.Name, p.Value))
                q.IsReadOnly = p.IsReadOnly
            Next
            Return t
        End Function

        ''' <summary>A new empty type of the same class with this type's own data.</summary>
        Friend MustOverride Function NewOfSameKind() As ElementType
    End Class

    ''' <summary>Wall and floor types: they carry a compound structure.</summary>
    Public MustInherit Class HostObjAttributes
        Inherits ElementType
        Private m_Structure As CompoundStructure

        Protected Sub New(document As Document)
            MyBase.New(document)
        End Sub

        ''' <summary>A copy of the layers (set it back with SetCompoundStructure).</summary>
        Public Function GetCompoundStructure() As CompoundStructure
            Return m_Structure?.Copy()
        End Function

        Public Sub SetCompoundStructure(cs As CompoundStructure)
            m_Structure = cs?.Copy()
        End Sub
    End Class

    Public Class WallType
        Inherits HostObjAttributes

        Friend Sub New(document As Document, typeName As String)
            MyBase.New(document)
            Name = typeName
            Category = document.Settings.Categories.Item(BuiltInCategory.OST_Walls)
        End Sub

        Public Overrides ReadOnly Property FamilyName As String
            Get
                Return "Basic Wall"
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return If(GetCompoundStructure()?.GetWidth(), 0.0)
            End Get
        End Property

        Friend Overrides Function NewOfSameKind() As ElementType
            Dim t As New WallType(Document, "")
            t.SetCompoundStructure(GetCompoundStructure())
            Return t
        End Function
    End Class

    Public Class FloorType
        Inherits HostObjAttributes

        Friend Sub New(document As Document, typeName As String, foundation As Boolean)
            MyBase.New(document)
            Name = typeName
            IsFoundationSlab = foundation
            Category = document.Settings.Categories.Item(If(foundation, BuiltInCategory.OST_StructuralFoundation, BuiltInCategory.OST_Floors))
        End Sub

        Public ReadOnly Property IsFoundationSlab As Boolean

        Public Overrides ReadOnly Property FamilyName As String
            Get
                Return If(IsFoundationSlab, "Foundation Slab", "Floor")
            End Get
        End Property

        Friend Overrides Function NewOfSameKind() As ElementType
            Dim t As New FloorType(Document, "", IsFoundationSlab)
            t.SetCompoundStructure(GetCompoundStructure())
            Return t
        End Function
    End Class

    ''' <summary>Layers of a wall or floor type.</summary>
    Public Class CompoundStructure
        Private m_Layers As New List(Of CompoundStructureLayer)

        Public Shared Function CreateSimpleCompoundStructure(layers As IList(Of CompoundStructureLayer)) As CompoundStructure
            Dim cs As New CompoundStructure()
            cs.SetLayers(layers)
            Return cs
        End Function

        Friend Function Copy() As CompoundStructure
            Return CreateSimpleCompoundStructure(m_Layers)
        End Function

        ''' <summary>Copies of the layers, outside to inside.</summary>
        Public Function GetLayers() As IList(Of CompoundStructureLayer)
            Return m_Layers.Select(Function(l) l.Copy()).ToList()
        End Function

        Public Sub SetLayers(layers As IList(Of CompoundStructureLayer))
            m_Layers = layers.Select(Function(l) l.Copy()).ToList()
        End Sub

        Public ReadOnly Property LayerCount As Integer
            Get
                Return m_Layers.Count
            End Get
        End Property

        Public Function GetWidth() As Double
            Return m_Layers.Sum(Function(l) l.Width)
        End Function

        Public Function GetLayerWidth(layerIdx As Integer) As Double
            Return m_Layers(layerIdx).Width
        End Function

        Public Sub SetLayerWidth(layerIdx As Integer, width As Double)
            m_Layers(layerIdx).Width = width
        End Sub

        Public Function GetMaterialId(layerIdx As Integer) As ElementId
            Return m_Layers(layerIdx).MaterialId
        End Function

        Public Sub SetMaterialId(layerIdx As Integer, materialId As ElementId)
            m_Layers(layerIdx).MaterialId = materialId
        End Sub
    End Class

    Public Class CompoundStructureLayer
        Public Sub New()
        End Sub

        Public Sub New(width As Double, layerFunction As MaterialFunctionAssignment, materialId As ElementId)
            Me.Width = width
            [Function] = layerFunction
            Me.MaterialId = materialId
        End Sub

        Public Property Width As Double
        Public Property [Function] As MaterialFunctionAssignment = MaterialFunctionAssignment.[Structure]
        Public Property MaterialId As ElementId = ElementId.InvalidElementId
        Public Property DeckProfileId As ElementId = ElementId.InvalidElementId
        Public Property DeckEmbeddingType As StructDeckEmbeddingType = StructDeckEmbeddingType.Invalid

        Friend Function Copy() As CompoundStructureLayer
            Return CType(MemberwiseClone(), CompoundStructureLayer)
        End Function
    End Class

    Public Class Level
        Inherits Element

        Private Sub New(document As Document, elev As Double)
            MyBase.New(document)
            Category = document.Settings.Categories.Item(BuiltInCategory.OST_Levels)
            Name = "Level " & (document.AllElements.OfType(Of Level)().Count())
            Elevation = elev
        End Sub

        Public Shared Function Create(document As Document, elevation As Double) As Level
            Return New Level(document, elevation)
        End Function

        Public Property Elevation As Double
            Get
                Return Parameter(BuiltInParameter.LEVEL_ELEV).AsDouble()
            End Get
            Set(value As Double)
                SetParameter(BuiltInParameter.LEVEL_ELEV, value)
            End Set
        End Property

        ''' <summary>Elevation above the project base point (which is at 0 here).</summary>
        Public ReadOnly Property ProjectElevation As Double
            Get
                Return Elevation
            End Get
        End Property
    End Class

    Public Class Grid
        Inherits Element

        Private Sub New(document As Document, gridCurve As Curve)
            MyBase.New(document)
            Category = document.Settings.Categories.Item(BuiltInCategory.OST_Grids)
            Name = (document.AllElements.OfType(Of Grid)().Count()).ToString()
            Curve = gridCurve
        End Sub

        Public Shared Function Create(document As Document, line As Line) As Grid
            Return New Grid(document, line)
        End Function

        Public Shared Function Create(document As Document, arc As Arc) As Grid
            Return New Grid(document, arc)
        End Function

        Public ReadOnly Property Curve As Curve

        Public ReadOnly Property IsCurved As Boolean
            Get
                Return TypeOf Curve Is Arc
            End Get
        End Property

        ''' <summary>Makes the grid reach every level; grids here have no view extents, so nothing changes.</summary>
        Public Sub Maximize3DExtents()
        End Sub
    End Class

    ''' <summary>Walls and floors.</summary>
    Public Class HostObject
        Inherits Element

        Protected Sub New(document As Document)
            MyBase.New(document)
        End Sub
    End Class

    Public Class Wall
        Inherits HostObject

        Private Sub New(document As Document, wallCurve As Curve, typ As WallType, levelId As ElementId, height As Double, offset As Double, structural As Boolean, outline As IList(Of Curve))
            MyBase.New(document)
            Category = document.Settings.Categories.Item(BuiltInCategory.OST_Walls)
            WallType = typ
            Me.LevelId = levelId
            Location = New LocationCurve(wallCurve)
            SetParameter(BuiltInParameter.WALL_BASE_CONSTRAINT, levelId)
            SetParameter(BuiltInParameter.WALL_BASE_OFFSET, offset)
            SetParameter(BuiltInParameter.WALL_HEIGHT_TYPE, ElementId.InvalidElementId)
            SetParameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM, height)
            SetParameter(BuiltInParameter.WALL_STRUCTURAL_SIGNIFICANT, If(structural, 1, 0))
            If Not structural Then Return
            m_FromProfile = outline IsNot Nothing
            Dim am As New AnalyticalModel(Me, If(outline, RectOutline()))
        End Sub

        Private ReadOnly m_FromProfile As Boolean

        ''' <summary>Rectangle (or arc band) from the location curve up by the wall's height, its curves head to tail.</summary>
        Private Function RectOutline() As IList(Of Curve)
            Dim c = CType(Location, LocationCurve).Curve
            Dim up = Transform.CreateTranslation(New XYZ(0, 0, Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM).AsDouble()))
            Dim p0 = c.GetEndPoint(0), p1 = c.GetEndPoint(1)
            Dim top As Curve = If(TypeOf c Is Arc, CType(Arc.Create(up.OfPoint(p1), up.OfPoint(p0), up.OfPoint(c.Evaluate(0.5, True))), Curve), Line.CreateBound(up.OfPoint(p1), up.OfPoint(p0)))
            Return {c, Line.CreateBound(p1, up.OfPoint(p1)), top, Line.CreateBound(up.OfPoint(p0), p0)}
        End Function

        ''' <summary>The analytical outline of a wall made from a curve follows its line and height.</summary>
        Friend Overrides Sub OnChanged()
            If Not m_FromProfile Then ReplaceAnalyticalModel(RectOutline())
        End Sub

        ''' <summary>A wall of the default type, 10 ft high, on the level.</summary>
        Public Shared Function Create(document As Document, curve As Curve, levelId As ElementId, structural As Boolean) As Wall
            Dim typ = document.AllElements.OfType(Of WallType)().First()
            Return New Wall(document, curve, typ, levelId, 10.0, 0.0, structural, Nothing)
        End Function

        Public Shared Function Create(document As Document, curve As Curve, wallTypeId As ElementId, levelId As ElementId, height As Double, offset As Double, flip As Boolean, structural As Boolean) As Wall
            Dim w As New Wall(document, curve, CType(document.GetElement(wallTypeId), WallType), levelId, height, offset, structural, Nothing)
            w.Flipped = flip
            Return w
        End Function

        ''' <summary>A wall of a vertical outline; its location line joins the outline's two farthest points at the lowest height.</summary>
        Public Shared Function Create(document As Document, profile As IList(Of Curve), wallTypeId As ElementId, levelId As ElementId, structural As Boolean) As Wall
            Dim pts = profile.SelectMany(Function(c) c.Tessellate()).ToList()
            Dim zMin = pts.Min(Function(p) p.Z), zMax = pts.Max(Function(p) p.Z)
            Dim a = pts(0), b = pts(0)
            For Each p In pts
                For Each q In pts
                    If Math.Pow(p.X - q.X, 2) + Math.Pow(p.Y - q.Y, 2) > Math.Pow(a.X - b.X, 2) + Math.Pow(a.Y - b.Y, 2) Then a = p : b = q
                Next
            Next
            Dim lvl = TryCast(document.GetElement(levelId), Level)
            Dim baseLine = Line.CreateBound(New XYZ(a.X, a.Y, zMin), New XYZ(b.X, b.Y, zMin))
            Return New Wall(document, baseLine, CType(document.GetElement(wallTypeId), WallType), levelId, zMax - zMin, zMin - If(lvl?.Elevation, 0.0), structural, profile)
        End Function

        Public Property WallType As WallType
            Get
                Return TryCast(Document.GetElement(TypeId), WallType)
            End Get
            Set(value As WallType)
                TypeId = value.Id
            End Set
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return If(WallType?.Width, 0.0)
            End Get
        End Property

        Public Property Flipped As Boolean
    End Class

    Public Class Floor
        Inherits HostObject

        Friend Sub New(document As Document, profile As CurveArray, typ As FloorType, level As Level, structural As Boolean, Optional outline As IEnumerable(Of Curve) = Nothing)
            MyBase.New(document)
            Category = document.Settings.Categories.Item(BuiltInCategory.OST_Floors)
            FloorType = typ
            Me.Profile = profile
            If level IsNot Nothing Then
                LevelId = level.Id
                SetParameter(BuiltInParameter.LEVEL_PARAM, level.Id)
            End If
            SetParameter(BuiltInParameter.FLOOR_PARAM_IS_STRUCTURAL, If(structural, 1, 0))
            SetParameter(BuiltInParameter.STRUCTURAL_FLOOR_REF_ANGLE, 0.0)
            SetParameter(BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM, 0.0)
            SetParameter(BuiltInParameter.HOST_AREA_COMPUTED, Area(profile)).IsReadOnly = True
            SetParameter(BuiltInParameter.FLOOR_ATTR_DEFAULT_THICKNESS_COMPOSITE_PARAM, If(typ?.GetCompoundStructure()?.GetWidth(), 0.0))
            If structural Then
                Dim am As New AnalyticalModel(Me, If(outline, profile.Cast(Of Curve)()))
            End If
        End Sub

        ''' <summary>Boundary the floor was made from.</summary>
        Friend ReadOnly Profile As CurveArray

        Public Property FloorType As FloorType
            Get
                Return TryCast(Document.GetElement(TypeId), FloorType)
            End Get
            Set(value As FloorType)
                TypeId = value.Id
            End Set
        End Property

        ''' <summary>Plan area of a closed boundary (shoelace over the tessellated curves).</summary>
        Private Shared Function Area(profile As CurveArray) As Double
            Dim pts As New List(Of XYZ)
            For i = 0 To profile.Size - 1
                Dim t = profile.Item(i).Tessellate()
                For j = 0 To t.Count - 2
                    pts.Add(t(j))
                Next
            Next
            Dim a As Double = 0
            For i = 0 To pts.Count - 1
                Dim p = pts(i), q = pts((i + 1) Mod pts.Count)
                a += p.X * q.Y - q.X * p.Y
            Next
            Return Math.Abs(a) / 2
        End Function
    End Class

    ''' <summary>An opening cut in a wall or floor, or a shaft.</summary>
    Public Class Opening
        Inherits Element

        Friend Sub New(document As Document, hostElem As Element, bic As BuiltInCategory, curves As CurveArray, rect As IList(Of XYZ))
            MyBase.New(document)
            Category = document.Settings.Categories.Item(bic)
            Host = hostElem
            If hostElem IsNot Nothing Then LevelId = hostElem.LevelId
            BoundaryCurves = curves
            BoundaryRect = rect
        End Sub

        Public ReadOnly Property Host As Element
        Public ReadOnly Property BoundaryCurves As CurveArray
        Public ReadOnly Property BoundaryRect As IList(Of XYZ)

        Public ReadOnly Property IsRectBoundary As Boolean
            Get
                Return BoundaryRect IsNot Nothing
            End Get
        End Property

        Friend Overrides ReadOnly Property HostElementId As ElementId
            Get
                Return If(Host?.Id, ElementId.InvalidElementId)
            End Get
        End Property
    End Class

    ''' <summary>A material; its structural parameters are set from its structural asset.</summary>
    Public Class Material
        Inherits Element

        Private Sub New(document As Document, matName As String)
            MyBase.New(document)
            Name = matName
            Category = document.Settings.Categories.Item(BuiltInCategory.OST_Materials)
            StructuralAssetId = ElementId.InvalidElementId
        End Sub

        ''' <summary>A new material; a name in use throws.</summary>
        Public Shared Function Create(document As Document, name As String) As ElementId
            If document.AllElements.OfType(Of Material)().Any(Function(m) m.Name = name) Then Throw New ArgumentException("The name is already in use.")
            Return New Material(document, name).Id
        End Function

        Public Property MaterialClass As String = ""

        Private m_AssetId As ElementId = ElementId.InvalidElementId

        ''' <summary>Setting it copies the asset's values into the STRUCTURAL_MATERIAL_PARAM_* parameters.</summary>
        Public Property StructuralAssetId As ElementId
            Get
                Return m_AssetId
            End Get
            Set(value As ElementId)
                m_AssetId = value
                Dim a = If(TryCast(Document.GetElement(value), PropertySetElement)?.GetStructuralAsset(), New StructuralAsset("", StructuralAssetClass.Undefined))
                SetParameter(BuiltInParameter.PHY_MATERIAL_PARAM_CLASS, CInt(a.StructuralAssetClass))
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_BEHAVIOR, CInt(a.Behavior))
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_DENSITY, a.Density)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MODULUS_OF_ELASTICITY, a.YoungModulus.X)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MODULUS_OF_ELASTICITY_X, a.YoungModulus.X)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MODULUS_OF_ELASTICITY_Y, a.YoungModulus.Y)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MODULUS_OF_ELASTICITY_Z, a.YoungModulus.Z)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_POISSONS_RATIO, a.PoissonRatio.X)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_POISSONS_RATIO_X, a.PoissonRatio.X)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_POISSONS_RATIO_Y, a.PoissonRatio.Y)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_POISSONS_RATIO_Z, a.PoissonRatio.Z)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEAR_MODULUS, a.ShearModulus.X)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEAR_MODULUS_X, a.ShearModulus.X)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEAR_MODULUS_Y, a.ShearModulus.Y)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEAR_MODULUS_Z, a.ShearModulus.Z)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_COEFFICIENT_OF_THERMAL_EXPANSION, a.ThermalExpansionCoefficient.X)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_COEFFICIENT_OF_THERMAL_EXPANSION_X, a.ThermalExpansionCoefficient.X)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_COEFFICIENT_OF_THERMAL_EXPANSION_Y, a.ThermalExpansionCoefficient.Y)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_COEFFICIENT_OF_THERMAL_EXPANSION_Z, a.ThermalExpansionCoefficient.Z)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_CONCRETE_COMPRESSION, a.ConcreteCompression)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_LIGHTWEIGHT, If(a.Lightweight, 1, 0))
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEAR_STRENGTH_REDUCTIION, a.ConcreteShearStrengthReduction)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MINIMUM_YIELD_STRESS_REBAR, a.ConcreteBendingReinforcement)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MINIMUM_TENSILE_STRESS_REBAR, a.ConcreteShearReinforcement)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MINIMUM_YIELD_STRESS_METAL, a.MinimumYieldStress)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MINIMUM_TENSILE_STRESS_METAL, a.MinimumTensileStrength)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_REDUCTION_FACTOR_METAL, a.MetalReductionFactor)
                SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_RESISTANCE_CALC_STRENGTH, a.MetalResistanceCalculationStrength)
            End Set
        End Property
    End Class

    ''' <summary>Holds a structural asset for materials.</summary>
    Public Class PropertySetElement
        Inherits Element
        Private m_Asset As StructuralAsset

        Private Sub New(document As Document, asset As StructuralAsset)
            MyBase.New(document)
            Name = asset.Name
            m_Asset = asset
        End Sub

        Public Shared Function Create(document As Document, structuralAsset As StructuralAsset) As PropertySetElement
            Return New PropertySetElement(document, structuralAsset)
        End Function

        Public Function GetStructuralAsset() As StructuralAsset
            Return m_Asset
        End Function

        Public Sub SetStructuralAsset(structuralAsset As StructuralAsset)
            m_Asset = structuralAsset
        End Sub
    End Class

    ''' <summary>Structural properties of a material (feet, kips-based internal units not enforced).</summary>
    Public Class StructuralAsset
        Public Sub New(name As String, structuralAssetClass As StructuralAssetClass)
            Me.Name = name
            Me.StructuralAssetClass = structuralAssetClass
        End Sub

        Public Property Name As String
        Public Property StructuralAssetClass As StructuralAssetClass
        Public Property Behavior As StructuralBehavior = StructuralBehavior.Isotropic
        Public Property Density As Double
        Public Property YoungModulus As New XYZ(0, 0, 0)
        Public Property PoissonRatio As New XYZ(0, 0, 0)
        Public Property ShearModulus As New XYZ(0, 0, 0)
        Public Property ThermalExpansionCoefficient As New XYZ(0, 0, 0)
        Public Property ConcreteCompression As Double
        Public Property ConcreteBendingReinforcement As Double
        Public Property ConcreteShearReinforcement As Double
        Public Property ConcreteShearStrengthReduction As Double
        Public Property Lightweight As Boolean
        Public Property MinimumYieldStress As Double
        Public Property MinimumTensileStrength As Double
        Public Property MetalReductionFactor As Double
        Public Property MetalResistanceCalculationStrength As Double
    End Class

End Namespace
