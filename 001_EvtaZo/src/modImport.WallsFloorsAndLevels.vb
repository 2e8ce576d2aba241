Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Partial Module modImport

#Region "New walls, floors and openings"

    ''' <summary>
    ''' Creates a structural wall for the model wall: along its base arc, along its base line when
    ''' rectangular, else from its outline. Returns InvalidElementId when it cannot be created.
    ''' </summary>
    Friend Function AddOneZENLELIXWall(ByVal AutoDeskModel As S_AutoDeskModel, ByVal ZENLELIXWall As rvtWalls, ByVal zenlelixArcs() As rvtArcs, ByVal index As Integer) As ElementId
        Try
            Dim doc As Document = pApplication.ActiveUIDocument.Document
            Dim limit As udtObjectLimit = FillLimit(ZENLELIXWall.NumberPoints, ZENLELIXWall.X, ZENLELIXWall.y, ZENLELIXWall.z)
            Dim zMin As Double = limit.zmin
            Dim zMax As Double = limit.zmax
            If ZENLELIXWall.isRectangularWall Then
                zMin = Math.Min(ZENLELIXWall.rectangularWallStartPoint.Z, ZENLELIXWall.rectangularWallEndPoint.Z)
                zMax = Math.Max(ZENLELIXWall.rectangularWallStartPoint.Z, ZENLELIXWall.rectangularWallEndPoint.Z)
            End If
            Dim baseLevel As Level = GetStoryLevelForSAPImport(zMin, True)
            Dim newWallType As WallType = GetWallTypeForZENLELIXWall(AutoDeskModel, ZENLELIXWall)
            If baseLevel Is Nothing OrElse newWallType Is Nothing Then Return ElementId.InvalidElementId

            Dim baseCurve As Curve = Nothing
            If ZENLELIXWall.isArcWall AndAlso zenlelixArcs IsNot Nothing AndAlso ZENLELIXWall.lowestArcNo > 0 Then
                baseCurve = CreateWallBaseArc(ZENLELIXWall, zenlelixArcs)
            ElseIf ZENLELIXWall.isRectangularWall Then
                ' The start point is the lower corner and the end point the upper corner.
                Dim p0 As XYZ = ZENLELIXWall.rectangularWallStartPoint
                Dim p1 As XYZ = ZENLELIXWall.rectangularWallEndPoint
                baseCurve = Line.CreateBound(New XYZ(p0.X, p0.Y, zMin), New XYZ(p1.X, p1.Y, zMin))
            End If

            Dim newWall As Wall
            If baseCurve IsNot Nothing Then
                newWall = Wall.Create(doc, baseCurve, newWallType.Id, baseLevel.Id, zMax - zMin, zMin - baseLevel.ProjectElevation, False, True)
            Else
                ' Other vertical outlines, such as a sloped top, take the model points as profile.
                Dim profile As IList(Of Curve) = CreateCurvesFromPointCoords(ZENLELIXWall.NumberPoints, ZENLELIXWall.X, ZENLELIXWall.y, ZENLELIXWall.z)
                newWall = Wall.Create(doc, profile, newWallType.Id, baseLevel.Id, True)
            End If
            If newWall Is Nothing Then Return ElementId.InvalidElementId

            RevitDBUtils.AssignETABSSAP2000orSAFEGUID(newWall, ZENLELIXWall.GUIDS, True, Nothing)
            RevitDBUtils.AssignETABSSAP2000orSAFENameOrLabel(newWall, ZENLELIXWall.Name, "")
            Return newWall.Id
        Catch ex As Exception
            AddWarning(ex.Message, 0, "add new wall (model wall " & index.ToString & ")")
            Return ElementId.InvalidElementId
        End Try
    End Function

    ''' <summary>
    ''' The project type named by the wall section (or its cross-reference). A name not in the
    ''' project gets a duplicate of a layered type with the wall's thickness and material.
    ''' </summary>
    Private Function GetWallTypeForZENLELIXWall(ByVal AutoDeskModel As S_AutoDeskModel, ByVal ZENLELIXWall As rvtWalls) As WallType
        If AvailableWallTypes Is Nothing OrElse AvailableWallTypes.Count = 0 Then Return Nothing
        Dim sectionName As String = ZENLELIXWall.Section.Name(True)
        If ZENLELIXWallSectionXReference.ContainsKey(sectionName) Then sectionName = ZENLELIXWallSectionXReference(sectionName)
        If AvailableWallTypes.ContainsKey(sectionName) Then Return AvailableWallTypes(sectionName)

        Dim baseType As WallType = AvailableWallTypes.Values.FirstOrDefault(Function(wt) wt.GetCompoundStructure() IsNot Nothing)
        If baseType Is Nothing Then Return AvailableWallTypes.Values.First()
        If String.IsNullOrEmpty(sectionName) OrElse ZENLELIXWall.Thickness <= 0 Then Return baseType
        Dim newType As WallType = baseType.Duplicate(sectionName)
        Dim revitMatId As String = ""
        GetRevitMaterialIdFromMatNo(AutoDeskModel, Math.Max(ZENLELIXWall.MatNo, ZENLELIXWall.Section.MatNo), revitMatId)
        UpdateCompoundStructureLayers(newType, ZENLELIXWall.Thickness, revitMatId, False, Nothing, False)
        AvailableWallTypes(sectionName) = newType
        Return newType
    End Function

    ''' <summary>
    ''' Creates a flat structural floor from the model floor's outline, at the outline's elevation
    ''' on the level at or below it. Returns InvalidElementId when it cannot be created.
    ''' </summary>
    Friend Function AddOneZENLELIXFloor(ByVal AutoDeskModel As S_AutoDeskModel, ByVal ZENLELIXFloor As rvtFloors, ByVal index As Integer, ByVal zenlelixArcs() As rvtArcs) As ElementId
        Try
            If ZENLELIXFloor.NumberPoints <= 2 Then Return ElementId.InvalidElementId
            Dim limit As udtObjectLimit = FillLimit(ZENLELIXFloor.NumberPoints, ZENLELIXFloor.X, ZENLELIXFloor.Y, ZENLELIXFloor.Z)
            Dim z As Double = (limit.zmin + limit.zmax) / 2
            Dim floorLevel As Level = GetStoryLevelForSAPImport(z, True)
            Dim newFloorType As FloorType = GetFloorTypeForZENLELIXFloor(AutoDeskModel, ZENLELIXFloor)
            If floorLevel Is Nothing OrElse newFloorType Is Nothing Then Return ElementId.InvalidElementId

            Dim arcPrimary As Double
            Dim ccw As Boolean = True
            Dim curves As List(Of Curve) = CreateRevitFloorCurvesList(ZENLELIXFloor.NumberPoints, ZENLELIXFloor.FirstArea, ZENLELIXFloor.X, ZENLELIXFloor.Y, ZENLELIXFloor.Z, zenlelixArcs, True, arcPrimary, ccw)
            Dim newFloor As Floor = pApplication.ActiveUIDocument.Document.Create.NewFloor(MakeCurveArray(curves), newFloorType, floorLevel, True)
            If newFloor Is Nothing Then Return ElementId.InvalidElementId
            Dim changed As Boolean
            RevitDBUtils.SetDoubleParameter(newFloor, BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM, z - floorLevel.ProjectElevation, 0.001, changed)
            FinishNewZENLELIXFloor(newFloor, ZENLELIXFloor)
            Return newFloor.Id
        Catch ex As Exception
            AddWarning(ex.Message, 0, "add new floor (model floor " & index.ToString & ")")
            Return ElementId.InvalidElementId
        End Try
    End Function

    ''' <summary>
    ''' Creates a sloped structural floor: the outline is laid on the level below its lowest point
    ''' and a slope arrow runs uphill from that point. A floor with no slope is made flat.
    ''' </summary>
    Friend Function AddOneZENLELIXSlab(ByVal AutoDeskModel As S_AutoDeskModel, ByVal ZENLELIXFloor As rvtFloors, ByVal index As Integer, ByVal zenlelixArcs() As rvtArcs) As ElementId
        Try
            Dim n As Integer = ZENLELIXFloor.NumberPoints
            If n <= 2 Then Return ElementId.InvalidElementId
            Dim x() As Double = ZENLELIXFloor.X
            Dim y() As Double = ZENLELIXFloor.Y
            Dim z() As Double = ZENLELIXFloor.Z
            ' Plane normal by Newell's method.
            Dim nx As Double = 0, ny As Double = 0, nz As Double = 0
            Dim iLow As Integer = 1
            For i As Integer = 1 To n
                Dim j As Integer = If(i = n, 1, i + 1)
                nx += (y(i) - y(j)) * (z(i) + z(j))
                ny += (z(i) - z(j)) * (x(i) + x(j))
                nz += (x(i) - x(j)) * (y(i) + y(j))
                If z(i) < z(iLow) Then iLow = i
            Next
            Dim run As Double = Math.Sqrt(nx * nx + ny * ny)
            If Math.Abs(nz) < 0.000000001 Then
                AddWarning("the floor is vertical", 0, "add new sloped floor (model floor " & index.ToString & ")")
                Return ElementId.InvalidElementId
            End If
            If run / Math.Abs(nz) < 0.0001 Then Return AddOneZENLELIXFloor(AutoDeskModel, ZENLELIXFloor, index, zenlelixArcs)

            Dim floorLevel As Level = GetStoryLevelForSAPImport(z(iLow), True)
            Dim newFloorType As FloorType = GetFloorTypeForZENLELIXFloor(AutoDeskModel, ZENLELIXFloor)
            If floorLevel Is Nothing OrElse newFloorType Is Nothing Then Return ElementId.InvalidElementId

            Dim zBase As Double = floorLevel.ProjectElevation
            Dim flatZ(n) As Double
            For i As Integer = 1 To n
                flatZ(i) = zBase
            Next
            Dim arcPrimary As Double
            Dim ccw As Boolean = True
            Dim curves As List(Of Curve) = CreateRevitFloorCurvesList(n, ZENLELIXFloor.FirstArea, x, y, flatZ, zenlelixArcs, True, arcPrimary, ccw)
            ' Uphill in plan is against the plan part of the upward normal.
            Dim s As Double = Math.Sign(nz)
            Dim tail As New XYZ(x(iLow), y(iLow), zBase)
            Dim slopeArrow As Line = Line.CreateBound(tail, New XYZ(tail.X - s * nx / run, tail.Y - s * ny / run, zBase))
            Dim newSlab As Floor = pApplication.ActiveUIDocument.Document.Create.NewSlab(MakeCurveArray(curves), floorLevel, slopeArrow, run / Math.Abs(nz), True)
            If newSlab Is Nothing Then Return ElementId.InvalidElementId
            If newSlab.FloorType.Id <> newFloorType.Id Then newSlab.FloorType = newFloorType
            Dim changed As Boolean
            RevitDBUtils.SetDoubleParameter(newSlab, BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM, z(iLow) - zBase, 0.001, changed)
            FinishNewZENLELIXFloor(newSlab, ZENLELIXFloor)
            Return newSlab.Id
        Catch ex As Exception
            AddWarning(ex.Message, 0, "add new sloped floor (model floor " & index.ToString & ")")
            Return ElementId.InvalidElementId
        End Try
    End Function

    ''' <summary>
    ''' The project type named by the floor section (or its cross-reference). A name not in the
    ''' project gets a duplicate of the default deck or slab type with the floor's thickness and
    ''' material.
    ''' </summary>
    Private Function GetFloorTypeForZENLELIXFloor(ByVal AutoDeskModel As S_AutoDeskModel, ByVal ZENLELIXFloor As rvtFloors) As FloorType
        Dim sectionName As String = ZENLELIXFloor.Section.Name(EXRFileVersionNumber = 3)
        If ZENLELIXFloorSectionXReference.ContainsKey(sectionName) Then sectionName = ZENLELIXFloorSectionXReference(sectionName)
        If AvailableFloorTypes IsNot Nothing AndAlso AvailableFloorTypes.ContainsKey(sectionName) Then Return AvailableFloorTypes(sectionName)

        Dim baseType As FloorType = If(ZENLELIXFloor.isDeck, If(DefaultDeckFloorType, DefaultSlabFloorType), If(DefaultSlabFloorType, DefaultDeckFloorType))
        If baseType Is Nothing OrElse String.IsNullOrEmpty(sectionName) OrElse ZENLELIXFloor.Thickness <= 0 Then Return baseType
        Dim newType As FloorType = baseType.Duplicate(sectionName)
        Dim revitMatId As String = ""
        GetRevitMaterialIdFromMatNo(AutoDeskModel, Math.Max(ZENLELIXFloor.Section.MatNo, ZENLELIXFloor.MatNo), revitMatId)
        UpdateOneFloorSection(newType, ZENLELIXFloor.Section, revitMatId, ZENLELIXFloor.Thickness, False)
        If AvailableFloorTypes IsNot Nothing Then AvailableFloorTypes(sectionName) = newType
        Return newType
    End Function

    ''' <summary>
    ''' Span direction, composite thickness of decks, and the model GUID and name on a new floor.
    ''' </summary>
    Private Sub FinishNewZENLELIXFloor(ByVal newFloor As Floor, ByVal ZENLELIXFloor As rvtFloors)
        UpdateFloorSpanDirection(newFloor, ZENLELIXFloor, False)
        Dim changed As Boolean
        If ZENLELIXFloor.isDeck Then
            RevitDBUtils.SetDoubleParameter(newFloor, BuiltInParameter.FLOOR_ATTR_DEFAULT_THICKNESS_COMPOSITE_PARAM, ZENLELIXFloor.TotalThickness, 1.0 / 96.0, changed)
        End If
        RevitDBUtils.AssignETABSSAP2000orSAFEGUID(newFloor, ZENLELIXFloor.GUIDS, True, Nothing)
        RevitDBUtils.AssignETABSSAP2000orSAFENameOrLabel(newFloor, ZENLELIXFloor.Name, "")
    End Sub

    Private Function MakeCurveArray(ByVal curves As List(Of Curve)) As CurveArray
        Dim profile As New CurveArray()
        For Each c As Curve In curves
            profile.Append(c)
        Next
        Return profile
    End Function

    ''' <summary>
    ''' Cuts the rectangular wall opening of entry index into the wall whose box holds it (see
    ''' FindOpeningParentArea). The host must be in etabsWallsInRevit.
    ''' </summary>
    Friend Function AddOneZENLELIXWallOpening(ByVal ZENLELIXWall As rvtWalls, ByVal index As Integer, ByVal tot As Integer, ByVal etabsWallsInRevit As SortedDictionary(Of Integer, ElementId), ByVal Limits() As udtObjectLimit) As ElementId
        Try
            Dim parent As Integer = FindOpeningParentArea(index, tot, Limits)
            If parent = 0 OrElse Not etabsWallsInRevit.ContainsKey(parent) Then
                AddWarning("no host wall", 0, "add new wall opening (model wall " & index.ToString & ")")
                Return ElementId.InvalidElementId
            End If
            Dim hostWall As Wall = TryCast(pApplication.ActiveUIDocument.Document.GetElement(etabsWallsInRevit(parent)), Wall)
            If hostWall Is Nothing Then Return ElementId.InvalidElementId
            ' The two corners furthest apart in plan are the ends of the opening along the wall.
            Dim i1 As Integer = 1
            Dim i2 As Integer = 1
            Dim best As Double = -1
            With ZENLELIXWall
                For i As Integer = 1 To .NumberPoints
                    For j As Integer = i + 1 To .NumberPoints
                        Dim d As Double = (.X(i) - .X(j)) ^ 2 + (.y(i) - .y(j)) ^ 2
                        If d > best Then
                            best = d
                            i1 = i
                            i2 = j
                        End If
                    Next
                Next
                Dim pStart As New XYZ(.X(i1), .y(i1), Limits(index).zmin)
                Dim pEnd As New XYZ(.X(i2), .y(i2), Limits(index).zmax)
                Dim newOpening As Opening = pApplication.ActiveUIDocument.Document.Create.NewOpening(hostWall, pStart, pEnd)
                If newOpening Is Nothing Then Return ElementId.InvalidElementId
                RevitDBUtils.AssignETABSSAP2000orSAFEGUID(newOpening, .GUIDS, False, Nothing)
                Return newOpening.Id
            End With
        Catch ex As Exception
            AddWarning(ex.Message, 0, "add new wall opening (model wall " & index.ToString & ")")
            Return ElementId.InvalidElementId
        End Try
    End Function

    ''' <summary>
    ''' Cuts the floor opening of entry index, with straight edges, into the floor whose box holds
    ''' it (see FindOpeningParentArea). The host must be in etabsFloorsInRevit.
    ''' </summary>
    Friend Function AddOneZENLELIXFloorOpening(ByVal ZENLELIXFloor As rvtFloors, ByVal index As Integer, ByVal tot As Integer, ByVal etabsFloorsInRevit As SortedDictionary(Of Integer, ElementId), ByVal Limits() As udtObjectLimit) As ElementId
        Try
            Dim parent As Integer = FindOpeningParentArea(index, tot, Limits)
            If parent = 0 OrElse Not etabsFloorsInRevit.ContainsKey(parent) Then
                AddWarning("no host floor", 0, "add new floor opening (model floor " & index.ToString & ")")
                Return ElementId.InvalidElementId
            End If
            Dim hostFloor As Element = pApplication.ActiveUIDocument.Document.GetElement(etabsFloorsInRevit(parent))
            If hostFloor Is Nothing Then Return ElementId.InvalidElementId
            Dim arcPrimary As Double
            Dim ccw As Boolean = True
            Dim curves As List(Of Curve) = CreateRevitFloorCurvesList(ZENLELIXFloor.NumberPoints, ZENLELIXFloor.FirstArea, ZENLELIXFloor.X, ZENLELIXFloor.Y, ZENLELIXFloor.Z, Nothing, False, arcPrimary, ccw)
            Dim newOpening As Opening = pApplication.ActiveUIDocument.Document.Create.NewOpening(hostFloor, MakeCurveArray(curves), True)
            If newOpening Is Nothing Then Return ElementId.InvalidElementId
            RevitDBUtils.AssignETABSSAP2000orSAFEGUID(newOpening, ZENLELIXFloor.GUIDS, False, Nothing)
            Return newOpening.Id
        Catch ex As Exception
            AddWarning(ex.Message, 0, "add new floor opening (model floor " & index.ToString & ")")
            Return ElementId.InvalidElementId
        End Try
    End Function

#End Region

#Region "Outlines"

    ''' <summary>
    ''' The box around points 1 to numPoints. With no points the limit is only initialized.
    ''' </summary>
    Friend Function FillLimit(ByVal numPoints As Integer, ByVal x() As Double, ByVal y() As Double, ByVal z() As Double) As udtObjectLimit
        Dim limit As New udtObjectLimit
        limit.initialize()
        If numPoints < 1 OrElse x Is Nothing OrElse y Is Nothing OrElse z Is Nothing Then Return limit
        limit.xmin = x(1) : limit.xmax = x(1)
        limit.ymin = y(1) : limit.ymax = y(1)
        limit.zmin = z(1) : limit.zmax = z(1)
        For i As Integer = 2 To numPoints
            limit.xmin = Math.Min(limit.xmin, x(i)) : limit.xmax = Math.Max(limit.xmax, x(i))
            limit.ymin = Math.Min(limit.ymin, y(i)) : limit.ymax = Math.Max(limit.ymax, y(i))
            limit.zmin = Math.Min(limit.zmin, z(i)) : limit.zmax = Math.Max(limit.zmax, z(i))
        Next
        Return limit
    End Function

    ''' <summary>
    ''' The arc number of the edge from point i to the next one, or 0 for a straight edge or an
    ''' arc number with no arc record.
    ''' </summary>
    Private Function EdgeArcNo(ByVal area As rvtPlaneArea, ByVal i As Integer, ByVal zenlelixArcs() As rvtArcs) As Integer
        If zenlelixArcs Is Nothing OrElse area.arcNo Is Nothing OrElse i > UBound(area.arcNo) Then Return 0
        Dim a As Integer = area.arcNo(i)
        If a <= 0 OrElse a > UBound(zenlelixArcs) Then Return 0
        Return a
    End Function

    ''' <summary>
    ''' The number of arc edges of the area; arcIndex1 and arcIndex2 get the first and last arc
    ''' numbers (0 when there are none).
    ''' </summary>
    Friend Function CountAreaArcs(ByVal area As rvtPlaneArea, ByVal zenlelixArcs() As rvtArcs, ByRef arcIndex1 As Integer, ByRef arcIndex2 As Integer) As Integer
        Dim count As Integer = 0
        arcIndex1 = 0
        arcIndex2 = 0
        For i As Integer = 1 To area.NumberPoints
            Dim a As Integer = EdgeArcNo(area, i, zenlelixArcs)
            If a = 0 Then Continue For
            count += 1
            If count = 1 Then arcIndex1 = a
            arcIndex2 = a
        Next
        Return count
    End Function

    ''' <summary>
    ''' The closed outline through points 1 to numPoints: edge i runs to the next point, as an arc
    ''' through the arc's middle point when area.arcNo(i) names an arc, else straight. Repeated
    ''' points are skipped. ccwEdgeLoop tells whether the outline runs counterclockwise in plan;
    ''' makeCCW reverses a clockwise one. floorArcPrimary is the radius of the first arc (0 if none).
    ''' </summary>
    Friend Function CreateRevitFloorCurvesList(ByVal numPoints As Integer, ByVal area As rvtPlaneArea, ByVal x() As Double, ByVal y() As Double, ByVal z() As Double, ByVal zenlelixArcs() As rvtArcs, ByVal makeCCW As Boolean, ByRef floorArcPrimary As Double, ByRef ccwEdgeLoop As Boolean) As List(Of Curve)
        Dim twiceArea As Double = 0
        For i As Integer = 1 To numPoints
            Dim j As Integer = If(i = numPoints, 1, i + 1)
            twiceArea += x(i) * y(j) - x(j) * y(i)
        Next
        ccwEdgeLoop = twiceArea >= 0
        Dim reverse As Boolean = makeCCW AndAlso Not ccwEdgeLoop
        If reverse Then ccwEdgeLoop = True
        floorArcPrimary = 0

        Dim curves As New List(Of Curve)
        For k As Integer = 1 To numPoints
            Dim i As Integer = If(reverse, numPoints - k + 1, k)
            Dim j As Integer = If(i = numPoints, 1, i + 1)
            Dim p0 As New XYZ(x(i), y(i), z(i))
            Dim p1 As New XYZ(x(j), y(j), z(j))
            If p0.IsAlmostEqualTo(p1) Then Continue For
            If reverse Then
                Dim temp As XYZ = p0
                p0 = p1
                p1 = temp
            End If
            Dim a As Integer = EdgeArcNo(area, i, zenlelixArcs)
            If a > 0 Then
                ' The middle point is put at the edge's mean height, so a flattened outline stays flat.
                Dim mid As XYZ = zenlelixArcs(a).IntermediatePoint
                Dim edgeArc As Autodesk.Revit.DB.Arc = Autodesk.Revit.DB.Arc.Create(p0, p1, New XYZ(mid.X, mid.Y, (p0.Z + p1.Z) / 2))
                If floorArcPrimary = 0 Then floorArcPrimary = edgeArc.Radius
                curves.Add(edgeArc)
            Else
                curves.Add(Line.CreateBound(p0, p1))
            End If
        Next
        Return curves
    End Function

    ''' <summary>
    ''' The base arc of an arc wall: its lowest arc record.
    ''' </summary>
    Friend Function CreateWallBaseArc(ByVal ZENLELIXWall As rvtWalls, ByVal zenlelixArcs() As rvtArcs) As Autodesk.Revit.DB.Arc
        Dim reversed As Boolean = False
        Return CreateRevitArc(zenlelixArcs(ZENLELIXWall.lowestArcNo), reversed)
    End Function

#End Region

#Region "Types, layers and materials"

    ''' <summary>
    ''' True when the wall type's layers, less any deck layer, add up to the wall thickness (within
    ''' 1/8 inch) and its structural layer has the wall's material.
    ''' </summary>
    Friend Function IsIdenticalWallTypeConstruction(ByVal AutodeskModel As S_AutoDeskModel, ByVal wt As WallType, ByVal ZENLELIXWall As rvtWalls) As Boolean
        Return IsIdenticalTypeConstruction(AutodeskModel, wt, ZENLELIXWall.Thickness, Math.Max(ZENLELIXWall.MatNo, ZENLELIXWall.Section.MatNo))
    End Function

    ''' <summary>
    ''' As IsIdenticalWallTypeConstruction, and the type must be a composite deck exactly when the
    ''' floor is a deck.
    ''' </summary>
    Friend Function IsIdenticalFloorTypeConstruction(ByVal AutodeskModel As S_AutoDeskModel, ByVal ft As FloorType, ByVal ZENLELIXFloor As rvtFloors) As Boolean
        If FloorTypeIsCompositeDeck(ft) <> ZENLELIXFloor.isDeck Then Return False
        Return IsIdenticalTypeConstruction(AutodeskModel, ft, ZENLELIXFloor.Thickness, Math.Max(ZENLELIXFloor.Section.MatNo, ZENLELIXFloor.MatNo))
    End Function

    Private Function IsIdenticalTypeConstruction(ByVal AutodeskModel As S_AutoDeskModel, ByVal t As HostObjAttributes, ByVal thickness As Double, ByVal matNo As Integer) As Boolean
        Dim cs As CompoundStructure = t.GetCompoundStructure()
        If cs Is Nothing Then Return False
        Dim layers As IList(Of CompoundStructureLayer) = cs.GetLayers()
        If layers Is Nothing OrElse layers.Count = 0 Then Return False
        Dim core As Integer = GetIndexOfStructuralLayer(layers)
        If core = -1 Then core = RevitDBUtils.GetIndexOfThickestLayer(layers)
        Dim deck As Integer = GetIndexOfDeckLayer(layers)
        Dim width As Double = 0
        For i As Integer = 0 To layers.Count - 1
            If i <> deck Then width += layers(i).Width
        Next
        If Math.Abs(width - thickness) > 1.0 / 96.0 Then Return False
        Dim revitMatId As String = ""
        GetRevitMaterialIdFromMatNo(AutodeskModel, matNo, revitMatId)
        Return revitMatId = "" OrElse layers(core).MaterialId.IntegerValue.ToString() = revitMatId
    End Function

    ''' <summary>
    ''' Gives the type's structural layer (else its thickest) the width that makes the layers, less
    ''' any deck layer, add up to thickness, and the material matId when given. When the other
    ''' layers alone are that thick, the type becomes one structural layer. A deck profile, when
    ''' given, goes on the deck layer.
    ''' </summary>
    Friend Sub UpdateCompoundStructureLayers(ByVal t As HostObjAttributes, ByVal thickness As Double, ByVal matId As String, ByVal isDeck As Boolean, ByVal deckProfile As FamilySymbol, ByVal logIt As Boolean)
        Dim cs As CompoundStructure = t.GetCompoundStructure()
        If cs Is Nothing OrElse thickness <= 0 Then Return
        Dim layers As IList(Of CompoundStructureLayer) = cs.GetLayers()
        If layers Is Nothing OrElse layers.Count = 0 Then Return
        Dim core As Integer = GetIndexOfStructuralLayer(layers)
        If core = -1 Then core = RevitDBUtils.GetIndexOfThickestLayer(layers)
        Dim deck As Integer = If(isDeck, GetIndexOfDeckLayer(layers), -1)
        Dim others As Double = 0
        For i As Integer = 0 To layers.Count - 1
            If i <> core AndAlso i <> deck Then others += layers(i).Width
        Next
        Dim newMatId As ElementId = If(String.IsNullOrEmpty(matId), layers(core).MaterialId, New ElementId(CInt(matId)))
        If thickness > others OrElse deck <> -1 Then
            layers(core).Width = If(thickness > others, thickness - others, thickness)
            layers(core).MaterialId = newMatId
            If deck <> -1 AndAlso deckProfile IsNot Nothing Then layers(deck).DeckProfileId = deckProfile.Id
            cs.SetLayers(layers)
        Else
            cs = CompoundStructure.CreateSimpleCompoundStructure(New List(Of CompoundStructureLayer) From {New CompoundStructureLayer(thickness, MaterialFunctionAssignment.Structure, newMatId)})
        End If
        t.SetCompoundStructure(cs)
        If logIt Then LogChange("Changed type layers", t.Id, "to thickness " & thickness.ToString())
    End Sub

    ''' <summary>
    ''' Sets the floor type's layers for the section's thickness and material; a composite deck
    ''' type keeps its deck layer.
    ''' </summary>
    Friend Sub UpdateOneFloorSection(ByVal ft As FloorType, ByVal section As rvtSection, ByVal matId As String, ByVal thickness As Double, ByVal logIt As Boolean)
        UpdateCompoundStructureLayers(ft, thickness, matId, FloorTypeIsCompositeDeck(ft), Nothing, False)
        If logIt Then LogChange("Changed Floor type layers", ft.Id, "for section " & section.Name)
    End Sub

    ''' <summary>
    ''' revitMatId becomes the element id (as text) of the project material named by model
    ''' material matNo, or "" when there is none.
    ''' </summary>
    Friend Sub GetRevitMaterialIdFromMatNo(ByVal AutodeskModel As S_AutoDeskModel, ByVal matNo As Integer, ByRef revitMatId As String)
        revitMatId = ""
        If matNo <= 0 OrElse matNo > AutodeskModel.NumberRevitMaterials Then Return
        Dim matName As String = AutodeskModel.RevitMaterials(matNo).MaterialName
        If String.IsNullOrEmpty(matName) Then Return
        If Not m_materialsMap.ContainsKey(matName) Then
            Dim doc As Document = pApplication.ActiveUIDocument.Document
            For Each id As ElementId In RevitDBUtils.GetElementsOfClass(GetType(Material), False)
                Dim mat As Material = TryCast(doc.GetElement(id), Material)
                If mat IsNot Nothing AndAlso String.Compare(mat.Name, matName, True) = 0 Then
                    m_materialsMap(matName) = mat
                    Exit For
                End If
            Next
        End If
        If m_materialsMap.ContainsKey(matName) Then revitMatId = m_materialsMap(matName).Id.IntegerValue.ToString()
    End Sub

    ''' <summary>
    ''' True when the floor type has a structural deck layer.
    ''' </summary>
    Friend Function FloorTypeIsCompositeDeck(ByVal ft As FloorType) As Boolean
        If ft Is Nothing Then Return False
        Dim cs As CompoundStructure = ft.GetCompoundStructure()
        Return cs IsNot Nothing AndAlso GetIndexOfDeckLayer(cs.GetLayers()) <> -1
    End Function

    ''' <summary>
    ''' Index of the first structural deck layer, or -1.
    ''' </summary>
    Friend Function GetIndexOfDeckLayer(ByVal layers As IList(Of CompoundStructureLayer)) As Integer
        Return GetIndexOfLayerFunction(layers, MaterialFunctionAssignment.StructuralDeck)
    End Function

    ''' <summary>
    ''' Index of the first structure layer, or -1.
    ''' </summary>
    Friend Function GetIndexOfStructuralLayer(ByVal layers As IList(Of CompoundStructureLayer)) As Integer
        Return GetIndexOfLayerFunction(layers, MaterialFunctionAssignment.Structure)
    End Function

    Private Function GetIndexOfLayerFunction(ByVal layers As IList(Of CompoundStructureLayer), ByVal layerFunction As MaterialFunctionAssignment) As Integer
        If layers Is Nothing Then Return -1
        For i As Integer = 0 To layers.Count - 1
            If layers(i).[Function] = layerFunction Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Finds the type typeName of the project family familyName (or the family whose imperial name
    ''' it is), ignoring case, and records it in the project type tables. frameType 2 (beam) looks
    ''' in framing families; other values (columns and braces pass 3) look in column families, then
    ''' framing families. Nothing when not found.
    ''' </summary>
    Friend Function FindIfSectionExistsInProject(ByVal familyName As String, ByVal typeName As String, ByVal frameType As Integer) As FamilySymbol
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        Dim categories As BuiltInCategory() = If(frameType = modVer3.eRevitFrameType.BEAM, {BuiltInCategory.OST_StructuralFraming}, {BuiltInCategory.OST_StructuralColumns, BuiltInCategory.OST_StructuralFraming})
        For Each cat As BuiltInCategory In categories
            For Each fam As Family In RevitDBUtils.GetFamiliesOfCat(cat)
                If String.Compare(fam.Name, familyName, True) <> 0 AndAlso String.Compare(RevitDBUtils.ImperialFamilyOrParameterName(fam.Name), familyName, True) <> 0 Then Continue For
                For Each symbolId As ElementId In fam.GetFamilySymbolIds()
                    Dim symbol As FamilySymbol = TryCast(doc.GetElement(symbolId), FamilySymbol)
                    If symbol Is Nothing OrElse String.Compare(symbol.Name, typeName, True) <> 0 Then Continue For
                    If cat = BuiltInCategory.OST_StructuralColumns Then
                        ProjectColumnFamilyTypesByFamily(New PairStrings(familyName, typeName)) = symbol
                    Else
                        ProjectFramingFamilyTypesByFamily(New PairStrings(familyName, typeName)) = symbol
                    End If
                    Return symbol
                Next
            Next
        Next
        Return Nothing
    End Function

#End Region

#Region "Levels, loads and frames"

    ''' <summary>
    ''' Moves and renames the project level of each model level (matched by element id, else by
    ''' elevation) and creates the levels the project lacks. levelsDictionary follows.
    ''' </summary>
    Friend Sub UpdateLevelsToRevitApplication(ByVal numberLevels As Integer, ByVal zenlelixLevels() As rvtLevels)
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        Dim updated As Integer = 0
        For i As Integer = 1 To numberLevels
            If GetFormCancelled() Then Exit Sub
            Try
                Dim elevation As Double = zenlelixLevels(i).Elevation
                Dim lvl As Level = Nothing
                If zenlelixLevels(i).ID > 0 Then lvl = TryCast(doc.GetElement(New ElementId(zenlelixLevels(i).ID)), Level)
                If lvl Is Nothing AndAlso levelsDictionary.ContainsKey(elevation) Then lvl = levelsDictionary(elevation)
                If lvl Is Nothing Then
                    lvl = Level.Create(doc, elevation)
                    LogChange("Added Level", lvl.Id, zenlelixLevels(i).Name)
                ElseIf Math.Abs(elevation - lvl.ProjectElevation) > 0.001 Then
                    Dim shift As Double = elevation - lvl.ProjectElevation
                    lvl.Elevation = lvl.Elevation + shift
                    LogChange("Changed Level elevation", lvl.Id, "by " & shift.ToString())
                End If
                Dim levelId As ElementId = lvl.Id
                For Each oldKey As Double In levelsDictionary.Where(Function(kv) kv.Value.Id = levelId).Select(Function(kv) kv.Key).ToList()
                    levelsDictionary.Remove(oldKey)
                Next
                levelsDictionary(lvl.Elevation) = lvl
                ' A name another level already has makes Revit throw, and the level keeps its old name.
                If Not String.IsNullOrEmpty(zenlelixLevels(i).Name) AndAlso lvl.Name <> zenlelixLevels(i).Name Then
                    lvl.Name = zenlelixLevels(i).Name
                    LogChange("Changed Level name", lvl.Id, "to " & lvl.Name)
                End If
                updated += 1
                If sForm IsNot Nothing Then
                    sForm.lstActivity.Items(2) = "  Total Levels Updated..(" & Trim(Str(updated)) & "/" & Trim(Str(numberLevels)) & ")"
                    sForm.lstActivity.Refresh()
                End If
            Catch ex As Exception
                AddWarning(ex.Message, zenlelixLevels(i).ID, "update level '" & zenlelixLevels(i).Name & "'")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Turns the model's load values from kip and foot units into Revit's internal units, the
    ''' reverse of ConvertForceUnitsToKipAndFt. Must run once per model, before loads are compared
    ''' or created.
    ''' </summary>
    Friend Sub AdjustLoadsBeforeCreationInRevit(ByVal numberPointLoads As Integer, ByVal pointLoads() As rvtPointLoads, ByVal numberLineLoads As Integer, ByVal lineLoads() As rvtLineLoads, ByVal numberAreaLoads As Integer, ByVal areaLoads() As rvtAreaLoads)
        For i As Integer = 1 To numberPointLoads
            With pointLoads(i)
                .Fx *= OneKipInKgFt : .Fy *= OneKipInKgFt : .Fz *= OneKipInKgFt
                .mx *= OneKipInKgFt : .myy *= OneKipInKgFt : .mz *= OneKipInKgFt
            End With
        Next
        For i As Integer = 1 To numberLineLoads
            With lineLoads(i)
                .Fxi *= OneKipInKgFt : .Fyi *= OneKipInKgFt : .Fzi *= OneKipInKgFt
                .Mxi *= OneKipInKgFt : .Myi *= OneKipInKgFt : .Mzi *= OneKipInKgFt
                .Fxj *= OneKipInKgFt : .Fyj *= OneKipInKgFt : .Fzj *= OneKipInKgFt
                .Mxj *= OneKipInKgFt : .Myj *= OneKipInKgFt : .Mzj *= OneKipInKgFt
            End With
        Next
        For i As Integer = 1 To numberAreaLoads
            With areaLoads(i)
                .LoadX *= OneKipInKgFt : .LoadY *= OneKipInKgFt : .LoadZ *= OneKipInKgFt
            End With
        Next
    End Sub

    ''' <summary>
    ''' Sets the end releases of the new beams and braces (keyed by model line) once the project is
    ''' regenerated and their analytical models exist.
    ''' </summary>
    Friend Sub AdjustNewBraceReleases(ByVal AutodeskModel As S_AutoDeskModel, ByVal newLineIds As SortedDictionary(Of Integer, ElementId))
        If newLineIds Is Nothing Then Return
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        For Each pair As KeyValuePair(Of Integer, ElementId) In newLineIds
            If pair.Key <= 0 OrElse pair.Key > AutodeskModel.NumberRevitLines OrElse pair.Value Is Nothing Then Continue For
            Dim ZenlelixLine As rvtLines = AutodeskModel.RevitLines(pair.Key)
            If ZenlelixLine.LineType <> ColumnLineType.Beam AndAlso ZenlelixLine.LineType <> ColumnLineType.Brace Then Continue For
            Dim member As FamilyInstance = TryCast(doc.GetElement(pair.Value), FamilyInstance)
            If member Is Nothing Then Continue For
            Try
                ' The member runs from its lower end, as placed by CreateRevitMemberCurve.
                Dim reversed As Boolean = False
                CreateRevitMemberCurve(ZenlelixLine, AutodeskModel.RevitArcs, reversed)
                UpdateOneFrameEndReleases(ZenlelixLine, reversed, member, False)
            Catch ex As Exception
                AddWarning(ex.Message, member.Id.IntegerValue, "set member releases")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' True when the element is a member of a truss.
    ''' </summary>
    Friend Function IsATrussMember(ByVal id As ElementId) As Boolean
        Try
            Dim elem As Element = pApplication.ActiveUIDocument.Document.GetElement(id)
            If elem Is Nothing Then Return False
            Dim info As TrussMemberInfo = Truss.GetTrussMemberInfo(elem)
            Return info IsNot Nothing AndAlso info.HostTrussId <> ElementId.InvalidElementId
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Module
