' Copies Revit grids, floors and wall layer sections into the module's shared export records,
' registering each exported grid or floor with XMLMainElementAdd and counting it in a shared
' counter. ExportOneGrid and ExportOneFloor each increment their counter first and then fill the
' record at that 1-based index, so a record is always written to the slot just counted. Floors
' take their outline from the enabled analytical model through SetFloorArea. Opening outlines go
' through SetFloorOpenArea, which relies on ArrangeCurvesInSequence to chain the loose curves end
' to end. For both walls and floors, only the thickest layer gets a real material, which is
' exported through ExportOneMaterialFromFloor.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports System
Imports System.Collections.Generic
Imports System.Linq

Partial Module modExport

    Private Sub ExportWallLayers(ByVal Wallx As Autodesk.Revit.DB.Wall, ByRef aRvtWall As modVer3.rvtWalls)
        Dim wType As WallType = Wallx.WallType
        Dim wallstrx As CompoundStructure = Nothing
        If Not Wallx Is Nothing Then
            wallstrx = wType.GetCompoundStructure
        End If
        Dim wallLayers As IList(Of CompoundStructureLayer) = Nothing
        If Not wallstrx Is Nothing Then
            wallLayers = wallstrx.GetLayers

        End If
        ' A wall type with no compound structure or no layers is written as zero layers, with
        ' two-slot arrays of zeros.
        If wallLayers Is Nothing OrElse wallLayers.Count = 0 Then
            aRvtWall.Section.NumberLayers = 0
            aRvtWall.Section.LayerMaterialID = New Integer() {0, 0}
            aRvtWall.Section.LayerThickness = New Double() {0, 0}
            Exit Sub
        End If
        ' Only this layer gets a material ID. Every other layer is marked -1 in the loop.
        Dim layerthickest As Integer = RevitDBUtils.GetIndexOfThickestLayer(wallLayers)
        Dim numLayers As Integer = wallLayers.Count

        aRvtWall.Section.NumberLayers = numLayers
        ' ReDim to numLayers gives indices 0..numLayers and resets every entry to 0. For 3 layers,
        ' slots 1..3 are used.
        ReDim aRvtWall.Section.LayerMaterialID(numLayers)
        ReDim aRvtWall.Section.LayerThickness(numLayers)
        For I As Integer = 0 To numLayers - 1
            Dim lyx As CompoundStructureLayer = wallLayers(I)
            aRvtWall.Section.LayerThickness(I + 1) = lyx.Width
            Dim layerMaterialDone As Boolean = False
            ' When the thickest layer's own material ID is -1 (no material), or exporting that
            ' material throws, layerMaterialDone stays False and the fallback block below picks a
            ' material.
            If I <> layerthickest Then
                aRvtWall.Section.LayerMaterialID(I + 1) = -1
                layerMaterialDone = True
            ElseIf lyx.MaterialId.IntegerValue > -1 Then
                aRvtWall.Section.LayerMaterialID(I + 1) = lyx.MaterialId.IntegerValue
                Try
                    ExportOneMaterialFromFloor(lyx.MaterialId)
                    layerMaterialDone = True
                Catch ex As Exception

                End Try
            End If
            ' Fallback for the thickest layer. It takes the element's non-paint material at the
            ' same position as the layer. If nothing usable is there, it uses the wall category's
            ' material.
            If layerMaterialDone = False And I = layerthickest Then
                'create composite material on the fly
                Try
                    Dim matarray As ICollection(Of ElementId) = Wallx.GetMaterialIds(False)
                    If Not matarray Is Nothing Then
                        ' When the element lists fewer materials than the layer index, nothing
                        ' further is written. The slot keeps whatever value it already had.
                        If I < matarray.Count Then
                            Dim matidx As ElementId = matarray.ElementAt(I)
                            Dim mat As Material = TryCast(pApplication.ActiveUIDocument.Document.GetElement(matidx), Autodesk.Revit.DB.Material)
                            Dim materialType As StructuralAssetClass = StructuralAssetClass.Undefined
                            If Not mat Is Nothing Then
                                materialType = modImportNew.GetMaterialType(mat)
                            End If
                            ' A missing material, or one classed Generic or Undefined, is replaced
                            ' by the category material. A warning is logged if that material is
                            ' also Generic or Undefined.
                            If materialType = StructuralAssetClass.Generic Or materialType = StructuralAssetClass.Undefined Then
                                mat = Wallx.Category.Material
                                materialType = modImportNew.GetMaterialType(mat)
                            End If
                            If materialType = StructuralAssetClass.Generic Or
                                materialType = StructuralAssetClass.Undefined Then
                                modLogFile.AddWarning("", Wallx.Id.IntegerValue, "Other material (by category) is assigned to wall")
                            End If
                            aRvtWall.Section.LayerMaterialID(I + 1) = mat.Id.IntegerValue
                            ExportOneMaterialFromFloor(mat.Id)
                            layerMaterialDone = True
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure in the fallback becomes a logged warning. The loop then moves on
                    ' to the next layer.
                    AddWarning(ex.Message, Wallx.Id.IntegerValue, "export wall material")
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False for Nothing or on any exception. The XML element and the counter increment
    ''' happen before the Try, so a failed grid still occupies a counted slot.
    ''' </summary>
    Private Function ExportOneGrid(ByRef gridx As Grid) As Boolean
        If gridx Is Nothing Then Return False
        XMLMainElementAdd("Grid", "3", 0, Nothing, Nothing)
        ' The counter is incremented before use, so the first grid goes to RevitProjectGrids(1).
        NumberRevitProjectGrids += 1
        Try
            With RevitProjectGrids(NumberRevitProjectGrids)
                .GUIDS.RevitGUID = gridx.UniqueId
                Dim SAP2000Guid, SAFEGuid As String
                SAP2000Guid = ""
                SAFEGuid = ""
                ' The first GUID comes back as the return value, and the other two come back
                ' through the ByRef arguments initialised to empty strings just above.
                .GUIDS.ETABSGUID = RetrieveETABSSAPorSAFEGUID(gridx, SAP2000Guid, SAFEGuid)
                .GUIDS.SAP2000GUID = SAP2000Guid
                .GUIDS.SAFEGUID = SAFEGuid
                .ID = gridx.Id.IntegerValue
                .Name = gridx.Name
                .IsCurved = CByte(gridx.IsCurved)
                .StartPointX = gridx.Curve.GetEndPoint(0).X
                .StartPointY = gridx.Curve.GetEndPoint(0).Y
                .StartPointZ = gridx.Curve.GetEndPoint(0).Z
                .EndPointX = gridx.Curve.GetEndPoint(1).X
                .EndPointY = gridx.Curve.GetEndPoint(1).Y
                .EndPointZ = gridx.Curve.GetEndPoint(1).Z
                Dim gridCurve = gridx.Curve
                ' Arc grids store the number returned by ExportOneArc. Straight grids store 0, so
                ' arcNo = 0 means a straight line.
                If TypeOf (gridCurve) Is Arc Then
                    Dim anArc As Arc = gridCurve
                    .arcNo = ExportOneArc(anArc)
                Else
                    .arcNo = 0
                End If
            End With
        Catch e As Exception
            AddWarning(e.Message, gridx.Id.IntegerValue, "export grid line")
            Return False
        End Try
        ' The progress line is refreshed only after a successful export. It shows the count so far
        ' against MaxRevitGrids.
        sForm.lstActivity.Items(3) = "  Total Grids Processed...(" & Trim(Str(NumberRevitProjectGrids)) & "/" & Trim(Str(MaxRevitGrids)) & ")"
        sForm.lstActivity.Refresh()
        Return True
    End Function

    ''' <summary>
    ''' Exports a floor only when it has an analytical model that is enabled; otherwise it returns
    ''' False without touching the counter. The layer and material rules are the same as in
    ''' ExportWallLayers.
    ''' </summary>
    Private Function ExportOneFloor(ByVal Floor As Floor) As Boolean
        If Floor Is Nothing Then Return False
        Dim floorModel = Floor.GetAnalyticalModel()
        If floorModel Is Nothing OrElse Not floorModel.IsEnabled Then
            Return False
        End If
        XMLMainElementAdd("Floor", "4", 0, Nothing, Nothing)
        ' As with grids, the slot is counted before the Try. A later exception leaves it counted
        ' but partly filled.
        NumberRevitProjectFloors += 1
        Try
            Dim floorStructure As CompoundStructure = Floor.FloorType.GetCompoundStructure
            Dim LayerCount As Integer
            Dim layers As IList(Of CompoundStructureLayer) = floorStructure.GetLayers
            LayerCount = layers.Count
            With RevitProjectFloors(NumberRevitProjectFloors)
                Dim guidSAP2000, guidSafe As String
                guidSAP2000 = ""
                guidSafe = ""
                .GUIDS.RevitGUID = Floor.UniqueId
                .ID = Floor.Id.IntegerValue
                .Name = Floor.Name
                .GUIDS.ETABSGUID = RetrieveETABSSAPorSAFEGUID(Floor, guidSAP2000, guidSafe)
                .GUIDS.SAP2000GUID = guidSAP2000
                .GUIDS.SAFEGUID = guidSafe
                Dim curves As IList(Of Curve) = floorModel.GetCurves(AnalyticalCurveType.ActiveCurves)
                ' The outline comes from the analytical model's active curves, not from the
                ' physical slab geometry.
                SetFloorArea(RevitProjectFloors(NumberRevitProjectFloors), curves)
                .Section.Name = Floor.FloorType.Name
                .Section.ID = Floor.FloorType.Id.IntegerValue
                .Section.NumberLayers = LayerCount
                ' With zero layers the arrays still get index 1, so later readers of slot 1 find a
                ' 0.
                If .Section.NumberLayers > 0 Then
                    ReDim .Section.LayerMaterialID(LayerCount)
                    ReDim .Section.LayerThickness(LayerCount)
                Else
                    ReDim .Section.LayerMaterialID(1)
                    ReDim .Section.LayerThickness(1)
                End If
                ' As for walls, only this layer keeps its material. Every other layer is written
                ' as -1.
                Dim layerCritical As Integer = RevitDBUtils.GetIndexOfThickestLayer(layers)
                Dim lyx As CompoundStructureLayer
                For I As Integer = 0 To LayerCount - 1
                    lyx = layers(I)
                    ' A Nothing layer is written as zero thickness with no material, and its
                    ' parameters are skipped.
                    If lyx Is Nothing Then
                        .Section.LayerThickness(I + 1) = 0.0#
                        .Section.LayerMaterialID(I + 1) = -1
                    Else
                        ExportOneFloorLayerParameters(I + 1, lyx, .Section)
                        .Section.LayerThickness(I + 1) = lyx.Width
                        Dim layerMaterialDone As Boolean = False
                        If I <> layerCritical Then
                            .Section.LayerMaterialID(I + 1) = -1
                            layerMaterialDone = True
                        ElseIf lyx.MaterialId.IntegerValue > -1 Then
                            .Section.LayerMaterialID(I + 1) = lyx.MaterialId.IntegerValue
                            Try
                                ExportOneMaterialFromFloor(lyx.MaterialId)
                                layerMaterialDone = True
                            Catch ex As Exception

                            End Try
                        End If
                        ' Same fallback as for walls. The floor's non-paint material at the
                        ' layer's position is used first, and then the floor category's material
                        ' if that one is missing, Generic or Undefined.
                        If layerMaterialDone = False And I = layerCritical Then
                            'create composite material on the fly
                            Try
                                Dim matarray As ICollection(Of ElementId) = Floor.GetMaterialIds(False)
                                If Not matarray Is Nothing Then
                                    If I < matarray.Count Then
                                        Dim matidx As ElementId = matarray.ElementAt(I)
                                        Dim mat As Material = TryCast(pApplication.ActiveUIDocument.Document.GetElement(matidx), Autodesk.Revit.DB.Material)
                                        Dim materialType As StructuralAssetClass = StructuralAssetClass.Undefined
                                        If Not mat Is Nothing Then
                                            materialType = modImportNew.GetMaterialType(mat)
                                        End If
                                        If materialType = StructuralAssetClass.Generic Or materialType = StructuralAssetClass.Undefined Then
                                            mat = Floor.Category.Material
                                            materialType = modImportNew.GetMaterialType(mat)
                                        End If
                                        If materialType = StructuralAssetClass.Generic Or materialType = StructuralAssetClass.Undefined Then
                                            modLogFile.AddWarning("", Floor.Id.IntegerValue, "Other material (by category) is assigned to floor")
                                        End If
                                        .Section.LayerMaterialID(I + 1) = mat.Id.IntegerValue
                                        ExportOneMaterialFromFloor(mat.Id)
                                        layerMaterialDone = True
                                    End If
                                End If
                            Catch ex As Exception
                                AddWarning(ex.Message, Floor.Id.IntegerValue, "export floor material")
                            End Try
                        End If
                    End If
                Next I
                ' The computed host area parameter is stored in .Length when the floor has one.
                ' Otherwise the field is left as it was.
                Dim floor_param = Floor.Parameter(BuiltInParameter.HOST_AREA_COMPUTED)
                If Not floor_param Is Nothing Then .Length = floor_param.AsDouble()
            End With
        Catch e As Exception
            AddWarning(e.Message, Floor.Id.IntegerValue, "export floor")
            Return False
        End Try
        ' The progress line is refreshed only while the count is within MaxRevitFloors.
        If NumberRevitProjectFloors <= MaxRevitFloors Then
            sForm.lstActivity.Items(6) = "  Total Floors Processed...(" & Trim(Str(NumberRevitProjectFloors)) & "/" & Trim(Str(MaxRevitFloors)) & ")"
            sForm.lstActivity.Refresh()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the floor outline as one or more closed loops. Each loop becomes an entry in Areas,
    ''' starting from index 1. A loop ends when a curve's far end returns to the loop's first point
    ''' within 0.01, after which the next curve starts a new area. A four-line rectangle gives one
    ''' area with 8 points, because each line tessellates to its two end points.
    ''' </summary>
    Private Sub SetFloorArea(ByRef aFloor As modVer3.rvtFloors, ByVal curves As IList(Of Curve))

        aFloor.NumberPoints = curves.Count
        ReDim aFloor.X(aFloor.NumberPoints)
        ReDim aFloor.y(aFloor.NumberPoints)
        ReDim aFloor.z(aFloor.NumberPoints)
        Dim firstEndPoint As XYZ = New XYZ(0.0#, 0.0#, 0.0#)

        Dim arcMaster As Integer = 0
        Dim numWallPts As Integer = 0
        Dim ptBegin As XYZ = New XYZ(0.0#, 0.0#, 0.0#)
        Dim ptFin As XYZ = New XYZ(0.0#, 0.0#, 0.0#)
        For I As Integer = 1 To curves.Count
            Dim CurveI As Curve = curves(I - 1)
            ' At the start of a loop, the direction is taken from the end this curve shares with
            ' the next curve. That shared end becomes ptFin, and the other end becomes ptBegin.
            If numWallPts = 0 Then
                Dim nextCurveI As Curve = Nothing
                If I < curves.Count Then nextCurveI = curves.Item(I)
                Dim endI As Integer = 0
                Dim endINext As Integer = 0
                ' A loop-starting curve with no common end with its successor is skipped entirely.
                ' Its X/y/z slot stays 0 and no area is opened for it.
                If Not ZenleLixXRevitGeom.CurvesCommonEnds(CurveI, nextCurveI, endI, endINext) Then
                    Continue For
                End If
                ptBegin = CurveI.GetEndPoint((endI + 1) Mod 2)
                ptFin = CurveI.GetEndPoint(endI)
            Else
                ' Inside a loop, the curve is oriented so that its start matches the previous
                ' curve's finish point. If the start doesn't match, the curve is taken reversed.
                If ZenleLixXRevitGeom.SameDBXYZs(CurveI.GetEndPoint(0), ptFin, 0.01) Then
                    ptBegin = CurveI.GetEndPoint(0)
                    ptFin = CurveI.GetEndPoint(1)
                Else
                    ptBegin = CurveI.GetEndPoint(1)
                    ptFin = CurveI.GetEndPoint(0)
                End If
            End If
            aFloor.X(I) = ptBegin.X
            aFloor.y(I) = ptBegin.Y
            aFloor.z(I) = ptBegin.Z
            ' The first curve of a loop opens a new area and records the point the loop must
            ' return to.
            If numWallPts = 0 Then
                arcMaster += 1
                ReDim Preserve aFloor.Areas(arcMaster)
                aFloor.NumberAreas = arcMaster
                firstEndPoint = ptBegin
            End If
            Dim curveArcNo = 0
            Dim pointsList As List(Of XYZ)
            ' Arcs contribute only their two end points plus an arc number. Other curves
            ' contribute all tessellated points, taken in the curve's own parameter order.
            If TypeOf (CurveI) Is Arc Then
                curveArcNo = ExportOneArc(TryCast(CurveI, Arc))
                pointsList = New List(Of XYZ)() From {
                        CurveI.GetEndPoint(0),
                        CurveI.GetEndPoint(1)
                    }
            Else
                pointsList = New List(Of XYZ)(CurveI.Tessellate())
            End If
            For iPoint As Integer = 0 To pointsList.Count - 1
                numWallPts = numWallPts + 1
                aFloor.Areas(arcMaster).NumberPoints = numWallPts
                ReDim Preserve aFloor.Areas(arcMaster).Ptx(numWallPts)
                ReDim Preserve aFloor.Areas(arcMaster).Pty(numWallPts)
                ReDim Preserve aFloor.Areas(arcMaster).Ptz(numWallPts)
                ReDim Preserve aFloor.Areas(arcMaster).arcNo(numWallPts)
                aFloor.Areas(arcMaster).Ptx(numWallPts) = pointsList(iPoint).X
                aFloor.Areas(arcMaster).Pty(numWallPts) = pointsList(iPoint).Y
                aFloor.Areas(arcMaster).Ptz(numWallPts) = pointsList(iPoint).Z
                ' In each curve's run of points, the first point carries the curve's arc number (0
                ' for non-arcs), the last point carries 0, and the middle points carry -1. A
                ' 5-point spline gives 0, -1, -1, -1, 0.
                aFloor.Areas(arcMaster).arcNo(numWallPts) = If(iPoint > 0, If(iPoint = pointsList.Count - 1, 0, -1), curveArcNo)
            Next
            ' Closing the loop resets the point count, so the next curve is treated as the start
            ' of a new area.
            If ZenleLixXRevitGeom.SameDBXYZs(firstEndPoint, ptFin, 0.01) Then
                numWallPts = 0
            End If
        Next I
    End Sub


    ''' <summary>
    ''' Writes an opening as a single area. Points come from the chained curve sequence, with one
    ''' extra trailing X/y/z slot set to zero.
    ''' </summary>
    Private Sub SetFloorOpenArea(ByRef aFloor As modVer3.rvtFloors, ByVal openCurves As CurveArray)
        Dim reversals As List(Of Boolean) = New List(Of Boolean)()
        Dim curvesSequence As List(Of Curve) = ArrangeCurvesInSequence(openCurves, reversals)
        ' Only area 1 is used. Earlier data in that slot is preserved, but its point arrays are
        ' resized below.
        ReDim Preserve aFloor.Areas(1)
        aFloor.NumberAreas = 1
        aFloor.NumberPoints = curvesSequence.Count
        ' The arrays are sized NumberPoints + 1 so that the final slot can hold the zero point
        ' written at the end.
        ReDim aFloor.X(aFloor.NumberPoints + 1)
        ReDim aFloor.y(aFloor.NumberPoints + 1)
        ReDim aFloor.z(aFloor.NumberPoints + 1)

        aFloor.Areas(1).NumberPoints = aFloor.NumberPoints
        ReDim Preserve aFloor.Areas(1).Ptx(aFloor.NumberPoints)
        ReDim Preserve aFloor.Areas(1).Pty(aFloor.NumberPoints)
        ReDim Preserve aFloor.Areas(1).Ptz(aFloor.NumberPoints)
        ReDim Preserve aFloor.Areas(1).arcNo(aFloor.NumberPoints)
        ' A lone arc here is a full circle, because ArrangeCurvesInSequence returns a single curve
        ' only for an unbound arc. It is stored as its centre plus the number from
        ' ExportOneCircle.
        If curvesSequence.Count = 1 AndAlso TypeOf (curvesSequence(0)) Is Arc Then
            ' dealing with a circular area
            Dim anArc As Arc = CType(curvesSequence(0), Arc)
            aFloor.X(1) = anArc.Center.X
            aFloor.y(1) = anArc.Center.Y
            aFloor.z(1) = anArc.Center.Z
            aFloor.Areas(1).Ptx(1) = aFloor.X(1)
            aFloor.Areas(1).Pty(1) = aFloor.y(1)
            aFloor.Areas(1).Ptz(1) = aFloor.z(1)

            aFloor.Areas(1).arcNo(1) = ExportOneCircle(anArc)

        Else
            For iSeq As Integer = 0 To curvesSequence.Count - 1
                Dim curveI As Curve = curvesSequence.Item(iSeq)
                ' The point is the curve's start in traversal direction. A reversed curve starts
                ' at end 1.
                Dim ptI As XYZ = If(reversals.Item(iSeq), curveI.GetEndPoint(1), curveI.GetEndPoint(0))
                aFloor.X(iSeq + 1) = ptI.X
                aFloor.y(iSeq + 1) = ptI.Y
                aFloor.z(iSeq + 1) = ptI.Z
                aFloor.Areas(1).Ptx(iSeq + 1) = ptI.X
                aFloor.Areas(1).Pty(iSeq + 1) = ptI.Y
                aFloor.Areas(1).Ptz(iSeq + 1) = ptI.Z
                If TypeOf (curveI) Is Arc Then
                    Dim anArc As Arc = CType(curveI, Arc)
                    aFloor.Areas(1).arcNo(iSeq + 1) = ExportOneArc(anArc)
                Else
                    aFloor.Areas(1).arcNo(iSeq + 1) = 0
                End If
            Next
        End If

        ' The extra trailing slot is always set to the origin.
        aFloor.X(aFloor.NumberPoints + 1) = 0.0#
        aFloor.y(aFloor.NumberPoints + 1) = 0.0#
        aFloor.z(aFloor.NumberPoints + 1) = 0.0#
    End Sub


    ''' <summary>
    ''' Chains curves end to end, starting from the first curve in its own direction. It fills
    ''' reversals with one flag per returned curve, True when that curve is walked from end 1 to end
    ''' 0. Curves not reachable through the chain are left out.
    ''' </summary>
    Private Function ArrangeCurvesInSequence(openCurves As CurveArray, reversals As List(Of Boolean)) As List(Of Curve)
        ' A single unbound arc (a full circle) is returned as is. Any other single curve gives an
        ' empty list, and reversals is left untouched.
        If openCurves.Size = 1 AndAlso Not openCurves.Item(0).IsBound AndAlso TypeOf (openCurves.Item(0)) Is Arc Then
            Return New List(Of Curve)() From {openCurves.Item(0)}
        End If
        If openCurves.Size = 1 Then Return New List(Of Curve)()
        Dim outSequence As List(Of Curve) = New List(Of Curve)()
        reversals.Clear()
        Dim curvesleft As List(Of Curve) = New List(Of Curve)()
        For iCurve As Integer = 0 To openCurves.Size - 1
            curvesleft.Add(openCurves.Item(iCurve))
        Next
        ' Trace for lines A (0,0 to 1,0), B (1,1 to 1,0), C (1,1 to 0,1) and D (0,1 to 0,0). B
        ' joins A at its end 1, so B is reversed, and C and D then follow forward. The result is
        ' A, B, C, D with flags False, True, False, False.
        Dim curveNext As Curve = curvesleft(0)
        Dim reverseNext As Boolean = False
        While curvesleft.Count >= 1
            ' The joining point is the current curve's far end in traversal direction: end 1
            ' normally, or end 0 when the curve is reversed.
            Dim ptCommon As XYZ = If(reverseNext, curveNext.GetEndPoint(0), curveNext.GetEndPoint(1))
            curvesleft.Remove(curveNext)
            Dim nextReverse As Boolean = False
            Dim iNextAttached As Integer = 0
            Dim hasNext As Boolean = False
            ' The first remaining curve with an end within 0.01 of the joining point is taken.
            ' Matching on its end 0 means forward, and matching on its end 1 means reversed.
            For iCurve As Integer = 0 To curvesleft.Count - 1
                Dim curveI As Curve = curvesleft(iCurve)
                Dim ptI0 As XYZ = curveI.GetEndPoint(0)
                Dim ptI1 As XYZ = curveI.GetEndPoint(1)
                If ZenleLixXRevitGeom.SameDBXYZs(ptI0, ptCommon, 0.01) Then
                    iNextAttached = iCurve
                    nextReverse = False
                    hasNext = True
                    Exit For
                ElseIf ZenleLixXRevitGeom.SameDBXYZs(ptI1, ptCommon, 0.01) Then
                    iNextAttached = iCurve
                    nextReverse = True
                    hasNext = True
                    Exit For
                End If
            Next iCurve
            ' The current curve and its flag are appended together, so the two lists keep equal
            ' length.
            outSequence.Add(curveNext)
            reversals.Add(reverseNext)
            ' The walk stops when nothing attaches, including after the last curve has been
            ' removed. This return is the usual exit from the loop.
            If Not hasNext Then
                Return outSequence
            End If
            curveNext = curvesleft(iNextAttached)
            reverseNext = nextReverse
        End While
        Return outSequence
    End Function
End Module
