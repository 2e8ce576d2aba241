Option Explicit On

Imports Autodesk.Revit.DB

''' <summary>
''' Data model of the EXR exchange file. Record arrays are 1-based (slot 0 unused). A record
''' carries the Revit element id and UniqueId it was exported from, and the GUID of the analysis
''' object; a Revit element the analysis program split ("meshed") gives several records with
''' the same identity. SaveAutoDeskModel and OpenAutoDeskModel are in modVer3File.vb.
''' </summary>
Module modVer3

    Friend Enum ColumnLineType
        Column = 1
        Beam = 2
        Brace = 3
    End Enum

    Friend Enum eRevitFrameType
        COLUMN = 1
        BEAM = 2
        BRACE = 3
    End Enum

    Friend Enum eReinforcementRebarHookOrientation
        Left = 0
        Right = 1
    End Enum

    ''' <summary>Identities of one record in Revit and in the analysis programs.</summary>
    Friend Structure StrGUIDS
        Public RevitGUID As String
        Public ETABSGUID As String
        Public SAP2000GUID As String
        Public SAFEGUID As String
        ''' <summary>GUID of the object in the program the model came from.</summary>
        Public OriginatingGUID As String
    End Structure

    Friend Structure rvtLevels
        Public ID As Integer
        Public Name As String
        Public Elevation As Double
        Public GUIDS As StrGUIDS
    End Structure

    ''' <summary>Rigid end zone of a line: from the joint (x1,y1,z1) to the member end (x2,y2,z2).</summary>
    Friend Structure rvtRigidLink
        Public alive As Boolean
        Public x1, y1, z1, x2, y2, z2 As Double

        ''' <summary>Joint to member end, or zero when there is no link.</summary>
        Public ReadOnly Property Offset As XYZ
            Get
                Return If(alive, New XYZ(x2 - x1, y2 - y1, z2 - z1), New XYZ(0, 0, 0))
            End Get
        End Property
    End Structure

    Friend Structure rvtSectionParameter
        Public Name As String
        Public DValue As Double
        Public LValue As Integer
    End Structure

    ''' <summary>Section or type of a line, wall or floor; Parameters and layers are 1-based.</summary>
    Friend Structure rvtSection
        Private m_Name As String
        Public ID As Integer
        Public Type As String
        Public MatNo As Integer
        Public NumberParameters As Integer
        Public Parameters() As rvtSectionParameter
        Public NumberLayers As Integer
        Public LayerMaterialID() As Integer
        Public LayerThickness() As Double

        ''' <summary>
        ''' isETABS gives the name fit for a Revit type name: the characters Revit refuses in names
        ''' become "-".
        ''' </summary>
        Public Property Name(Optional ByVal isETABS As Boolean = False) As String
            Get
                If Not isETABS OrElse m_Name Is Nothing Then Return m_Name
                Dim s As String = m_Name
                For Each c As Char In "\:{}[]|;<>?`~"
                    s = s.Replace(c, "-"c)
                Next
                Return s
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property
    End Structure

    ''' <summary>Frame member segment from end 1 (x1,y1,z1) to end 2 (x2,y2,z2).</summary>
    Friend Structure rvtLines
        Public ID As Integer
        Public Name As String
        Public ETABSUniqueName As String
        Public GUIDS As StrGUIDS
        Public LineType As ColumnLineType
        Public x1, y1, z1, x2, y2, z2 As Double
        Public OrientationAngle As Double
        Public ArcNo As Integer
        Public MatNo As Integer
        Public Section As rvtSection
        Public NumberAutoSections As Integer
        Public AutoSectionNames() As String
        Public AutoSections() As rvtSection
        Public IR() As Integer
        Public StartReleases As List(Of Integer)
        Public EndReleases As List(Of Integer)
        Public RigidLinkI As rvtRigidLink
        Public RigidLinkJ As rvtRigidLink
        Public CamberSize As Double
        Public NumberOfstuds As Double
        Public MaximumShearI As Double
        Public MaximumShearJ As Double

        Public ReadOnly Property NodePoint1 As XYZ
            Get
                Return New XYZ(x1, y1, z1)
            End Get
        End Property

        Public ReadOnly Property NodePoint2 As XYZ
            Get
                Return New XYZ(x2, y2, z2)
            End Get
        End Property

        ''' <summary>Member end 1 after its rigid link.</summary>
        Public ReadOnly Property OffsetPoint1 As XYZ
            Get
                Return NodePoint1.Add(RigidLinkI.Offset)
            End Get
        End Property

        Public ReadOnly Property OffsetPoint2 As XYZ
            Get
                Return NodePoint2.Add(RigidLinkJ.Offset)
            End Get
        End Property

        ''' <summary>End 1 moved by the plan (X, Y) part of its rigid link only.</summary>
        Public ReadOnly Property PlanOffsetPoint1 As XYZ
            Get
                Return New XYZ(x1 + RigidLinkI.Offset.X, y1 + RigidLinkI.Offset.Y, z1)
            End Get
        End Property

        Public ReadOnly Property PlanOffsetPoint2 As XYZ
            Get
                Return New XYZ(x2 + RigidLinkJ.Offset.X, y2 + RigidLinkJ.Offset.Y, z2)
            End Get
        End Property

        ''' <summary>True when p lies on the segment between the two nodes, within 0.01 ft.</summary>
        Public Function IsWithinEnvelope(ByVal p As XYZ) As Boolean
            Dim dx As Double = x2 - x1, dy As Double = y2 - y1, dz As Double = z2 - z1
            Dim l2 As Double = dx * dx + dy * dy + dz * dz
            Dim t As Double = If(l2 = 0, 0, ((p.X - x1) * dx + (p.Y - y1) * dy + (p.Z - z1) * dz) / l2)
            t = Math.Max(0, Math.Min(1, t))
            Return p.DistanceTo(New XYZ(x1 + t * dx, y1 + t * dy, z1 + t * dz)) <= 0.01
        End Function
    End Structure

    ''' <summary>One boundary loop; points and arc numbers 1-based.</summary>
    Friend Structure rvtPlaneArea
        Public NumberPoints As Integer
        Public Ptx() As Double
        Public Pty() As Double
        Public Ptz() As Double
        Public arcNo() As Integer
    End Structure

    ''' <summary>Wall, or a wall opening when isOpeningProp.</summary>
    Friend Structure rvtWalls
        Public ID As Integer
        Public Name As String
        Public GUIDS As StrGUIDS
        Public Section As rvtSection
        Public Thickness As Double
        Public MatNo As Integer
        Public NumberPoints As Integer
        Public X() As Double
        Public y() As Double
        Public z() As Double
        Public NumberAreas As Integer
        Public Areas() As rvtPlaneArea
        Public isFooting As Boolean
        Public isOpeningProp As Boolean
        Public isRectangularWall As Boolean
        Public isArcWall As Boolean
        Public isVerticalWall As Boolean
        Public lowestArcNo As Integer
        Public rectangularWallStartPoint As XYZ
        Public rectangularWallEndPoint As XYZ
    End Structure

    ''' <summary>Floor, floor opening (IsOpening) or footing.</summary>
    Friend Structure rvtFloors
        Public ID As Integer
        Public Name As String
        Public GUIDS As StrGUIDS
        Public Section As rvtSection
        Public Thickness As Double
        Public TotalThickness As Double
        Public MatNo As Integer
        Public isDeck As Boolean
        Public IsOpening As Boolean
        Public IsSloped As Boolean
        Public Length As Double
        Public Width As Double
        Public Depth As Double
        Public NumberPoints As Integer
        Public X() As Double
        Public Y() As Double
        Public Z() As Double
        Public NumberAreas As Integer
        Public Areas() As rvtPlaneArea

        Public ReadOnly Property FirstArea As rvtPlaneArea
            Get
                If NumberAreas < 1 Then Return New rvtPlaneArea
                Return Areas(1)
            End Get
        End Property
    End Structure

    ''' <summary>Arc from the start to the end point, counterclockwise about the normal.</summary>
    Friend Structure rvtArcs
        Public ID As Integer
        Public Name As String
        Public radius As Double
        Public centerX, centerY, centerZ As Double
        Public startPtX, startPtY, startPtZ As Double
        Public endPtX, endPtY, endPtZ As Double
        Public normalX, normalY, normalZ As Double
        Public ClockWise As Boolean
        Public WallIDNo As Integer

        Public ReadOnly Property CenterPoint As XYZ
            Get
                Return New XYZ(centerX, centerY, centerZ)
            End Get
        End Property

        Public ReadOnly Property StartPoint As XYZ
            Get
                Return New XYZ(startPtX, startPtY, startPtZ)
            End Get
        End Property

        Public ReadOnly Property EndPoint As XYZ
            Get
                Return New XYZ(endPtX, endPtY, endPtZ)
            End Get
        End Property

        ''' <summary>Middle of the arc; a full circle (start = end) gives the opposite point.</summary>
        Public ReadOnly Property IntermediatePoint As XYZ
            Get
                Dim nl As Double = Math.Sqrt(normalX * normalX + normalY * normalY + normalZ * normalZ)
                Dim nx As Double = normalX / nl, ny As Double = normalY / nl, nz As Double = normalZ / nl
                Dim sx As Double = startPtX - centerX, sy As Double = startPtY - centerY, sz As Double = startPtZ - centerZ
                Dim ex As Double = endPtX - centerX, ey As Double = endPtY - centerY, ez As Double = endPtZ - centerZ
                Dim sinA As Double = nx * (sy * ez - sz * ey) + ny * (sz * ex - sx * ez) + nz * (sx * ey - sy * ex)
                Dim angle As Double = Math.Atan2(sinA, sx * ex + sy * ey + sz * ez)
                If angle <= 0.000000001 Then angle += 2 * Math.PI
                Dim c As Double = Math.Cos(angle / 2), s As Double = Math.Sin(angle / 2)
                Return New XYZ(centerX + sx * c + (ny * sz - nz * sy) * s,
                               centerY + sy * c + (nz * sx - nx * sz) * s,
                               centerZ + sz * c + (nx * sy - ny * sx) * s)
            End Get
        End Property
    End Structure

    Friend Structure rvtGrids
        Public ID As Integer
        Public Name As String
        Public GUIDS As StrGUIDS
        Public IsCurved As Byte
        Public arcNo As Integer
        Public StartPointX, StartPointY, StartPointZ As Double
        Public EndPointX, EndPointY, EndPointZ As Double
    End Structure

    Friend Structure rvtLoadCases
        Public ID As Integer
        Public Name As String
        Public GUIDS As StrGUIDS
        ''' <summary>Load nature code (see ConvertLoadNatureNameToInteger).</summary>
        Public Category As Integer
    End Structure

    ''' <summary>Combination of NumberLoadCases cases by name with their factors (1-based).</summary>
    Friend Structure rvtLoadCombos
        Public ID As Integer
        Public Name As String
        Public GUIDS As StrGUIDS
        Public NumberLoadCases As Integer
        Public LoadCases() As String
        Public Factors() As Double
        Public state As Integer
    End Structure

    Friend Structure rvtPointLoads
        Public ID As Integer
        Public GUIDS As StrGUIDS
        Public LoadCaseName As String
        Public X, Y, Z As Double
        Public Fx, Fy, Fz, Mx, myy, Mz As Double
    End Structure

    Friend Structure rvtLineLoads
        Public ID As Integer
        Public GUIDS As StrGUIDS
        Public LoadCaseName As String
        Public xi, yi, zi, xj, yj, zj As Double
        Public Fxi, Fyi, Fzi, Mxi, Myi, Mzi As Double
        Public Fxj, Fyj, Fzj, Mxj, Myj, Mzj As Double
    End Structure

    Friend Structure rvtAreaLoads
        Public ID As Integer
        Public GUIDS As StrGUIDS
        Public LoadCaseName As String
        Public area As Double
        Public NumberCurvePoints As Integer
        Public CurvePointX() As Double
        Public CurvePointY() As Double
        Public CurvePointz() As Double
        Public forceX() As Integer
        Public forceY() As Integer
        Public forceZ() As Integer
        Public NumberRefPoints As Integer
        Public RefPointX() As Double
        Public RefPointY() As Double
        Public RefPointZ() As Double
        Public Force1x, Force1y, Force1z As Double
        Public Force2x, Force2y, Force2z As Double
        Public Force3x, Force3y, Force3z As Double
        Public LoadX, LoadY, LoadZ As Double
    End Structure

    ''' <summary>Material; the direction-dependent values are 1-based (1 to 3).</summary>
    Friend Structure rvtMaterials
        Public ID As Integer
        Public GUIDS As StrGUIDS
        Public MaterialName As String
        Public MaterialType As Integer
        Public Behaviour As Integer
        Public YoungsModulus() As Double
        Public PoissonModulus() As Double
        Public ShearModulus() As Double
        Public ThermalExpCoeff() As Double
        Public UnitWeight As Double
        Public DampingRatio As Double
        Public BendingReinforcement As Double
        Public ShearReinforcement As Double
        Public ConcreteCompression As Double
        Public ConcreteLightWeight As Integer
        Public ConcreteShearStrengthReduction As Double
        Public SteelMinimumYieldStress As Double
        Public SteelMinimumTensileStrength As Double
        Public SteelReductionFactor As Double
        Public ResistanceCalcStrength As Double

        Public Sub Initialize()
            ReDim YoungsModulus(3)
            ReDim PoissonModulus(3)
            ReDim ShearModulus(3)
            ReDim ThermalExpCoeff(3)
        End Sub
    End Structure

    Friend Structure rvtRebarHook
        Public HookTypeFamilyName As String
        Public HookOrientation As eReinforcementRebarHookOrientation
    End Structure

    ''' <summary>Coordinates are 1-based, three per curve point.</summary>
    Friend Structure rvtFrameRebarInfoLongitudinalLayer
        Public BarTypeFamilyName As String
        Public CoverFromTop As Double
        Public StartOffsetDistance_FromStartFace As Double
        Public EndOffsetDistance_FromStartFace As Double
        Public NumberOfBars As Integer
        Public Spacing As Double
        Public NormalCoords() As Double
        Public UseCurves As Boolean
        Public NumberOfCurvePts As Integer
        Public CurveCoords() As Double
        Public IsClosed As Boolean
        Public StartHook As rvtRebarHook
        Public EndHook As rvtRebarHook
    End Structure

    Friend Structure rvtFrameRebarInfoTransverseLayer
        Public BarTypeFamilyName As String
        Public Cover As Double
        Public StartOffsetDistance_FromStartFace As Double
        Public EndOffsetDistance_FromStartFace As Double
        Public NumberOfBars As Integer
        Public Spacing As Double
        Public UseCurves As Boolean
        Public NumberOfCurvePts As Integer
        Public CurveCoords() As Double
        Public IsClosed As Boolean
        Public StartHook As rvtRebarHook
        Public EndHook As rvtRebarHook
    End Structure

    Friend Structure rvtFrameRebarLongitudinalRegion
        Public NumberOfLayers As Integer
        Public LongitudinalRebarLayers() As rvtFrameRebarInfoLongitudinalLayer
    End Structure

    Friend Structure rvtFrameRebarTransverseRegion
        Public NumberOfLayers As Integer
        Public TransverseRebarLayers() As rvtFrameRebarInfoTransverseLayer
    End Structure

    ''' <summary>Reinforcement of one frame element, in 1-based regions of 1-based layers.</summary>
    Friend Structure rvtFrameRebarInfo
        Public GUIDS As StrGUIDS
        Public NumberOfLongitudinalRebarRegions As Integer
        Public LongitudinalRebars() As rvtFrameRebarLongitudinalRegion
        Public NumberOfTransverseRebarRegions As Integer
        Public TransverseRebars() As rvtFrameRebarTransverseRegion
    End Structure

    Friend Structure rvtFloorRebarLayer
        Public BarTypeFamilyName As String
        Public IsExist As Boolean
        Public Spacing As Double
        Public NumberOfBars As Integer
        Public Cover As Double
    End Structure

    Friend Structure rvtFloorRebarInfo
        Public GUIDS As StrGUIDS
        Public TopLayerDir1, TopLayerDir2, BotLayerDir1, BotLayerDir2 As rvtFloorRebarLayer

        Public Sub Initialize()
            GUIDS = New StrGUIDS
            TopLayerDir1 = New rvtFloorRebarLayer
            TopLayerDir2 = New rvtFloorRebarLayer
            BotLayerDir1 = New rvtFloorRebarLayer
            BotLayerDir2 = New rvtFloorRebarLayer
        End Sub
    End Structure

    Friend Structure rvtWallRebarInfo
        Public GUIDS As StrGUIDS

        Public Sub Initialize()
            GUIDS = New StrGUIDS
        End Sub
    End Structure

    ''' <summary>Bounding box of an opening or area.</summary>
    Friend Structure udtObjectLimit
        Public xmin, xmax, ymin, ymax, zmin, zmax As Double

        ''' <summary>Empty box: every min above every max, so any point widens it.</summary>
        Public Sub initialize()
            xmin = Double.MaxValue : ymin = Double.MaxValue : zmin = Double.MaxValue
            xmax = Double.MinValue : ymax = Double.MinValue : zmax = Double.MinValue
        End Sub
    End Structure

    ''' <summary>The model records one Revit element was meshed into, and the one the user picked (0: none).</summary>
    Friend Structure strMappingObject
        Public ETABSIndices As List(Of Integer)
        Public ETABSSelectedindex As Integer

        Public Sub New(ByVal indices As List(Of Integer))
            ETABSIndices = indices
            ETABSSelectedindex = 0
        End Sub
    End Structure

    Friend Structure PairDoubles
        Public w As Double
        Public d As Double
    End Structure

    ''' <summary>Loads with no component above this are zero (the import's own threshold).</summary>
    Private Const dZeroLoad As Double = 0.00000068521779647661

    ''' <summary>
    ''' A record stands for a Revit element when its UniqueId or analysis GUID matches; files before
    ''' version 5 also match by element id.
    ''' </summary>
    Private Function SameObject(ByVal g As StrGUIDS, ByVal id As Integer, ByVal revitId As Integer, ByVal uniqueId As String,
                                ByVal guid As String, ByVal versionNo As Integer) As Boolean
        If Not String.IsNullOrEmpty(uniqueId) AndAlso g.RevitGUID = uniqueId Then Return True
        If Not String.IsNullOrEmpty(guid) AndAlso (g.OriginatingGUID = guid OrElse g.ETABSGUID = guid) Then Return True
        Return versionNo < 5 AndAlso revitId > 0 AndAlso id = revitId
    End Function

    ''' <summary>Indices 1 to n passing test, or Nothing when none does.</summary>
    Private Function Matches(ByVal n As Integer, ByVal test As Func(Of Integer, Boolean)) As List(Of Integer)
        Dim found As New List(Of Integer)
        For i As Integer = 1 To n
            If test(i) Then found.Add(i)
        Next
        Return If(found.Count = 0, Nothing, found)
    End Function

    ''' <summary>A 1-based copy of items 1 to n.</summary>
    Private Function CopyOf(Of T)(ByVal n As Integer, ByVal items As T()) As T()
        Dim a(Math.Max(n, 0)) As T
        If n > 0 Then Array.Copy(items, a, n + 1)
        Return a
    End Function

    ''' <summary>Nature code of a load case name of the model, 0 when unknown.</summary>
    Private Function CaseNature(ByVal cases As rvtLoadCases(), ByVal byName As Dictionary(Of String, Integer), ByVal name As String) As Integer
        If name Is Nothing OrElse byName Is Nothing OrElse Not byName.ContainsKey(name) Then Return 0
        Return cases(byName(name)).Category
    End Function

    ''' <summary>True when a load of the given case suits a Revit load of this nature name.</summary>
    Private Function SameNature(ByVal caseCode As Integer, ByVal loadNature As String) As Boolean
        Dim code As Integer = If(String.IsNullOrEmpty(loadNature), 0, ConvertLoadNatureNameToInteger(loadNature))
        Return code = 0 OrElse caseCode = 0 OrElse caseCode = code
    End Function

    ''' <summary>Largest magnitude of line load component c (0 Fx, 1 Fy, 2 Fz, 3 Mx, 4 My, 5 Mz) over both ends.</summary>
    Private Function LineLoadComponent(ByVal l As rvtLineLoads, ByVal c As Integer) As Double
        Dim i() As Double = {l.Fxi, l.Fyi, l.Fzi, l.Mxi, l.Myi, l.Mzi}
        Dim j() As Double = {l.Fxj, l.Fyj, l.Fzj, l.Mxj, l.Myj, l.Mzj}
        Return Math.Max(Math.Abs(i(c)), Math.Abs(j(c)))
    End Function

    ''' <summary>
    ''' The whole model. The Set* routines copy the export arrays (items 1 to n) in; the look-ups serve
    ''' the update import.
    ''' </summary>
    Friend Structure S_AutoDeskModel
        Public VersionNo As Integer
        Public Version As String
        Public IsRevitModelAvailable As Boolean
        Public ModelAvailable As Boolean
        Public IsUpdatingETABSModel As Boolean
        Public SelectedObjectsOnly As Boolean
        Public RevitProjectForceDut As DisplayUnitType
        Public RevitProjectTitle As String

        Public NumberRevitLevels As Integer
        Public RevitLevels() As rvtLevels
        Public NumberRevitLines As Integer
        Public RevitLines() As rvtLines
        Public NumberRevitWalls As Integer
        Public RevitWalls() As rvtWalls
        Public NumberRevitGrids As Integer
        Public RevitGrids() As rvtGrids
        Public NumberRevitFloors As Integer
        Public RevitFloors() As rvtFloors
        Public NumberRevitFootings As Integer
        Public RevitFootings() As rvtFloors
        Public NumberRevitArcs As Integer
        Public RevitArcs() As rvtArcs
        Public NumberRevitMaterials As Integer
        Public RevitMaterials() As rvtMaterials
        Public NumberRevitLoadCases As Integer
        Public RevitLoadCases() As rvtLoadCases
        Public NumberRevitLoadCombos As Integer
        Public RevitLoadCombos() As rvtLoadCombos
        Public NumberRevitPointLoads As Integer
        Public RevitPointLoads() As rvtPointLoads
        Public NumberRevitLineLoads As Integer
        Public RevitLineLoads() As rvtLineLoads
        Public NumberRevitAreaLoads As Integer
        Public RevitAreaLoads() As rvtAreaLoads
        Public NumberRevitFrameRebarInfo As Integer
        Public RevitFrameRebarInfo() As rvtFrameRebarInfo
        Public NumberRevitFloorRebarInfo As Integer
        Public RevitFloorRebarInfo() As rvtFloorRebarInfo
        Public NumberRevitWallRebarInfo As Integer
        Public RevitWallRebarInfo() As rvtWallRebarInfo

        ''' <summary>UniqueIds of Revit elements the analysis program erased.</summary>
        Public deletedLinesUniqueIds As HashSet(Of String)
        Public deletedWallsUniqueIds As HashSet(Of String)
        Public deletedFloorsUniqueIds As HashSet(Of String)
        Public deletedPointLoadsUniqueIds As HashSet(Of String)
        Public deletedLineLoadsUniqueIds As HashSet(Of String)
        Public deletedAreaLoadsUniqueIds As HashSet(Of String)

        ''' <summary>Case and combination names to their indices (kept by SetRevitLoadCases/Combos).</summary>
        Public rvtLoadCaseNamesToIndices As Dictionary(Of String, Integer)
        Public rvtLoadComboNamesToIndices As Dictionary(Of String, Integer)

        ''' <summary>Revit ids of the objects the new-model import creates (import work arrays).</summary>
        Public StoryObjectNo() As Integer
        Public LoadCaseObjectNo() As Integer
        Public LoadComboObjectNo() As Integer
        Public PointLoadObjectNo() As Integer
        Public LineLoadObjectNo() As Integer
        Public AreaLoadObjectNo() As Integer

        ''' <summary>Empties the model; the force unit defaults to kips.</summary>
        Public Sub Initialize()
            VersionNo = 0 : Version = "" : RevitProjectTitle = ""
            IsRevitModelAvailable = False : ModelAvailable = False : IsUpdatingETABSModel = False : SelectedObjectsOnly = False
            RevitProjectForceDut = DisplayUnitType.DUT_KIPS
            NumberRevitLevels = 0 : RevitLevels = CopyOf(Of rvtLevels)(0, Nothing)
            NumberRevitLines = 0 : RevitLines = CopyOf(Of rvtLines)(0, Nothing)
            NumberRevitWalls = 0 : RevitWalls = CopyOf(Of rvtWalls)(0, Nothing)
            NumberRevitGrids = 0 : RevitGrids = CopyOf(Of rvtGrids)(0, Nothing)
            NumberRevitFloors = 0 : RevitFloors = CopyOf(Of rvtFloors)(0, Nothing)
            NumberRevitFootings = 0 : RevitFootings = CopyOf(Of rvtFloors)(0, Nothing)
            NumberRevitArcs = 0 : RevitArcs = CopyOf(Of rvtArcs)(0, Nothing)
            NumberRevitMaterials = 0 : RevitMaterials = CopyOf(Of rvtMaterials)(0, Nothing)
            SetRevitLoadCases(0, Nothing)
            SetRevitLoadCombos(0, Nothing)
            NumberRevitPointLoads = 0 : RevitPointLoads = CopyOf(Of rvtPointLoads)(0, Nothing)
            NumberRevitLineLoads = 0 : RevitLineLoads = CopyOf(Of rvtLineLoads)(0, Nothing)
            NumberRevitAreaLoads = 0 : RevitAreaLoads = CopyOf(Of rvtAreaLoads)(0, Nothing)
            NumberRevitFrameRebarInfo = 0 : RevitFrameRebarInfo = CopyOf(Of rvtFrameRebarInfo)(0, Nothing)
            NumberRevitFloorRebarInfo = 0 : RevitFloorRebarInfo = CopyOf(Of rvtFloorRebarInfo)(0, Nothing)
            NumberRevitWallRebarInfo = 0 : RevitWallRebarInfo = CopyOf(Of rvtWallRebarInfo)(0, Nothing)
            deletedLinesUniqueIds = New HashSet(Of String)
            deletedWallsUniqueIds = New HashSet(Of String)
            deletedFloorsUniqueIds = New HashSet(Of String)
            deletedPointLoadsUniqueIds = New HashSet(Of String)
            deletedLineLoadsUniqueIds = New HashSet(Of String)
            deletedAreaLoadsUniqueIds = New HashSet(Of String)
        End Sub

