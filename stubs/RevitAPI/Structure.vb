' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On

Namespace Autodesk.Revit.DB

    ''' <summary>Work plane element (loads accept one; nothing is stored on it here).</summary>
    Public Class SketchPlane
        Inherits Element

        Friend Sub New(document As Document)
            MyBase.New(document)
        End Sub
    End Class

End Namespace

Namespace Autodesk.Revit.DB.Structure

    Public Enum AnalyticalCurveType
        ActiveCurves = 0
        RawCurves = 1
        RigidLinkHead = 2
        ApproximatedCurves = 3
        RigidLinkTail = 4
        AllExtra = 5
        SelfRigidLink = 6
    End Enum

    Public Enum AnalyticalElementSelector
        StartOrBottom = 0
        EndOrTop = 1
    End Enum

    ''' <summary>Values are the ids of the built-in load case subcategories.</summary>
    Public Enum LoadCaseCategory
        Dead = -2005211
        Live = -2005212
        Wind = -2005213
        Snow = -2005214
        RoofLive = -2005215
        Accidental = -2005216
        Temperature = -2005217
        Seismic = -2005218
    End Enum

    Public Enum LoadCombinationState
        Serviceability = 0
        Ultimate = 1
    End Enum

    Public Enum MultiplanarOption
        IncludeOnlyPlanarCurves = 0
        IncludeAllMultiplanarCurves = 1
    End Enum

    Public Enum RebarHookOrientation
        Right = -1
        Left = 1
    End Enum

    Public Enum RebarStyle
        Standard = 0
        StirrupTie = 1
    End Enum

    Public Enum StructuralMaterialType
        Undefined = 0
        Steel = 1
        Concrete = 2
        Wood = 3
        Other = 4
        PrecastConcrete = 5
    End Enum

    Public Enum StructuralType
        NonStructural = 0
        Beam = 1
        Brace = 2
        Column = 3
        Footing = 4
        UnknownFraming = 5
    End Enum

    Public Enum ZJustification
        Top = 0
        Center = 1
        Origin = 2
        Bottom = 3
    End Enum

    ''' <summary>
    ''' Analytical model of a structural element. Without stored curves or point it follows the host's
    ''' location; active curves carry the end offsets given to SetOffset.
    ''' </summary>
    Public Class AnalyticalModel
        Inherits Element
        Friend ReadOnly Host As Element
        Private ReadOnly m_Curves As List(Of Curve)
        Private ReadOnly m_Point As XYZ
        Friend Enabled As Boolean = True
        Friend ReadOnly Offsets As New Dictionary(Of AnalyticalElementSelector, XYZ)
        ''' <summary>Rigid links by kind (RigidLinkHead, RigidLinkTail, SelfRigidLink).</summary>
        Friend ReadOnly RigidLinks As New Dictionary(Of AnalyticalCurveType, List(Of Curve))

        ''' <summary>Attaches a model to host; curve members get fixed end releases.</summary>
        Friend Sub New(host As Element, Optional curves As IEnumerable(Of Curve) = Nothing, Optional point As XYZ = Nothing)
            MyBase.New(host.Document)
            Me.Host = host
            m_Curves = curves?.ToList()
            m_Point = point
            host.AnalyticalModelItem = Me
            If TypeOf host Is FamilyInstance AndAlso point Is Nothing Then
                For Each pre As String In {"START", "END", "BOTTOM", "TOP"}
                    For Each suf As String In {"TYPE", "FX", "FY", "FZ", "MX", "MY", "MZ"}
                        SetParameter(CType([Enum].Parse(GetType(BuiltInParameter), "STRUCTURAL_" & pre & "_RELEASE_" & suf), BuiltInParameter), 0)
                    Next
                Next
            End If
        End Sub

        Friend Overrides ReadOnly Property HostElementId As ElementId
            Get
                Return Host.Id
            End Get
        End Property

        Private Function RawCurves() As List(Of Curve)
            If m_Curves IsNot Nothing Then Return New List(Of Curve)(m_Curves)
            Dim lc = TryCast(Host.Location, LocationCurve)
            Return If(lc Is Nothing, New List(Of Curve), New List(Of Curve) From {lc.Curve})
        End Function

        Private Function ActiveCurves() As List(Of Curve)
            Dim raw = RawCurves()
            If raw.Count <> 1 OrElse Not TypeOf raw(0) Is Line OrElse Not raw(0).IsBound OrElse Offsets.Count = 0 Then Return raw
            Dim o0 As XYZ = Nothing, o1 As XYZ = Nothing
            Offsets.TryGetValue(AnalyticalElementSelector.StartOrBottom, o0)
            Offsets.TryGetValue(AnalyticalElementSelector.EndOrTop, o1)
            Return New List(Of Curve) From {Line.CreateBound(raw(0).GetEndPoint(0) + If(o0, XYZ.Zero), raw(0).GetEndPoint(1) + If(o1, XYZ.Zero))}
        End Function

        Public Function IsEnabled() As Boolean
            Return Enabled
        End Function

        ''' <summary>Curves of that kind; an empty list when there are none.</summary>
        Public Function GetCurves(curveType As AnalyticalCurveType) As IList(Of Curve)
            Select Case curveType
                Case AnalyticalCurveType.RawCurves : Return RawCurves()
                Case AnalyticalCurveType.ActiveCurves, AnalyticalCurveType.ApproximatedCurves : Return ActiveCurves()
                Case AnalyticalCurveType.AllExtra : Return RigidLinks.Values.SelectMany(Function(l) l).ToList()
            End Select
            Dim links As List(Of Curve) = Nothing
            Return If(RigidLinks.TryGetValue(curveType, links), New List(Of Curve)(links), New List(Of Curve))
        End Function

        Public Function IsSingleCurve() As Boolean
            Return m_Point Is Nothing AndAlso RawCurves().Count = 1
        End Function

        Public Function GetCurve() As Curve
            If Not IsSingleCurve() Then Throw New InvalidOperationException("The analytical model is not a single curve.")
            Return ActiveCurves()(0)
        End Function

        Public Function GetPoint() As XYZ
            If m_Point IsNot Nothing Then Return m_Point
            Dim lp = TryCast(Host.Location, LocationPoint)
            If lp Is Nothing OrElse m_Curves IsNot Nothing Then Throw New InvalidOperationException("The analytical model is not a single point.")
            Return lp.Point
        End Function

        Public Sub SetOffset(selector As AnalyticalElementSelector, offset As XYZ)
            Offsets(selector) = offset
        End Sub
    End Class

    ''' <summary>Base of point, line and area loads.</summary>
    Public MustInherit Class LoadBase
        Inherits Element

        ''' <summary>A new load goes into the document's first load case.</summary>
        Protected Sub New(document As Document)
            MyBase.New(document)
            LoadCaseId = If(document.AllElements.OfType(Of LoadCase)().FirstOrDefault()?.Id, ElementId.InvalidElementId)
        End Sub

        Public Property LoadCaseId As ElementId

        Public ReadOnly Property LoadCaseName As String
            Get
                Dim lc = Document.GetElement(LoadCaseId)
                Return If(lc Is Nothing, "", lc.Name)
            End Get
        End Property

        ''' <summary>The nature parameter shows the name of the load case's nature.</summary>
        Friend Overrides Sub UpdateParameters()
            Dim lc = TryCast(Document.GetElement(LoadCaseId), LoadCase)
            Dim nat = If(lc Is Nothing, Nothing, Document.GetElement(lc.NatureId))
            SetParameter(BuiltInParameter.LOAD_NATURE_PARAM, If(nat Is Nothing, "", nat.Name)).IsReadOnly = True
        End Sub

        ''' <summary>Throws when an element of that class already has the name.</summary>
        Friend Shared Sub CheckUniqueName(Of T As Element)(document As Document, name As String)
            If document.AllElements.OfType(Of T)().Any(Function(e) e.Name = name) Then Throw New ArgumentException("The name """ & name & """ is already in use.")
        End Sub
    End Class

    ''' <summary>Concentrated force and moment; the components are the LOAD_FORCE_*/LOAD_MOMENT_* parameters.</summary>
    Public Class PointLoad
        Inherits LoadBase

        Private Sub New(document As Document)
            MyBase.New(document)
        End Sub

        Public Shared Function Create(document As Document, point As XYZ, forceVector As XYZ, momentVector As XYZ, symbol As PointLoadType, plane As SketchPlane) As PointLoad
            Dim pl As New PointLoad(document)
            pl.Location = New LocationPoint(point)
            pl.ForceVector = forceVector
            pl.MomentVector = momentVector
            Return pl
        End Function

        Public ReadOnly Property Point As XYZ
            Get
                Return CType(Location, LocationPoint).Point
            End Get
        End Property

        Public Property ForceVector As XYZ
            Get
                Return Vec(BuiltInParameter.LOAD_FORCE_X, BuiltInParameter.LOAD_FORCE_Y, BuiltInParameter.LOAD_FORCE_Z)
            End Get
            Set(v As XYZ)
                SetParameter(BuiltInParameter.LOAD_FORCE_X, v.X) : SetParameter(BuiltInParameter.LOAD_FORCE_Y, v.Y) : SetParameter(BuiltInParameter.LOAD_FORCE_Z, v.Z)
            End Set
        End Property

        Public Property MomentVector As XYZ
            Get
                Return Vec(BuiltInParameter.LOAD_MOMENT_X, BuiltInParameter.LOAD_MOMENT_Y, BuiltInParameter.LOAD_MOMENT_Z)
            End Get
            Set(v As XYZ)
                SetParameter(BuiltInParameter.LOAD_MOMENT_X, v.X) : SetParameter(BuiltInParameter.LOAD_MOMENT_Y, v.Y) : SetParameter(BuiltInParameter.LOAD_MOMENT_Z, v.Z)
            End Set
        End Property

        Private Function Vec(x As BuiltInParameter, y As BuiltInParameter, z As BuiltInParameter) As XYZ
            Return New XYZ(Parameter(x).AsDouble(), Parameter(y).AsDouble(), Parameter(z).AsDouble())
        End Function
    End Class

    ''' <summary>Load along a line, varying linearly from the start vectors to the end vectors.</summary>
    Public Class LineLoad
        Inherits LoadBase

        Private Sub New(document As Document)
            MyBase.New(document)
        End Sub

        ''' <summary>A uniform load: both ends get the given vectors.</summary>
        Public Shared Function Create(document As Document, startPoint As XYZ, endPoint As XYZ, forceVector As XYZ, momentVector As XYZ, symbol As LineLoadType, plane As SketchPlane) As LineLoad
            Dim ll As New LineLoad(document)
            ll.Location = New LocationCurve(Line.CreateBound(startPoint, endPoint))
            ll.ForceVector1 = forceVector : ll.ForceVector2 = forceVector
            ll.MomentVector1 = momentVector : ll.MomentVector2 = momentVector
            Return ll
        End Function

        Public ReadOnly Property StartPoint As XYZ
            Get
                Return CType(Location, LocationCurve).Curve.GetEndPoint(0)
            End Get
        End Property

        Public ReadOnly Property EndPoint As XYZ
            Get
                Return CType(Location, LocationCurve).Curve.GetEndPoint(1)
            End Get
        End Property

        Public Property ForceVector1 As XYZ
        Public Property ForceVector2 As XYZ
        Public Property MomentVector1 As XYZ
        Public Property MomentVector2 As XYZ
    End Class

    ''' <summary>Load over an area bounded by curve loops; uniform until ForceVector2/3 are changed.</summary>
    Public Class AreaLoad
        Inherits LoadBase
        Private ReadOnly m_Loops As New List(Of CurveLoop)
        Friend ReadOnly RefPoints As New List(Of XYZ)

        Private Sub New(document As Document)
            MyBase.New(document)
        End Sub

        ''' <summary>One reference point: the start of the first loop.</summary>
        Public Shared Function Create(document As Document, loops As IList(Of CurveLoop), forceVector As XYZ, typeId As ElementId) As AreaLoad
            Dim al As New AreaLoad(document)
            al.m_Loops.AddRange(loops)
            al.RefPoints.Add(loops(0).First().GetEndPoint(0))
            al.ForceVector1 = forceVector : al.ForceVector2 = forceVector : al.ForceVector3 = forceVector
            Return al
        End Function

        Public Property ForceVector1 As XYZ
        Public Property ForceVector2 As XYZ
        Public Property ForceVector3 As XYZ

        Public Function GetLoops() As IList(Of CurveLoop)
            Return New List(Of CurveLoop)(m_Loops)
        End Function

        Public ReadOnly Property NumRefPoints As Integer
            Get
                Return RefPoints.Count
            End Get
        End Property

        Public Function GetRefPoint(index As Integer) As XYZ
            Return RefPoints(index)
        End Function
    End Class

    Public Class PointLoadType
        Inherits ElementType

        Friend Sub New(document As Document)
            MyBase.New(document)
        End Sub

        Friend Overrides Function NewOfSameKind() As ElementType
            Return New PointLoadType(Document)
        End Function
    End Class

    Public Class LineLoadType
        Inherits ElementType

        Friend Sub New(document As Document)
            MyBase.New(document)
        End Sub

        Friend Overrides Function NewOfSameKind() As ElementType
            Return New LineLoadType(Document)
        End Function
    End Class

    ''' <summary>Nature of load cases (dead, live, ... or user named).</summary>
    Public Class LoadNature
        Inherits Element

        Private Sub New(document As Document)
            MyBase.New(document)
        End Sub

        Public Shared Function Create(document As Document, name As String) As LoadNature
            LoadBase.CheckUniqueName(Of LoadNature)(document, name)
            Return New LoadNature(document) With {.Name = name}
        End Function
    End Class

    ''' <summary>Named load case with a nature and a load case subcategory.</summary>
    Public Class LoadCase
        Inherits Element

        Private Sub New(document As Document, name As String, natureId As ElementId, subcategoryId As ElementId)
            MyBase.New(document)
            Me.Name = name : Me.NatureId = natureId : Me.SubcategoryId = subcategoryId
            Category = document.Settings.Categories.Item(BuiltInCategory.OST_LoadCases)
        End Sub

        ''' <summary>The subcategory is the built-in one of that category.</summary>
        Public Shared Function Create(document As Document, name As String, natureId As ElementId, loadCaseCategory As LoadCaseCategory) As LoadCase
            Return Create(document, name, natureId, New ElementId(CInt(loadCaseCategory)))
        End Function

        Public Shared Function Create(document As Document, name As String, natureId As ElementId, subcategoryId As ElementId) As LoadCase
            LoadBase.CheckUniqueName(Of LoadCase)(document, name)
            Return New LoadCase(document, name, natureId, subcategoryId)
        End Function

        Public Property NatureId As ElementId
        Public Property SubcategoryId As ElementId
    End Class

    ''' <summary>One factored load case (or combination) of a combination.</summary>
    Public Class LoadComponent
        Public Sub New(loadCaseOrCombinationId As ElementId, factor As Double)
            Me.LoadCaseOrCombinationId = loadCaseOrCombinationId : Me.Factor = factor
        End Sub

        Public Property LoadCaseOrCombinationId As ElementId
        Public Property Factor As Double
    End Class

    ''' <summary>Named list of factored load cases.</summary>
    Public Class LoadCombination
        Inherits Element
        Private m_Components As New List(Of LoadComponent)

        Private Sub New(document As Document)
            MyBase.New(document)
        End Sub

        Public Shared Function Create(document As Document, name As String) As LoadCombination
            LoadBase.CheckUniqueName(Of LoadCombination)(document, name)
            Return New LoadCombination(document) With {.Name = name}
        End Function

        Public Property State As LoadCombinationState = LoadCombinationState.Ultimate

        Public Function GetComponents() As IList(Of LoadComponent)
            Return m_Components.Select(Function(c) New LoadComponent(c.LoadCaseOrCombinationId, c.Factor)).ToList()
        End Function

        Public Sub SetComponents(components As IList(Of LoadComponent))
            m_Components = components.Select(Function(c) New LoadComponent(c.LoadCaseOrCombinationId, c.Factor)).ToList()
        End Sub
    End Class

    Public Class RebarBarType
        Inherits ElementType

        Friend Sub New(document As Document)
            MyBase.New(document)
        End Sub

        Public Property BarDiameter As Double

        Public Shared Function Create(document As Document) As RebarBarType
            Return New RebarBarType(document) With {.Name = "Bar", .BarDiameter = 0.0625}
        End Function

        Friend Overrides Function NewOfSameKind() As ElementType
            Return New RebarBarType(Document) With {.BarDiameter = BarDiameter}
        End Function
    End Class

    Public Class RebarHookType
        Inherits ElementType

        Friend Sub New(document As Document)
            MyBase.New(document)
        End Sub

        Friend Overrides Function NewOfSameKind() As ElementType
            Return New RebarHookType(Document)
        End Function
    End Class

    ''' <summary>Layout of a shape-driven rebar set.</summary>
    Public Class RebarShapeDrivenAccessor
        Private ReadOnly m_Rebar As Rebar
        Friend NumberOfBarPositions As Integer = 1
        Friend Spacing As Double
        Friend BarsOnNormalSide As Boolean = True
        Friend IncludeFirstBar As Boolean = True
        Friend IncludeLastBar As Boolean = True

        Friend Sub New(rebar As Rebar)
            m_Rebar = rebar
        End Sub

        ''' <summary>Stores the layout; the bar quantity parameter follows the number of positions.</summary>
        Public Sub SetLayoutAsNumberWithSpacing(numberOfBarPositions As Integer, spacing As Double, barsOnNormalSide As Boolean, includeFirstBar As Boolean, includeLastBar As Boolean)
            Me.NumberOfBarPositions = numberOfBarPositions : Me.Spacing = spacing : Me.BarsOnNormalSide = barsOnNormalSide
            Me.IncludeFirstBar = includeFirstBar : Me.IncludeLastBar = includeLastBar
            m_Rebar.SetParameter(BuiltInParameter.REBAR_ELEM_QUANTITY_OF_BARS, numberOfBarPositions).IsReadOnly = True
        End Sub
    End Class

    ''' <summary>Rebar set drawn from centerline curves in a host; positions are spaced along the normal.</summary>
    Public Class Rebar
        Inherits Element
        Private ReadOnly m_Curves As List(Of Curve)
        Private ReadOnly m_Normal As XYZ
        Private ReadOnly m_HostId As ElementId
        Private ReadOnly m_Accessor As RebarShapeDrivenAccessor
        Friend ReadOnly BarType As RebarBarType
        Friend ReadOnly StartHook, EndHook As RebarHookType
        Friend ReadOnly StartHookOrientation, EndHookOrientation As RebarHookOrientation

        Private Sub New(doc As Document, barType As RebarBarType, startHook As RebarHookType, endHook As RebarHookType, host As Element, norm As XYZ,
                        curves As IList(Of Curve), startHookOrient As RebarHookOrientation, endHookOrient As RebarHookOrientation)
            MyBase.New(doc)
            Me.BarType = barType : Me.StartHook = startHook : Me.EndHook = endHook
            StartHookOrientation = startHookOrient : EndHookOrientation = endHookOrient
            m_HostId = host.Id : m_Normal = norm.Normalize() : m_Curves = curves.ToList()
            TypeId = barType.Id : Name = barType.Name
            m_Accessor = New RebarShapeDrivenAccessor(Me)
            SetParameter(BuiltInParameter.REBAR_BAR_DIAMETER, barType.BarDiameter).IsReadOnly = True
            SetParameter(BuiltInParameter.REBAR_ELEM_QUANTITY_OF_BARS, 1).IsReadOnly = True
        End Sub

        Public Shared Function CreateFromCurves(doc As Document, style As RebarStyle, barType As RebarBarType, startHook As RebarHookType, endHook As RebarHookType,
                                                host As Element, norm As XYZ, curves As IList(Of Curve), startHookOrient As RebarHookOrientation,
                                                endHookOrient As RebarHookOrientation, useExistingShapeIfPossible As Boolean, createNewShape As Boolean) As Rebar
            If barType Is Nothing OrElse host Is Nothing OrElse curves Is Nothing OrElse curves.Count = 0 Then Throw New ArgumentNullException(NameOf(curves), "The bar type, host and curves are required.")
            Return New Rebar(doc, barType, startHook, endHook, host, norm, curves, startHookOrient, endHookOrient)
        End Function

        Friend Overrides ReadOnly Property HostElementId As ElementId
            Get
                Return m_HostId
            End Get
        End Property

        Public Function GetHostId() As ElementId
            Return m_HostId
        End Function

        Public Function GetShapeDrivenAccessor() As RebarShapeDrivenAccessor
            Return m_Accessor
        End Function

        ''' <summary>The curves of one bar position: the drawn curves moved by index times the spacing along the normal.</summary>
        Public Function GetCenterlineCurves(adjustForSelfIntersection As Boolean, suppressHooks As Boolean, suppressBendRadius As Boolean,
                                            multiplanarOption As MultiplanarOption, barPositionIndex As Integer) As IList(Of Curve)
            Dim shift As XYZ = m_Normal * (barPositionIndex * m_Accessor.Spacing * If(m_Accessor.BarsOnNormalSide, 1, -1))
            Dim move As Transform = Transform.CreateTranslation(shift)
            Return m_Curves.Select(Function(c) c.CreateTransformed(move)).ToList()
        End Function
    End Class

    ''' <summary>Area reinforcement in a host (its bar types are parameters).</summary>
    Public Class AreaReinforcement
        Inherits Element
        Private ReadOnly m_HostId As ElementId

        Friend Sub New(document As Document, hostId As ElementId)
            MyBase.New(document)
            m_HostId = hostId
        End Sub

        ''' <summary>Area reinforcement in the host element; the outline, direction and types given are not kept.</summary>
        Public Shared Function Create(document As Document, hostElement As Element, curveArray As IList(Of Curve), majorDirection As XYZ,
                                      areaReinforcementTypeId As ElementId, rebarBarTypeId As ElementId, rebarHookTypeId As ElementId) As AreaReinforcement
            Return New AreaReinforcement(document, hostElement.Id)
        End Function

        Friend Overrides ReadOnly Property HostElementId As ElementId
            Get
                Return m_HostId
            End Get
        End Property

        Public Function GetHostId() As ElementId
            Return m_HostId
        End Function
    End Class

    ''' <summary>Truss: the framing members it hosts.</summary>
    Public Class Truss
        Inherits Element
        Friend ReadOnly Members As New List(Of ElementId)

        Friend Sub New(document As Document)
            MyBase.New(document)
        End Sub

        ''' <summary>The truss hosting the element (InvalidElementId when none).</summary>
        Public Shared Function GetTrussMemberInfo(elem As Element) As TrussMemberInfo
            Dim host = elem.Document.AllElements.OfType(Of Truss)().FirstOrDefault(Function(t) t.Members.Contains(elem.Id))
            Return New TrussMemberInfo(If(host?.Id, ElementId.InvalidElementId))
        End Function
    End Class

    Public Class TrussMemberInfo
        Friend Sub New(hostTrussId As ElementId)
            Me.HostTrussId = hostTrussId
        End Sub

        Public ReadOnly Property HostTrussId As ElementId
    End Class

End Namespace
