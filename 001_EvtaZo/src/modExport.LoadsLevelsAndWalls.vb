' Copies Revit structural data (area loads, load combinations, levels and walls) into the module's
' global project arrays, one element per call. After any null or analytical-model check, each
' ExportOne function adds an XML main element and advances its global counter. It then fills the
' record at that counter inside a Try; on an exception it adds a warning and returns False,
' otherwise it updates a progress line in sForm's activity list and returns True. The stored
' arrays are filled from index 1. The GUID helpers read companion-program identifiers from
' extensible storage, falling back to older schemas and then to named parameters.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

Imports System.Math
Imports EvtaZo.ZenleLixXRevitGeom
Imports EvtaZo.RevitDBUtils

Partial Module modExport

    ''' <summary>
    ''' Flattens the area load's largest boundary loop into tessellated points, stores the reference
    ''' points and the three force vectors, and reduces them to one load vector plus the loop's
    ''' area. With three reference points the load varies over the area, so each force component is
    ''' fitted as a function of position and averaged over the boundary points. With any other count
    ''' the first force vector is used as it is.
    ''' </summary>
    Private Function ExportOneAreaLoad(ByVal areaload As AreaLoad) As Boolean
        Dim CurvePTs As Integer
        Dim x1 As Double
        Dim y1 As Double
        Dim z1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim z2 As Double
        Dim x3 As Double
        Dim y3 As Double
        Dim z3 As Double
        Dim xLoad As Double
        Dim yLoad As Double
        Dim zLoad As Double
        Dim zCoeff As Double
        Dim yCoeff As Double
        Dim xCoeff As Double
        Dim i As Integer

        Dim PTs As Integer

        Dim LoadValueX As Double
        Dim LoadValueY As Double
        Dim LoadValueZ As Double


        Dim curveLoops As IList(Of CurveLoop)

        If areaload Is Nothing Then Return False

        ' The counter moves before the Try, so when an exception is caught below the counter has
        ' already advanced and the warning path does not move it back.
        Call XMLMainElementAdd("AreaLoad", "13", 0, Nothing, Nothing)
        NumberRevitProjectAreaLoads = NumberRevitProjectAreaLoads + 1
        Try
            With RevitProjectAreaLoads(NumberRevitProjectAreaLoads)
                .GUIDS.RevitGUID = areaload.UniqueId
                .ID = areaload.Id.IntegerValue
                .LoadCaseName = areaload.LoadCaseName
                .NumberRefPoints = areaload.NumRefPoints

                Call RetrieveLoadETABSGUID(areaload, .GUIDS.ETABSGUID)

                curveLoops = areaload.GetLoops()

                ' Only the loop with the largest absolute area is exported; any other loops of the
                ' load are not copied.
                Dim IndexOfLargestLoop As Integer = IndexOfLargestAreaLoadLoop(curveLoops)

                PTs = 0

                Dim i2 As Integer
                Dim curveLoop = curveLoops.Item(IndexOfLargestLoop)
                ' Points from each curve are appended after those already stored, so the arrays
                ' hold the loop as one polyline from index 1 to NumberCurvePoints, with index 0
                ' unused.
                For i = 0 To curveLoop.Count - 1
                    Dim Curve = curveLoop.ElementAtOrDefault(i)
                    Dim curveTessellation As List(Of XYZ) = New List(Of XYZ)(Curve.Tessellate())

                    CurvePTs = curveTessellation.Count

                    ' forceX holds, per point, ExportOneArc's result for an arc curve and 0 for
                    ' any other curve, so all tessellated points of one curve share the same
                    ' value.
                    Dim forcePTsX = 0
                    If TypeOf Curve Is Arc Then
                        forcePTsX = ExportOneArc(TryCast(Curve, Arc))
                    End If

                    ' Each upper bound is the stored count plus this curve's points. For example,
                    ' 4 stored points and a 5-point arc give bound 9, and the inner loop fills
                    ' indexes 5 to 9.
                    ReDim Preserve .CurvePointX(.NumberCurvePoints + CurvePTs)
                    ReDim Preserve .CurvePointY(.NumberCurvePoints + CurvePTs)
                    ReDim Preserve .CurvePointz(.NumberCurvePoints + CurvePTs)
                    ReDim Preserve .forceX(.NumberCurvePoints + CurvePTs)

                    For i2 = 1 To CurvePTs
                        With RevitProjectAreaLoads(NumberRevitProjectAreaLoads)
                            .CurvePointX(.NumberCurvePoints + i2) = curveTessellation.Item(i2 - 1).X
                            .CurvePointY(.NumberCurvePoints + i2) = curveTessellation.Item(i2 - 1).Y
                            .CurvePointz(.NumberCurvePoints + i2) = curveTessellation.Item(i2 - 1).Z
                            .forceX(.NumberCurvePoints + i2) = forcePTsX
                        End With
                    Next
                    .NumberCurvePoints = .NumberCurvePoints + CurvePTs
                Next
                ' These arrays are sized once here without Preserve; forceY and forceZ are only
                ' sized, and this function never fills them.
                ReDim .RefPointX(.NumberRefPoints)
                ReDim .RefPointY(.NumberRefPoints)
                ReDim .RefPointZ(.NumberRefPoints)
                ReDim .forceY(.NumberCurvePoints)
                ReDim .forceZ(.NumberCurvePoints)


                .Force1x = areaload.ForceVector1.X
                .Force1y = areaload.ForceVector1.Y
                .Force1z = areaload.ForceVector1.Z

                .Force2x = areaload.ForceVector2.X
                .Force2y = areaload.ForceVector2.Y
                .Force2z = areaload.ForceVector2.Z

                .Force3x = areaload.ForceVector3.X
                .Force3y = areaload.ForceVector3.Y
                .Force3z = areaload.ForceVector3.Z


                ' GetRefPoint is zero-based while the stored arrays are one-based, hence i - 1.
                For i = 1 To .NumberRefPoints
                    .RefPointX(i) = areaload.GetRefPoint(i - 1).X
                    .RefPointY(i) = areaload.GetRefPoint(i - 1).Y
                    .RefPointZ(i) = areaload.GetRefPoint(i - 1).Z
                Next i

                If .NumberRefPoints = 3 Then
                    Dim Load1x, Load1y, Load1z As Double
                    Dim Load2x, Load2y, Load2z As Double
                    Dim Load3x, Load3y, Load3z As Double

                    x1 = areaload.GetRefPoint(0).X
                    y1 = areaload.GetRefPoint(0).Y
                    z1 = areaload.GetRefPoint(0).Z

                    x2 = areaload.GetRefPoint(1).X
                    y2 = areaload.GetRefPoint(1).Y
                    z2 = areaload.GetRefPoint(1).Z

                    x3 = areaload.GetRefPoint(2).X
                    y3 = areaload.GetRefPoint(2).Y
                    z3 = areaload.GetRefPoint(2).Z

                    Load1x = .Force1x
                    Load2x = .Force2x
                    Load3x = .Force3x

                    ' Each call fits one force component from its values at the three reference
                    ' points and returns three coefficients, later combined with a point's x, y
                    ' and z. LoadValueX/Y/Z first receive the Y component's coefficients and are
                    ' overwritten further down with the averaged results.
                    SolveForLoadingCoeff(x1, y1, z1, Load1x, x2, y2, z2, Load2x, x3, y3, z3, Load3x, xCoeff, yCoeff, zCoeff)

                    Load1y = .Force1y
                    Load2y = .Force2y
                    Load3y = .Force3y
                    SolveForLoadingCoeff(x1, y1, z1, Load1y, x2, y2, z2, Load2y, x3, y3, z3, Load3y, LoadValueX, LoadValueY, LoadValueZ)

                    Load1z = .Force1z
                    Load2z = .Force2z
                    Load3z = .Force3z
                    SolveForLoadingCoeff(x1, y1, z1, Load1z, x2, y2, z2, Load2z, x3, y3, z3, Load3z, xLoad, yLoad, zLoad)

                    Dim xSum As Double = 0#
                    Dim ySum As Double = 0#
                    Dim zSum As Double = 0#
                    Dim xPt As Double
                    Dim yPt As Double
                    Dim zPt As Double

                    ' The value of each component at a boundary point is x*cx + y*cy + z*cz, with
                    ' no constant term, and each is averaged over all boundary points. For
                    ' example, coefficients (0, 0.5, 0) at points with y = 0, 2 and 4 give 0, 1
                    ' and 2, which average to 1.
                    For i = 1 To .NumberCurvePoints
                        xPt = .CurvePointX(i)
                        yPt = .CurvePointY(i)
                        zPt = .CurvePointz(i)

                        Dim xn As Double = xPt * xCoeff + yPt * yCoeff + zPt * zCoeff
                        Dim yn As Double = xPt * LoadValueX + yPt * LoadValueY + zPt * LoadValueZ
                        Dim zn As Double = xPt * xLoad + yPt * yLoad + zPt * zLoad
                        xSum += xn
                        ySum += yn
                        zSum += zn
                    Next

                    LoadValueX = xSum / .NumberCurvePoints
                    LoadValueY = ySum / .NumberCurvePoints
                    LoadValueZ = zSum / .NumberCurvePoints
                Else
                    ' A uniform load: the first force vector is taken directly.
                    LoadValueX = .Force1x
                    LoadValueY = .Force1y
                    LoadValueZ = .Force1z
                End If

                'calculate area 
                .area = PolygonArea3D(.NumberCurvePoints, .CurvePointX, .CurvePointY, .CurvePointz)

                .LoadX = LoadValueX
                .LoadY = LoadValueY
                .LoadZ = LoadValueZ

            End With

        Catch e As Exception
            ' areaload cannot be Nothing here because of the check at the top, so its Id is
            ' available for the warning.
            AddWarning(e.Message, areaload.Id.IntegerValue, "export area load")
            Return False
        End Try


        ' The progress line changes only for the first load, every fifth and the last. With 12
        ' loads it updates at 1, 5, 10 and 12.
        If NumberRevitProjectAreaLoads = 1 Or NumberRevitProjectAreaLoads Mod 5 = 0 Or NumberRevitProjectAreaLoads = MaxRevitAreaLoads Then
            sForm.lstActivity.Items.Item(11) = "  Total Area Loads Processed...(" & Trim(Str(NumberRevitProjectAreaLoads)) & "/" & Trim(Str(MaxRevitAreaLoads)) & ")"
            sForm.lstActivity.Refresh()
        End If


        Return True

    End Function

    ''' <summary>
    ''' Tessellates each loop into 1-based arrays the same way the export does, and returns the
    ''' index of the loop with the largest absolute PolygonArea3D result. Ties keep the earlier loop
    ''' because only a strictly larger area replaces it. An empty list leaves the function at its
    ''' default of 0.
    ''' </summary>
    Friend Function IndexOfLargestAreaLoadLoop(curveLoops As IList(Of CurveLoop)) As Integer
        Dim areas(curveLoops.Count - 1) As Double

        For loopNo = 0 To curveLoops.Count - 1
            Dim curveLoop As CurveLoop = curveLoops.Item(loopNo)

            ' One-element arrays, so index 0 exists while points are stored from index 1.
            Dim dx(0) As Double
            Dim dy(0) As Double
            Dim dz(0) As Double

            Dim PTs As Integer = 0
            For i = 0 To curveLoop.Count - 1
                Dim Curve = curveLoop.ElementAtOrDefault(i)
                Dim curveTessellation As List(Of XYZ) = New List(Of XYZ)(Curve.Tessellate())

                ReDim Preserve dx(PTs + curveTessellation.Count)
                ReDim Preserve dy(PTs + curveTessellation.Count)
                ReDim Preserve dz(PTs + curveTessellation.Count)

                For i2 As Integer = 1 To curveTessellation.Count
                    dx(PTs + i2) = curveTessellation.Item(i2 - 1).X
                    dy(PTs + i2) = curveTessellation.Item(i2 - 1).Y
                    dz(PTs + i2) = curveTessellation.Item(i2 - 1).Z
                Next
                PTs = PTs + curveTessellation.Count
            Next

            areas(loopNo) = Abs(ZenleLixXRevitGeom.PolygonArea3D(PTs, dx, dy, dz))

            If loopNo = 0 Then
                IndexOfLargestAreaLoadLoop = loopNo
            ElseIf areas(loopNo) > areas(IndexOfLargestAreaLoadLoop) Then
                IndexOfLargestAreaLoadLoop = loopNo
            End If
        Next

    End Function

    ''' <summary>
    ''' ETABSGuid is overwritten only when the element has the built-in parameter; otherwise the
    ''' caller's value stays as it was.
    ''' </summary>
    Private Sub RetrieveLoadETABSGUID(Elem As Element, ByRef ETABSGuid As String)

        Dim Param As Parameter

        Param = Elem.get_Parameter(BuiltInParameter.ETABS_GUID)
        If Not Param Is Nothing Then ETABSGuid = Param.AsString

    End Sub

    ''' <summary>
    ''' Records the combination's name and, for each component that resolves to a LoadCase in the
    ''' active document, its factor and case name in matching 1-based arrays. Components that
    ''' resolve to anything else or to nothing are skipped, so NumberLoadCases can be lower than the
    ''' component count.
    ''' </summary>
    Private Function ExportOneLoadCombo(ByVal loadCombo As LoadCombination) As Boolean

        If loadCombo Is Nothing Then Return False

        Call XMLMainElementAdd("LoadCombo", "10", 0, Nothing, Nothing)
        NumberRevitProjectLoadCombos = NumberRevitProjectLoadCombos + 1
        Try
            With RevitProjectLoadCombos(NumberRevitProjectLoadCombos)
                .GUIDS.RevitGUID = loadCombo.UniqueId
                .ID = loadCombo.Id.IntegerValue
                .Name = loadCombo.Name

                Dim componentList As IList(Of LoadComponent) = loadCombo.GetComponents()
                .NumberLoadCases = 0
                For Each Componentx In componentList
                    Dim LoadID As ElementId = Componentx.LoadCaseOrCombinationId
                    Dim LoadCase As LoadCase = TryCast(pApplication.ActiveUIDocument.Document.GetElement(LoadID), LoadCase)
                    If LoadCase IsNot Nothing Then
                        .NumberLoadCases += 1

                        ReDim Preserve .Factors(.NumberLoadCases)
                        ReDim Preserve .LoadCases(.NumberLoadCases)

                        .Factors(.NumberLoadCases) = Componentx.Factor
                        .LoadCases(.NumberLoadCases) = LoadCase.Name
                    End If
                Next

            End With

        Catch e As Exception
            AddWarning(e.Message, loadCombo.Id.IntegerValue, "export load combo")
            Return False
        End Try


        ' Unlike the area-load and wall counters, this progress line updates for every
        ' combination.
        sForm.lstActivity.Items.Item(12) = "  Total Load Combos Processed...(" & Trim(Str(NumberRevitProjectLoadCombos)) & "/" & Trim(Str(MaxRevitLoadCombos)) & ")"
        sForm.lstActivity.Refresh()

        Return True

    End Function

    ''' <summary>
    ''' Stores the level's ids, name and ProjectElevation in the next RevitProjectLevels slot.
    ''' </summary>
    Private Function ExportOneLevel(ByVal level As Level) As Boolean

        If level Is Nothing Then Return False

        Call XMLMainElementAdd("Level", "1", 0, Nothing, Nothing)
        NumberRevitProjectLevels = NumberRevitProjectLevels + 1
        Try
            With RevitProjectLevels(NumberRevitProjectLevels)
                .GUIDS.RevitGUID = level.UniqueId
                .ID = level.Id.IntegerValue
                .Name = level.Name
                .Elevation = level.ProjectElevation
            End With

        Catch e As Exception
            AddWarning(e.Message, level.Id.IntegerValue, "export level")
            Return False
        End Try


        sForm.lstActivity.Items.Item(2) = "  Total Levels Processed...(" & Trim(Str(NumberRevitProjectLevels)) & "/" & Trim(Str(MaxRevitLevels)) & ")"
        sForm.lstActivity.Refresh()

        Return True

    End Function

    ''' <summary>
    ''' Walls without an analytical model, or with a disabled one, return False before anything is
    ''' recorded. The analytical curves are stored twice: their start points in X/y/z, and grouped
    ''' into loops in Areas, where each point carries an arcNo marker. The vertical spread of all
    ''' loop points decides isFooting, and the wall layers are exported last.
    ''' </summary>
    Private Function ExportOneWall(ByVal Wallx As Wall) As Boolean
        Dim i As Integer
        Dim arcNo As Integer

        Dim PTs As Integer
        Dim arc As Integer

        Dim maxz, minz As Double


        Dim PTx0, PTy0, PTz0 As Double


        Dim wallAnalyticalModel = Wallx.GetAnalyticalModel()
        If wallAnalyticalModel Is Nothing Then Return False
        If wallAnalyticalModel.IsEnabled() = False Then Return False

        Call XMLMainElementAdd("Wall", "2", 0, Nothing, Nothing)
        NumberRevitProjectWalls = NumberRevitProjectWalls + 1
        Try
            With RevitProjectWalls(NumberRevitProjectWalls)

                Dim ptnr As Integer
                Dim arcNumber As Integer = 0
                ptnr = 0
                arcNo = 0
                Dim SAP2000GUID As String = ""
                Dim SAFEGUID As String = ""
                .GUIDS.RevitGUID = Wallx.UniqueId
                .ID = Wallx.Id.IntegerValue
                .Name = Wallx.Name
                ' Returns the ETABS id and fills the SAP2000 and SAFE ids through the ByRef
                ' arguments.
                .GUIDS.ETABSGUID = RetrieveETABSSAPorSAFEGUID(Wallx, SAP2000GUID, SAFEGUID)
                .GUIDS.SAP2000GUID = SAP2000GUID
                .GUIDS.SAFEGUID = SAFEGUID
                Dim curves = wallAnalyticalModel.GetCurves(AnalyticalCurveType.ActiveCurves)

                .NumberPoints = curves.Count
                GC.Collect()
                GC.WaitForPendingFinalizers()

                ' One-based, holding one start point per analytical curve.
                ReDim .X(curves.Count)
                ReDim .y(curves.Count)
                ReDim .z(curves.Count)

                .Thickness = Wallx.Width

                ' PTs counts loops (Areas entries) and arc counts the points already stored in the
                ' current loop; arc = 0 means the next curve opens a new loop.
                PTs = 0
                arc = 0

                For i = 0 To curves.Count - 1
                    Dim curve = curves.Item(i)
                    Dim sPoint As XYZ = curve.GetEndPoint(0)

                    .X(i + 1) = sPoint.X
                    .y(i + 1) = sPoint.Y
                    .z(i + 1) = sPoint.Z

                    Dim pt As XYZ
                    ' At the start of a loop its first point is kept in PTx0/PTy0/PTz0 so closure
                    ' can be detected after each curve.
                    If arc = 0 Then
                        PTs = PTs + 1
                        ReDim Preserve .Areas(PTs)
                        .NumberAreas = PTs

                        PTx0 = sPoint.X
                        PTy0 = sPoint.Y
                        PTz0 = sPoint.Z

                    End If


                    pt = curve.GetEndPoint(1)

                    ' A line or arc adds two points. Its start is marked with ExportOneArc's
                    ' result for an arc or 0 for a line, and its end is marked -1. For example, a
                    ' rectangle of four lines gives one loop of eight points marked 0, -1, 0, -1,
                    ' 0, -1, 0, -1.
                    If TypeOf curve Is Line Or TypeOf curve Is Arc Then

                        .Areas(PTs).NumberPoints = .Areas(PTs).NumberPoints + 2
                        ReDim Preserve .Areas(PTs).Ptx(arc + 2)
                        ReDim Preserve .Areas(PTs).Pty(arc + 2)
                        ReDim Preserve .Areas(PTs).Ptz(arc + 2)
                        ReDim Preserve .Areas(PTs).arcNo(arc + 2)

                        arc = arc + 1
                        If TypeOf curve Is Arc Then
                            arcNumber = ExportOneArc(TryCast(curve, Arc))
                            .Areas(PTs).arcNo(arc) = arcNumber
                        Else
                            .Areas(PTs).arcNo(arc) = 0
                        End If

                        .Areas(PTs).Ptx(arc) = sPoint.X
                        .Areas(PTs).Pty(arc) = sPoint.Y
                        .Areas(PTs).Ptz(arc) = sPoint.Z

                        ' The first point of the first loop seeds minz and maxz; every later point
                        ' can only widen that range.
                        If PTs = 1 And arc = 1 Then
                            SetWallMinZAndMaxZ(sPoint, minz, maxz)
                        Else
                            ReSetWallMinZAndMaxZ(sPoint, minz, maxz)
                        End If

                        arc = arc + 1

                        .Areas(PTs).Ptx(arc) = pt.X
                        .Areas(PTs).Pty(arc) = pt.Y
                        .Areas(PTs).Ptz(arc) = pt.Z
                        .Areas(PTs).arcNo(arc) = -1

                        ReSetWallMinZAndMaxZ(pt, minz, maxz)

                    Else
                        ' Any other curve type is tessellated; its first vertex is marked 0 and
                        ' the remaining vertices -1.
                        Dim vertices As IList(Of XYZ) = New List(Of XYZ)(curve.Tessellate())
                        Dim iVertex As Integer
                        Dim verticesCount As Integer = vertices.Count
                        .Areas(PTs).NumberPoints = .Areas(PTs).NumberPoints + verticesCount
                        ReDim Preserve .Areas(PTs).Ptx(arc + verticesCount)
                        ReDim Preserve .Areas(PTs).Pty(arc + verticesCount)
                        ReDim Preserve .Areas(PTs).Ptz(arc + verticesCount)
                        ReDim Preserve .Areas(PTs).arcNo(arc + verticesCount)

                        For iVertex = 0 To vertices.Count - 1
                            arc = arc + 1
                            .Areas(PTs).Ptx(arc) = vertices.Item(iVertex).X
                            .Areas(PTs).Pty(arc) = vertices.Item(iVertex).Y
                            .Areas(PTs).Ptz(arc) = vertices.Item(iVertex).Z

                            If iVertex > 0 Then
                                .Areas(PTs).arcNo(arc) = -1
                            Else
                                .Areas(PTs).arcNo(arc) = 0
                            End If

                            If PTs = 1 And arc = 1 Then
                                SetWallMinZAndMaxZ(vertices.Item(iVertex), minz, maxz)
                            Else
                                ReSetWallMinZAndMaxZ(vertices.Item(iVertex), minz, maxz)
                            End If
                        Next
                    End If

                    ' When the curve ends where the loop began, arc is reset so the next curve
                    ' opens a new Areas entry; until then, curves keep joining the same entry.
                    If SamePoints(PTx0, PTy0, PTz0, pt.X, pt.Y, pt.Z) Then
                        arc = 0
                    End If

                Next

                ' Revit's internal length unit is the foot, so multiplying by 12 gives inches. A
                ' wall whose points span at most 0.1 inch vertically, e.g. 0.005 ft = 0.06 in, is
                ' flagged as a footing.
                If Abs(maxz - minz) * 12 > 0.1 Then
                    .isFooting = False
                Else
                    .isFooting = True
                End If

                RevitProjectWalls(NumberRevitProjectWalls).Thickness = Wallx.Width
                ' The section name is left empty when the wall has no type.
                RevitProjectWalls(NumberRevitProjectWalls).Section.Name = If(Wallx.WallType IsNot Nothing, Wallx.WallType.Name, "")

                ExportWallLayers(Wallx, RevitProjectWalls(NumberRevitProjectWalls))
            End With

        Catch e As Exception
            AddWarning(e.Message, Wallx.Id.IntegerValue, "export wall")
            Return False
        End Try


        If NumberRevitProjectWalls = 1 Or NumberRevitProjectWalls Mod 5 = 0 Or NumberRevitProjectWalls = MaxRevitWalls Then
            sForm.lstActivity.Items.Item(5) = "  Total Walls Processed...(" & Trim(Str(NumberRevitProjectWalls)) & "/" & Trim(Str(MaxRevitWalls)) & ")"
            sForm.lstActivity.Refresh()
        End If


        Return True

    End Function

    ''' <summary>
    ''' Picks one of the three stored ids according to the global OriginatingProgramEnum, returning
    ''' an empty string for any other value.
    ''' </summary>
    Friend Function RetrieveOriginatingGUID(Elem As Element) As String
        Dim SAP2000GUID As String = ""
        Dim SAFEGUID As String = ""
        Dim ETABSGUID As String = RetrieveETABSSAPorSAFEGUID(Elem, SAP2000GUID, SAFEGUID)
        Select Case OriginatingProgramEnum
            Case eOriginatingProgram.eFromETABS
                Return ETABSGUID
            Case eOriginatingProgram.eFromSAP2000
                Return SAP2000GUID
            Case eOriginatingProgram.eFromSAFE
                Return SAFEGUID
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Reads the ETABS, SAP2000 and SAFE ids from the current extensible-storage schema. An entity
    ''' counts only when its stored RevitUniqueId equals the element's UniqueId; if it does not
    ''' match, GUID stays Nothing and the ByRef ids keep the caller's values. With no entity, the
    ''' older-schema lookup supplies one id that is copied to all three.
    ''' </summary>
    Friend Function RetrieveETABSSAPorSAFEGUID(Elem As Element, ByRef SAP2000GUID As String, ByRef SAFEGUID As String) As String
        Dim Param As Parameter
        Dim GUID As String = Nothing
        Try
            Dim MySchema As Schema = GetEvtaZoGuidSchema(False)
            Dim myEntity As Entity = If(MySchema IsNot Nothing, Elem.GetEntity(MySchema), Nothing)
            If myEntity IsNot Nothing AndAlso myEntity.IsValid AndAlso myEntity.Schema IsNot Nothing Then
                Dim RevitGUID As String = myEntity.Get(Of String)(MySchema.GetField("RevitUniqueId"))
                If Elem.UniqueId = RevitGUID Then
                    GUID = myEntity.Get(Of String)(MySchema.GetField("ETABSGuid"))
                    SAP2000GUID = myEntity.Get(Of String)(MySchema.GetField("SAP2000Guid"))
                    SAFEGUID = myEntity.Get(Of String)(MySchema.GetField("SAFEGuid"))
                End If
            Else
                GUID = RetrievePre2020SchemaETABSGUID(Elem)
                SAP2000GUID = GUID
                SAFEGUID = GUID
            End If
        Catch
            Param = Elem.LookupParameter("ETABS GUID")
            GUID = If(Param IsNot Nothing, Param.AsString, "")

            Param = Elem.LookupParameter("SAP2000 GUID")
            SAP2000GUID = If(Param IsNot Nothing, Param.AsString, GUID)

            Param = Elem.LookupParameter("SAFE GUID")
            SAFEGUID = If(Param IsNot Nothing, Param.AsString, GUID)
        End Try


        Return GUID
    End Function

    ''' <summary>
    ''' Tries the first older schema with the same UniqueId check; a valid but mismatched entity
    ''' returns Nothing with no further lookup. With no entity it tries the second older schema,
    ''' without the id check, and then the "ETABS GUID" parameter if the result is still null or
    ''' empty.
    ''' </summary>
    Friend Function RetrievePre2020SchemaETABSGUID(Elem As Element) As String
        Dim Param As Parameter
        Dim GUID As String = Nothing
        Try
            Dim MySchema As Schema = GetZenleLixXRevit2018GuidSchema(False)
            Dim myEntity As Entity = If(MySchema IsNot Nothing, Elem.GetEntity(MySchema), Nothing)
            If myEntity IsNot Nothing AndAlso myEntity.IsValid AndAlso myEntity.Schema IsNot Nothing Then
                Dim RevitGUID As String = myEntity.Get(Of String)(MySchema.GetField("RevitUniqueId"))
                If Elem.UniqueId = RevitGUID Then
                    GUID = myEntity.Get(Of String)(MySchema.GetField("ETABSGuid"))
                End If
            Else
                Dim ZenleLixXRevit2013GuidSchema As Schema = GetZenleLixXRevit2013GuidSchema()
                Dim ZenleLixXRevit2013GuidEntity As Entity = If(ZenleLixXRevit2013GuidSchema IsNot Nothing, Elem.GetEntity(ZenleLixXRevit2013GuidSchema), Nothing)
                If ZenleLixXRevit2013GuidEntity IsNot Nothing AndAlso ZenleLixXRevit2013GuidEntity.Schema IsNot Nothing Then
                    GUID = ZenleLixXRevit2013GuidEntity.Get(Of String)(ZenleLixXRevit2013GuidSchema.GetField("ETABSGuid"))
                End If
                If String.IsNullOrEmpty(GUID) Then
                    Param = Elem.LookupParameter("ETABS GUID")
                    GUID = If(Param IsNot Nothing, Param.AsString, "")
                End If
            End If
        Catch
            Param = Elem.LookupParameter("ETABS GUID")
            GUID = If(Param IsNot Nothing, Param.AsString, "")
        End Try


        Return GUID
    End Function

    ''' <summary>
    ''' Starts the range at a single point, so later calls to ReSetWallMinZAndMaxZ compare against a
    ''' real value rather than the default 0.
    ''' </summary>
    Private Sub SetWallMinZAndMaxZ(pt As XYZ, ByRef minz As Double, ByRef MaxZ As Double)
        minz = pt.Z
        MaxZ = pt.Z
    End Sub

    ''' <summary>
    ''' Widens the running z range to include pt; it does nothing if pt lies within it.
    ''' </summary>
    Private Sub ReSetWallMinZAndMaxZ(pt As XYZ, ByRef minz As Double, ByRef MaxZ As Double)
        minz = Min(pt.Z, minz)
        MaxZ = Max(pt.Z, MaxZ)
    End Sub


End Module