#Region "Set from the export arrays"

        ''' <summary>Also stores the project's force display unit and title.</summary>
        Public Sub SetRevitLevels(ByVal n As Integer, ByVal items As rvtLevels(), ByVal forceDut As DisplayUnitType, ByVal projectTitle As String)
            NumberRevitLevels = n : RevitLevels = CopyOf(n, items)
            RevitProjectForceDut = forceDut
            RevitProjectTitle = projectTitle
        End Sub

        ''' <summary>Also takes the frame reinforcement the export gathered (modExport).</summary>
        Public Sub SetRevitLines(ByVal n As Integer, ByVal items As rvtLines())
            NumberRevitLines = n : RevitLines = CopyOf(n, items)
            NumberRevitFrameRebarInfo = NumberRevitProjectFrameInfos
            RevitFrameRebarInfo = CopyOf(NumberRevitProjectFrameInfos, RevitProjectFrameRebarInfo)
        End Sub

        ''' <summary>Also takes the wall reinforcement the export gathered (modExport).</summary>
        Public Sub SetRevitWalls(ByVal n As Integer, ByVal items As rvtWalls())
            NumberRevitWalls = n : RevitWalls = CopyOf(n, items)
            NumberRevitWallRebarInfo = NumberRevitProjectWallReinforcements
            RevitWallRebarInfo = CopyOf(NumberRevitProjectWallReinforcements, RevitProjectWallRebarInfo)
        End Sub

        Public Sub SetRevitGrids(ByVal n As Integer, ByVal items As rvtGrids())
            NumberRevitGrids = n : RevitGrids = CopyOf(n, items)
        End Sub

        ''' <summary>Also takes the floor reinforcement the export gathered (modExport).</summary>
        Public Sub SetRevitFloors(ByVal n As Integer, ByVal items As rvtFloors())
            NumberRevitFloors = n : RevitFloors = CopyOf(n, items)
            NumberRevitFloorRebarInfo = NumberRevitProjectFloorInfos
            RevitFloorRebarInfo = CopyOf(NumberRevitProjectFloorInfos, RevitProjectFloorRebarInfo)
        End Sub

        Public Sub SetRevitFootings(ByVal n As Integer, ByVal items As rvtFloors())
            NumberRevitFootings = n : RevitFootings = CopyOf(n, items)
        End Sub

        Public Sub SetRevitArcs(ByVal n As Integer, ByVal items As rvtArcs())
            NumberRevitArcs = n : RevitArcs = CopyOf(n, items)
        End Sub

        Public Sub SetRevitMaterials(ByVal n As Integer, ByVal items As rvtMaterials())
            NumberRevitMaterials = n : RevitMaterials = CopyOf(n, items)
        End Sub

        ''' <summary>Also indexes the cases by name (the first of equal names wins).</summary>
        Public Sub SetRevitLoadCases(ByVal n As Integer, ByVal items As rvtLoadCases())
            NumberRevitLoadCases = n : RevitLoadCases = CopyOf(n, items)
            rvtLoadCaseNamesToIndices = New Dictionary(Of String, Integer)
            For i As Integer = 1 To n
                If RevitLoadCases(i).Name IsNot Nothing AndAlso Not rvtLoadCaseNamesToIndices.ContainsKey(RevitLoadCases(i).Name) Then rvtLoadCaseNamesToIndices.Add(RevitLoadCases(i).Name, i)
            Next
        End Sub

        ''' <summary>Also indexes the combinations by name (the first of equal names wins).</summary>
        Public Sub SetRevitLoadCombos(ByVal n As Integer, ByVal items As rvtLoadCombos())
            NumberRevitLoadCombos = n : RevitLoadCombos = CopyOf(n, items)
            rvtLoadComboNamesToIndices = New Dictionary(Of String, Integer)
            For i As Integer = 1 To n
                If RevitLoadCombos(i).Name IsNot Nothing AndAlso Not rvtLoadComboNamesToIndices.ContainsKey(RevitLoadCombos(i).Name) Then rvtLoadComboNamesToIndices.Add(RevitLoadCombos(i).Name, i)
            Next
        End Sub

        Public Sub SetRevitPointLoads(ByVal n As Integer, ByVal items As rvtPointLoads())
            NumberRevitPointLoads = n : RevitPointLoads = CopyOf(n, items)
        End Sub

        Public Sub SetRevitLineLoads(ByVal n As Integer, ByVal items As rvtLineLoads())
            NumberRevitLineLoads = n : RevitLineLoads = CopyOf(n, items)
        End Sub

        Public Sub SetRevitAreaLoads(ByVal n As Integer, ByVal items As rvtAreaLoads())
            NumberRevitAreaLoads = n : RevitAreaLoads = CopyOf(n, items)
        End Sub

#End Region

#Region "Update import look-ups"

        ''' <summary>Lines of the element (of lineType, any type for 0), or Nothing.</summary>
        Public Function FindMeshedLines(ByVal revitId As Integer, ByVal uniqueId As String, ByVal guid As String, ByVal lineType As Integer) As List(Of Integer)
            Dim a As rvtLines() = RevitLines, v As Integer = VersionNo
            Return Matches(NumberRevitLines, Function(i) (lineType <= 0 OrElse a(i).LineType = lineType) AndAlso SameObject(a(i).GUIDS, a(i).ID, revitId, uniqueId, guid, v))
        End Function

        ''' <summary>Floors (not openings) of the element, or Nothing.</summary>
        Public Function FindMeshedFloors(ByVal revitId As Integer, ByVal uniqueId As String, ByVal guid As String) As List(Of Integer)
            Dim a As rvtFloors() = RevitFloors, v As Integer = VersionNo
            Return Matches(NumberRevitFloors, Function(i) Not a(i).IsOpening AndAlso SameObject(a(i).GUIDS, a(i).ID, revitId, uniqueId, guid, v))
        End Function

        ''' <summary>Walls (not openings) of the element, or Nothing.</summary>
        Public Function FindMeshedWalls(ByVal revitId As Integer, ByVal uniqueId As String, ByVal guid As String) As List(Of Integer)
            Dim a As rvtWalls() = RevitWalls, v As Integer = VersionNo
            Return Matches(NumberRevitWalls, Function(i) Not a(i).isOpeningProp AndAlso SameObject(a(i).GUIDS, a(i).ID, revitId, uniqueId, guid, v))
        End Function

        ''' <summary>
        ''' First line of a Revit frame element (for a column its lowest one), 0 if none. With no line,
        ''' a floor of the element makes it a precast slab (isPrecastSlab) and its floor index is
        ''' returned. wasMeshed: several lines; wasPrecastSlab: the line has a precast slab section.
        ''' </summary>
        Public Function GetRevitLineIndex(ByVal revitId As Integer, ByVal uniqueId As String, ByVal guid As String, ByRef wasMeshed As Boolean,
                                          ByRef isPrecastSlab As Boolean, ByRef wasPrecastSlab As Boolean) As Integer
            Dim found As List(Of Integer) = FindMeshedLines(revitId, uniqueId, guid, 0)
            If found Is Nothing Then
                found = FindMeshedFloors(revitId, uniqueId, guid)
                isPrecastSlab = found IsNot Nothing
                Return If(isPrecastSlab, found(0), 0)
            End If
            wasMeshed = found.Count > 1
            Dim first As Integer = found(0)
            For Each i As Integer In found
                If RevitLines(i).LineType = ColumnLineType.Column AndAlso Math.Min(RevitLines(i).z1, RevitLines(i).z2) < Math.Min(RevitLines(first).z1, RevitLines(first).z2) Then first = i
            Next
            Select Case UCase(RevitLines(first).Section.Type)
                Case "PRECAST-SOLID FLAT SLAB", "PRECAST-DOUBLE TEE", "PRECAST-CONCRETE DOUBLE TEES", "PRECAST-SINGLE TEE"
                    wasPrecastSlab = True
            End Select
            Return first
        End Function

        ''' <summary>
        ''' The column lines of one physical column from lineNo upwards: lines of the same Revit
        ''' element (as in SameObject) joined end to end. Nothing unless lineNo is a column line at the bottom of its
        ''' stack. The records hold no splice, so both splice heights are 0.
        ''' </summary>
        Public Function GetPhysicalColumn(ByVal lineNo As Integer, ByRef bottomSpliceHeight As Double, ByRef topSpliceHeight As Double) As List(Of Integer)
            bottomSpliceHeight = 0 : topSpliceHeight = 0
            If lineNo < 1 OrElse lineNo > NumberRevitLines OrElse RevitLines(lineNo).LineType <> ColumnLineType.Column Then Return Nothing
            If NextColumnLine(lineNo, False) > 0 Then Return Nothing
            Dim stack As New List(Of Integer) From {lineNo}
            Dim k As Integer = NextColumnLine(lineNo, True)
            While k > 0 AndAlso Not stack.Contains(k)
                stack.Add(k)
                k = NextColumnLine(k, True)
            End While
            Return stack
        End Function

        ''' <summary>Column line of the same element starting at the top (up) or ending at the bottom of line i; 0 if none.</summary>
        Private Function NextColumnLine(ByVal i As Integer, ByVal up As Boolean) As Integer
            Dim li As rvtLines = RevitLines(i)
            Dim p As XYZ = If((li.z2 >= li.z1) = up, li.NodePoint2, li.NodePoint1)
            For j As Integer = 1 To NumberRevitLines
                Dim lj As rvtLines = RevitLines(j)
                If j = i OrElse lj.LineType <> ColumnLineType.Column Then Continue For
                If Not ((Not String.IsNullOrEmpty(li.GUIDS.RevitGUID) AndAlso lj.GUIDS.RevitGUID = li.GUIDS.RevitGUID) OrElse
                        (Not String.IsNullOrEmpty(li.GUIDS.OriginatingGUID) AndAlso lj.GUIDS.OriginatingGUID = li.GUIDS.OriginatingGUID) OrElse
                        (VersionNo < 5 AndAlso li.ID > 0 AndAlso lj.ID = li.ID)) Then Continue For
                Dim q As XYZ = If((lj.z2 >= lj.z1) = up, lj.NodePoint1, lj.NodePoint2)
                If p.DistanceTo(q) <= 0.01 Then Return j
            Next
            Return 0
        End Function

        ''' <summary>First wall of the element, 0 if none; foundMainCounterpart when it was meshed into several.</summary>
        Public Function GetRevitWallIndex(ByVal revitId As Integer, ByVal uniqueId As String, ByVal guid As String, ByRef foundMainCounterpart As Boolean) As Integer
            Dim found As List(Of Integer) = FindMeshedWalls(revitId, uniqueId, guid)
            If found Is Nothing Then Return 0
            foundMainCounterpart = found.Count > 1
            Return found(0)
        End Function

        ''' <summary>First floor of the element, 0 if none; foundMainCounterpart when it was meshed into several.</summary>
        Public Function GetRevitFloorIndex(ByVal revitId As Integer, ByVal uniqueId As String, ByVal guid As String, ByRef foundMainCounterpart As Boolean) As Integer
            Dim found As List(Of Integer) = FindMeshedFloors(revitId, uniqueId, guid)
            If found Is Nothing Then Return 0
            foundMainCounterpart = found.Count > 1
            Return found(0)
        End Function

        ''' <summary>Index in RevitWalls of the wall opening, 0 if none.</summary>
        Public Function GetRevitWallOpeningIndex(ByVal revitId As Integer, ByVal uniqueId As String, ByVal guid As String) As Integer
            Dim a As rvtWalls() = RevitWalls, v As Integer = VersionNo
            Dim found As List(Of Integer) = Matches(NumberRevitWalls, Function(i) a(i).isOpeningProp AndAlso SameObject(a(i).GUIDS, a(i).ID, revitId, uniqueId, guid, v))
            Return If(found Is Nothing, 0, found(0))
        End Function

        ''' <summary>Indices in RevitFloors of the floor opening, or Nothing.</summary>
        Public Function GetRevitFloorOpeningIndices(ByVal revitId As Integer, ByVal uniqueId As String, ByVal guid As String) As List(Of Integer)
            Dim a As rvtFloors() = RevitFloors, v As Integer = VersionNo
            Return Matches(NumberRevitFloors, Function(i) a(i).IsOpening AndAlso SameObject(a(i).GUIDS, a(i).ID, revitId, uniqueId, guid, v))
        End Function

        ''' <summary>First point load of the element with a case of this load nature, 0 if none.</summary>
        Public Function GetRevitPointLoadIndex(ByVal revitId As Integer, ByVal uniqueId As String, ByVal loadNature As String) As Integer
            Dim a As rvtPointLoads() = RevitPointLoads, v As Integer = VersionNo, c As rvtLoadCases() = RevitLoadCases, d = rvtLoadCaseNamesToIndices
            Dim found As List(Of Integer) = Matches(NumberRevitPointLoads, Function(i) SameObject(a(i).GUIDS, a(i).ID, revitId, uniqueId, Nothing, v) AndAlso SameNature(CaseNature(c, d, a(i).LoadCaseName), loadNature))
            Return If(found Is Nothing, 0, found(0))
        End Function

        ''' <summary>Line loads of the element with a case of this load nature, or Nothing.</summary>
        Public Function GetRevitLineLoadIndices(ByVal revitId As Integer, ByVal uniqueId As String, ByVal loadNature As String) As List(Of Integer)
            Dim a As rvtLineLoads() = RevitLineLoads, v As Integer = VersionNo, c As rvtLoadCases() = RevitLoadCases, d = rvtLoadCaseNamesToIndices
            Return Matches(NumberRevitLineLoads, Function(i) SameObject(a(i).GUIDS, a(i).ID, revitId, uniqueId, Nothing, v) AndAlso SameNature(CaseNature(c, d, a(i).LoadCaseName), loadNature))
        End Function

        ''' <summary>Area loads of the element; guid is its reference name (analysis GUID). Nothing if none.</summary>
        Public Function GetRevitAreaLoadIndices(ByVal revitId As Integer, ByVal uniqueId As String, ByVal guid As String) As List(Of Integer)
            Dim a As rvtAreaLoads() = RevitAreaLoads, v As Integer = VersionNo
            Return Matches(NumberRevitAreaLoads, Function(i) SameObject(a(i).GUIDS, a(i).ID, revitId, uniqueId, guid, v))
        End Function

        ''' <summary>The element has no record (index 0) and the analysis program erased it.</summary>
        Public Function wasLineErased(ByVal index As Integer, ByVal revitId As Integer, ByVal uniqueId As String, ByVal guid As String) As Boolean
            Return index = 0 AndAlso IsIn(deletedLinesUniqueIds, uniqueId, guid)
        End Function

        ''' <summary>The element has no record (index 0) and the analysis program erased it.</summary>
        Public Function wasWallErased(ByVal index As Integer, ByVal revitId As Integer, ByVal uniqueId As String, ByVal guid As String) As Boolean
            Return index = 0 AndAlso IsIn(deletedWallsUniqueIds, uniqueId, guid)
        End Function

        ''' <summary>The element has no record (index 0) and the analysis program erased it.</summary>
        Public Function wasFloorErased(ByVal index As Integer, ByVal revitId As Integer, ByVal uniqueId As String, ByVal guid As String) As Boolean
            Return index = 0 AndAlso IsIn(deletedFloorsUniqueIds, uniqueId, guid)
        End Function

        ''' <summary>The opening has no record and the analysis program erased it.</summary>
        Public Function wasFloorOpeningErased(ByVal uniqueId As String, ByVal guid As String) As Boolean
            Return GetRevitFloorOpeningIndices(0, uniqueId, guid) Is Nothing AndAlso IsIn(deletedFloorsUniqueIds, uniqueId, guid)
        End Function

        Public Function wasPointLoadErased(ByVal index As Integer, ByVal uniqueId As String, ByVal loadNature As String) As Boolean
            Return IsIn(deletedPointLoadsUniqueIds, uniqueId, Nothing)
        End Function

        ''' <summary>
        ''' A line load component is erased when the load was erased or all its records have the
        ''' component at zero.
        ''' </summary>
        Private Function LineLoadErased(ByVal uniqueId As String, ByVal loadNature As String, ByVal c As Integer) As Boolean
            If IsIn(deletedLineLoadsUniqueIds, uniqueId, Nothing) Then Return True
            Dim found As List(Of Integer) = GetRevitLineLoadIndices(0, uniqueId, loadNature)
            If found Is Nothing Then Return False
            For Each i As Integer In found
                If LineLoadComponent(RevitLineLoads(i), c) > dZeroLoad Then Return False
            Next
            Return True
        End Function

        Public Function wasLineLoadXErased(ByVal uniqueId As String, ByVal loadNature As String) As Boolean
            Return LineLoadErased(uniqueId, loadNature, 0)
        End Function

        Public Function wasLineLoadYErased(ByVal uniqueId As String, ByVal loadNature As String) As Boolean
            Return LineLoadErased(uniqueId, loadNature, 1)
        End Function

        Public Function wasLineLoadZErased(ByVal uniqueId As String, ByVal loadNature As String) As Boolean
            Return LineLoadErased(uniqueId, loadNature, 2)
        End Function

        Public Function wasLineLoadMXErased(ByVal uniqueId As String, ByVal loadNature As String) As Boolean
            Return LineLoadErased(uniqueId, loadNature, 3)
        End Function

        Public Function wasLineLoadMYErased(ByVal uniqueId As String, ByVal loadNature As String) As Boolean
            Return LineLoadErased(uniqueId, loadNature, 4)
        End Function

        Public Function wasLineLoadMZErased(ByVal uniqueId As String, ByVal loadNature As String) As Boolean
            Return LineLoadErased(uniqueId, loadNature, 5)
        End Function

        ''' <summary>An area load component (0 X, 1 Y, 2 Z) is erased like a line load one.</summary>
        Private Function AreaLoadErased(ByVal uniqueId As String, ByVal guid As String, ByVal c As Integer) As Boolean
            If IsIn(deletedAreaLoadsUniqueIds, uniqueId, guid) Then Return True
            Dim found As List(Of Integer) = GetRevitAreaLoadIndices(0, uniqueId, guid)
            If found Is Nothing Then Return False
            For Each i As Integer In found
                With RevitAreaLoads(i)
                    If Math.Abs(If(c = 0, .LoadX, If(c = 1, .LoadY, .LoadZ))) > dZeroLoad Then Return False
                End With
            Next
            Return True
        End Function

        Public Function wasAreaLoadXErased(ByVal uniqueId As String, ByVal guid As String) As Boolean
            Return AreaLoadErased(uniqueId, guid, 0)
        End Function

        Public Function wasAreaLoadYErased(ByVal uniqueId As String, ByVal guid As String) As Boolean
            Return AreaLoadErased(uniqueId, guid, 1)
        End Function

        Public Function wasAreaLoadZErased(ByVal uniqueId As String, ByVal guid As String) As Boolean
            Return AreaLoadErased(uniqueId, guid, 2)
        End Function

        ''' <summary>ETABS 9 files (versions 3 and 4) give an erased line load as an all-zero record.</summary>
        Public Function wasEtabs9LineLoadErased(ByVal index As Integer) As Boolean
            If index < 1 OrElse index > NumberRevitLineLoads Then Return False
            For c As Integer = 0 To 5
                If LineLoadComponent(RevitLineLoads(index), c) > dZeroLoad Then Return False
            Next
            Return True
        End Function

        ''' <summary>ETABS 9 files (versions 3 and 4) give an erased area load as an all-zero record.</summary>
        Public Function wasetabs9AreaLoadErased(ByVal index As Integer) As Boolean
            If index < 1 OrElse index > NumberRevitAreaLoads Then Return False
            With RevitAreaLoads(index)
                Return Math.Abs(.LoadX) <= dZeroLoad AndAlso Math.Abs(.LoadY) <= dZeroLoad AndAlso Math.Abs(.LoadZ) <= dZeroLoad
            End With
        End Function

        Private Shared Function IsIn(ByVal ids As HashSet(Of String), ByVal uniqueId As String, ByVal guid As String) As Boolean
            Return ids IsNot Nothing AndAlso ((Not String.IsNullOrEmpty(uniqueId) AndAlso ids.Contains(uniqueId)) OrElse
                                              (Not String.IsNullOrEmpty(guid) AndAlso ids.Contains(guid)))
        End Function

#End Region

    End Structure

End Module
