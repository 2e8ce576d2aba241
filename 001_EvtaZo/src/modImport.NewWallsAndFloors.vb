' Reconciles Revit structural elements with an imported model held in S_AutoDeskModel. Existing
' area loads are matched to imported records and then erased, flagged for replacement or edited in
' place. Walls and floors are switched to a cached or newly duplicated type named after the
' imported section, and missing levels, walls, wall openings and floors are created. The module
' flags ImportGeometry and ImportDesigns decide which edits run, and EXRFileVersionNumber decides
' how new records are recognized: an ID test below version 5, and absence from the passed
' dictionaries from version 5 on. The Add routines share one progress line in sForm.lstActivity
' through currentListIndex, and each advances it only when it added something.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Partial Module modImport

    ''' <summary>
    ''' Returns the matched indices into AutodeskModel.RevitAreaLoads, or Nothing when there is no
    ''' match or the load is to be erased; eraseIt and replaceIt are outputs for the caller to act
    ''' on. The checks run in a fixed order: match, design erasure, geometry replacement, erasure
    ''' for version 3/4 files, then in-place design edits. Each early return skips the stages after
    ''' it, so a load flagged for replacement never receives the load case or force edits.
    ''' </summary>
    Private Function UpdateOneRevitAreaLoad(ByVal AutodeskModel As S_AutoDeskModel, ByRef anAreaLoad As Autodesk.Revit.DB.Structure.AreaLoad, ByRef replaceIt As Boolean, ByRef eraseIt As Boolean, ByVal logIt As Boolean) As List(Of Integer)
        Dim zenlelixID As String = ""
        ' The reference-name parameter gives a third matching key besides the element id and
        ' unique id; when the parameter is absent an empty string is passed instead.
        Dim param As Autodesk.Revit.DB.Parameter = anAreaLoad.get_Parameter(BuiltInParameter.ELEM_REFERENCE_NAME)
        If param IsNot Nothing Then
            zenlelixID = param.AsString()
        End If
        Dim indices As List(Of Integer) = AutodeskModel.GetRevitAreaLoadIndices(anAreaLoad.Id.IntegerValue, anAreaLoad.UniqueId, zenlelixID)
        ' An unmatched load is flagged for erasure only under geometry import; otherwise it is
        ' left as it is. Both paths return Nothing.
        If indices Is Nothing Then
            If ImportGeometry Then
                eraseIt = True
            End If
            Return Nothing
        End If

        If ImportDesigns Then
            Dim smallAmount As Double = 0.000000685217796476610
            ' An axis counts as loaded if any of the three force vectors exceeds smallAmount on
            ' it. For a load of (0,0,-2) at every point, X and Y are unloaded and count as erased,
            ' so eraseIt depends only on wasAreaLoadZErased.
            Dim LoadXExists As Boolean = (Math.Abs(anAreaLoad.ForceVector1.X) > smallAmount Or Math.Abs(anAreaLoad.ForceVector2.X) > smallAmount Or Math.Abs(anAreaLoad.ForceVector3.X) > smallAmount)
            Dim LoadYExists As Boolean = (Math.Abs(anAreaLoad.ForceVector1.Y) > smallAmount Or Math.Abs(anAreaLoad.ForceVector2.Y) > smallAmount Or Math.Abs(anAreaLoad.ForceVector3.Y) > smallAmount)
            Dim LoadZExists As Boolean = (Math.Abs(anAreaLoad.ForceVector1.Z) > smallAmount Or Math.Abs(anAreaLoad.ForceVector2.Z) > smallAmount Or Math.Abs(anAreaLoad.ForceVector3.Z) > smallAmount)
            Dim XErased As Boolean = Not LoadXExists OrElse AutodeskModel.wasAreaLoadXErased(anAreaLoad.UniqueId, zenlelixID)
            Dim yErased As Boolean = Not LoadYExists OrElse AutodeskModel.wasAreaLoadYErased(anAreaLoad.UniqueId, zenlelixID)
            Dim ZErased As Boolean = Not LoadZExists OrElse AutodeskModel.wasAreaLoadZErased(anAreaLoad.UniqueId, zenlelixID)
            ' The load is erased only when every axis is either unloaded or reported erased by the
            ' model.
            eraseIt = XErased AndAlso yErased AndAlso ZErased
            If eraseIt Then
                Return Nothing
            End If
        End If

        If ImportGeometry Then
            ' Location is compared against the first matched record only. A mismatch returns at
            ' once, so the caller replaces the element and the design edits below are skipped.
            replaceIt = Not SameAreaLoadLocation(AutodeskModel.RevitAreaLoads(indices.First), anAreaLoad, AutodeskModel.RevitArcs)
            If replaceIt Then
                Return indices
            End If
        End If

        If EXRFileVersionNumber = 3 OrElse EXRFileVersionNumber = 4 Then
            ' This reassigns eraseIt, overriding the false left by the design stage, and it can
            ' only become true under geometry import.
            eraseIt = ImportGeometry AndAlso AutodeskModel.wasetabs9AreaLoadErased(indices.First)
            If eraseIt Then
                Return Nothing
            End If
        End If

        If ImportDesigns Then
            Dim loadCaseID As ElementId = ElementId.InvalidElementId
            Dim LoadX As Double = 0.0
            Dim LoadY As Double = 0.0
            Dim LoadZ As Double = 0.0
            ' Loads from all matched records are summed component-wise into one vector. The load
            ' case comes from the first record whose name resolves to a valid id, because the
            ' lookup is retried only while loadCaseID is still invalid.
            For Each index As Integer In indices
                With AutodeskModel.RevitAreaLoads(index)
                    If loadCaseID = ElementId.InvalidElementId Then
                        loadCaseID = FindLoadCaseIdFromName(.LoadCaseName)
                    End If
                    LoadX += .LoadX
                    LoadY += .LoadY
                    LoadZ += .LoadZ
                End With
            Next

            ' The case is reassigned only when it resolved and differs from the current one; the
            ' change is logged only if the element fetched is a LoadCase.
            If loadCaseID <> ElementId.InvalidElementId AndAlso anAreaLoad.LoadCaseId <> loadCaseID Then
                anAreaLoad.LoadCaseId = loadCaseID
                Dim theLoadCase As Autodesk.Revit.DB.Structure.LoadCase = TryCast(pApplication.ActiveUIDocument.Document.GetElement(loadCaseID), Autodesk.Revit.DB.Structure.LoadCase)
                If theLoadCase IsNot Nothing Then
                    LogChange("Changed Area Load load case", anAreaLoad.Id, "to " & theLoadCase.Name)
                End If
            End If

            Dim paramChanged As Boolean
            ' Sets ELEMENT_IS_CURVE_DRIVEN to 0 before the force vectors are compared and written.
            Dim replacedParam As Boolean = RevitDBUtils.SetIntegerParameter(anAreaLoad, BuiltInParameter.ELEMENT_IS_CURVE_DRIVEN, 0, paramChanged)

            Dim zenlelixLoadDirectionVec As New XYZ(LoadX, LoadY, LoadZ)
            Dim numberPoints As Integer = anAreaLoad.NumRefPoints
            ' Compares the summed vector with each force vector in use, with a tolerance of 0.01,
            ' and stops at the first mismatch. NumRefPoints decides whether ForceVector2 and
            ' ForceVector3 are checked. If all of them match, nothing is written and nothing is
            ' logged.
            Dim vectorChanged As Boolean = Not zenlelixLoadDirectionVec.IsAlmostEqualTo(anAreaLoad.ForceVector1, 0.01)
            If numberPoints >= 2 And Not vectorChanged Then
                vectorChanged = Not zenlelixLoadDirectionVec.IsAlmostEqualTo(anAreaLoad.ForceVector2, 0.01)
            End If
            If numberPoints >= 3 And Not vectorChanged Then
                vectorChanged = Not zenlelixLoadDirectionVec.IsAlmostEqualTo(anAreaLoad.ForceVector3, 0.01)
            End If
            If vectorChanged Then
                ' Every vector in use receives the same summed value, so a load that varied across
                ' its reference points becomes uniform.
                anAreaLoad.ForceVector1 = zenlelixLoadDirectionVec
                If numberPoints >= 2 Then
                    anAreaLoad.ForceVector2 = zenlelixLoadDirectionVec
                End If
                If numberPoints >= 3 Then
                    anAreaLoad.ForceVector3 = zenlelixLoadDirectionVec
                End If
                LogChange("Changed Area Load load magnitude", anAreaLoad.Id, "")
            End If
        End If
        Return indices
    End Function

    ''' <summary>
    ''' Treats two loads as co-located when their characteristic point sets are equal. On the
    ''' imported side these are plane-area vertices plus arc end points and centres; on the Revit
    ''' side they are the curve end points of the largest loop plus arc centres. DBXYZCompare(0.01)
    ''' merges points within tolerance, so shared end points of consecutive curves collapse into one
    ''' entry. Inner loops are ignored.
    ''' </summary>
    Private Function SameAreaLoadLocation(ByVal CISLoad As rvtAreaLoads, ByVal revitLoad As AreaLoad, ByVal zenlelixArcs() As rvtArcs) As Boolean
        Dim ZENLELIXArea As rvtPlaneArea = GetAreaLoadPlaneArea(CISLoad)
        ' numPnts is 0 and the coordinate arrays are Nothing because the plane area supplies the
        ' points.
        Dim ZENLELIXPts As SortedSet(Of XYZ) = rvtAreaCharacteristicDBXYZs(0, ZENLELIXArea, Nothing, Nothing, Nothing, zenlelixArcs)
        Dim RevitPts As New SortedSet(Of XYZ)(New ZenleLixXRevitGeom.DBXYZCompare(0.01))
        Dim loops As IList(Of CurveLoop) = revitLoad.GetLoops()
        Dim loopIndex As Integer = IndexOfLargestAreaLoadLoop(loops)
        Dim largestLoop As CurveLoop = loops.Item(loopIndex)
        For Index As Integer = 0 To largestLoop.Count() - 1
            Dim aCurve As Curve = largestLoop.ElementAtOrDefault(Index)
            RevitPts.Add(aCurve.GetEndPoint(0))
            RevitPts.Add(aCurve.GetEndPoint(1))
            ' Arc centres are added because the imported side records a centre for each arc edge,
            ' and without them the two sets could not match.
            If TypeOf aCurve Is Arc Then
                Dim arcCurve As Arc = TryCast(aCurve, Arc)
                RevitPts.Add(arcCurve.Center)
            End If
        Next
        Return RevitPts.SetEquals(ZENLELIXPts)
    End Function
    ''' <summary>
    ''' Builds a tolerance-merged point set, either from planeArea when it has points or else from
    ''' the 1-based x, y and z arrays of length numPnts. The index (j Mod n)+1 gives the next vertex
    ''' and wraps the last one to the first. With n=4, j=1..4 yields 2,3,4,1, so each vertex is
    ''' added once.
    ''' </summary>
    Private Function rvtAreaCharacteristicDBXYZs(ByVal numPnts As Integer, ByVal planeArea As rvtPlaneArea, ByVal x As Double(), ByVal y As Double(), ByVal z As Double(), ByVal zenlelixArcs() As rvtArcs) As SortedSet(Of XYZ)
        Dim m As XYZ
        Dim pointSet As New SortedSet(Of XYZ)(New ZenleLixXRevitGeom.DBXYZCompare(0.01))

        If planeArea.NumberPoints > 0 Then
            For j As Integer = 1 To planeArea.NumberPoints
                ' An edge with arc number greater than 0 contributes that arc's end point and
                ' centre from zenlelixArcs instead of the next vertex.
                If planeArea.arcNo(j) > 0 Then
                    Dim theArc As rvtArcs = zenlelixArcs(planeArea.arcNo(j))
                    m = theArc.EndPoint
                    pointSet.Add(m)
                    m = theArc.CenterPoint
                    pointSet.Add(m)
                Else
                    Dim index As Integer = (j Mod planeArea.NumberPoints) + 1
                    m = New XYZ(planeArea.Ptx(index), planeArea.Pty(index), planeArea.Ptz(index))
                    pointSet.Add(m)
                End If
            Next
        Else
            For i As Integer = 1 To numPnts
                Dim index As Integer = (i Mod numPnts) + 1
                m = New XYZ(x(index), y(index), z(index))
                pointSet.Add(m)
            Next
        End If
        Return pointSet
    End Function

    ''' <summary>
    ''' Imported walls with zero thickness are skipped. Otherwise the wall keeps its type only when
    ''' the mapped section name matches it case-insensitively and the construction is identical. If
    ''' not, the wall moves to the cached type of that name, or to a duplicate of its current type
    ''' rebuilt with the imported thickness and material, which is then cached. Any exception
    ''' becomes a warning tied to the wall id.
    ''' </summary>
    Friend Sub UpdateWallThicknessAndSection(ByVal AutodeskModel As S_AutoDeskModel, ByVal revitwall As Autodesk.Revit.DB.Wall, ByVal ZENLELIXWall As rvtWalls, ByVal logIt As Boolean)
        If ZENLELIXWall.Thickness = 0 Then Exit Sub
        Try
            Dim zenlelixSectionName As String = ZENLELIXWall.Section.Name(True)
            ' The cross-reference map renames imported section names before they are compared and
            ' used as cache keys.
            If ZENLELIXWallSectionXReference.ContainsKey(zenlelixSectionName) Then zenlelixSectionName = ZENLELIXWallSectionXReference(zenlelixSectionName)
            Dim revitSectionName As String = revitwall.WallType.Name
            If String.Compare(zenlelixSectionName, revitSectionName, True) = 0 Then
                If IsIdenticalWallTypeConstruction(AutodeskModel, revitwall.WallType, ZENLELIXWall) Then
                    Exit Sub
                End If
            End If
            Dim newWallType As WallType = Nothing
            If AvailableWallTypes.ContainsKey(zenlelixSectionName) Then newWallType = AvailableWallTypes(zenlelixSectionName)
            If newWallType IsNot Nothing Then
                ' When the cache already holds the wall's current type, this Id check leaves the
                ' wall unchanged, even though the construction test above failed.
                If newWallType.Id <> revitwall.WallType.Id Then
                    revitwall.WallType = newWallType
                    If logIt Then revitwall.WallType = newWallType
                    If logIt Then LogChange("Changed Wall type", revitwall.Id, "to " & newWallType.Name)
                End If
            Else
                ' Duplicating the current type carries over any properties that
                ' UpdateCompoundStructureLayers does not touch. A failure here lands in the Catch
                ' block as a warning.
                Dim duplicatedWallType As WallType = revitwall.WallType.Duplicate(zenlelixSectionName)
                ' The material number is the larger of the wall's and its section's numbers.
                Dim zenlelixMatNo As Integer = Math.Max(ZENLELIXWall.MatNo, ZENLELIXWall.Section.MatNo)
                Dim revitMatId As String = ""
                GetRevitMaterialIdFromMatNo(AutodeskModel, zenlelixMatNo, revitMatId)
                UpdateCompoundStructureLayers(duplicatedWallType, ZENLELIXWall.Thickness, revitMatId, False, Nothing, False)
                revitwall.WallType = duplicatedWallType
                If logIt Then LogChange("Changed Wall type", revitwall.Id, "to " & duplicatedWallType.Name)
                ' Caching the new type under the section name lets later walls with the same
                ' section reuse it instead of duplicating again.
                AvailableWallTypes(zenlelixSectionName) = revitwall.WallType
            End If
        Catch ex As Exception
            AddWarning(ex.Message, revitwall.Id.IntegerValue, "update wall type")

        End Try
    End Sub

    ''' <summary>
    ''' Writes ZENLELIXFloor.Length into STRUCTURAL_FLOOR_REF_ANGLE with a tolerance of 0.001. The
    ''' change is logged only when SetDoubleParameter reports an actual change, and a failure adds a
    ''' warning. The result is the parameter call's success.
    ''' </summary>
    Private Function UpdateFloorSpanDirection(ByRef theFloor As Autodesk.Revit.DB.Floor, ByVal ZENLELIXFloor As rvtFloors, ByVal logIt As Boolean) As Boolean
        Dim paramChanged As Boolean = False
        Dim tolerance As Double = 0.001
        Dim paramSuccess As Boolean = RevitDBUtils.SetDoubleParameter(theFloor, BuiltInParameter.STRUCTURAL_FLOOR_REF_ANGLE, ZENLELIXFloor.Length, tolerance, paramChanged)
        If logIt And paramChanged Then LogChange("Changed floor span direction", theFloor.Id, "")
        If Not paramSuccess Then AddWarning("", theFloor.Id.IntegerValue, "Unable to update floor span")
        Return paramSuccess
    End Function
    ''' <summary>
    ''' The span direction is updated first, so it changes even when a thickness of 0 or less makes
    ''' the routine exit early. The type selection then follows the wall routine: name mapping, a
    ''' construction check, the cache, or a duplicate. For deck floors, the composite default
    ''' thickness is set to TotalThickness only when the type actually changes, with a tolerance of
    ''' 1/96.
    ''' </summary>
    Friend Sub UpdateFloorDirectionThicknessAndSection(ByVal AutodeskModel As S_AutoDeskModel, ByVal revitfloor As Autodesk.Revit.DB.Floor, ByVal ZENLELIXFloor As rvtFloors, ByVal logIt As Boolean)
        Dim paramChanged As Boolean
        Dim tolerance As Double = 1.0 / 96.0
        Try
            UpdateFloorSpanDirection(revitfloor, ZENLELIXFloor, logIt)
            If ZENLELIXFloor.Thickness <= 0 Then Exit Sub

            ' Version 3 files pass True to the section-name builder; other versions pass False.
            Dim isETABS As Boolean = EXRFileVersionNumber = 3
            Dim zenlelixSectionName As String = ZENLELIXFloor.Section.Name(isETABS)
            If ZENLELIXFloorSectionXReference.ContainsKey(zenlelixSectionName) Then _
                            zenlelixSectionName = ZENLELIXFloorSectionXReference(zenlelixSectionName)
            Dim revitSectionName As String = revitfloor.FloorType.Name
            If String.Compare(zenlelixSectionName, revitSectionName, True) = 0 Then
                If IsIdenticalFloorTypeConstruction(AutodeskModel, revitfloor.FloorType, ZENLELIXFloor) Then
                    Exit Sub
                End If
            End If
            Dim newFloorType As FloorType = Nothing
            If AvailableFloorTypes.ContainsKey(zenlelixSectionName) Then newFloorType = AvailableFloorTypes(zenlelixSectionName)
            If newFloorType IsNot Nothing Then
                If newFloorType.Id <> revitfloor.FloorType.Id Then
                    revitfloor.FloorType = newFloorType
                    If logIt Then LogChange("Changed Floor type", revitfloor.Id, "to " & newFloorType.Name)
                    If ZENLELIXFloor.isDeck Then _
                        RevitDBUtils.SetDoubleParameter(revitfloor, BuiltInParameter.FLOOR_ATTR_DEFAULT_THICKNESS_COMPOSITE_PARAM, ZENLELIXFloor.TotalThickness, tolerance, paramChanged)
                End If
            Else
                Dim duplicatedFloorType As FloorType = revitfloor.FloorType.Duplicate(zenlelixSectionName)
                Dim zenlelixMatNo As Integer = Math.Max(ZENLELIXFloor.Section.MatNo, ZENLELIXFloor.MatNo)
                Dim revitMatId As String = ""
                GetRevitMaterialIdFromMatNo(AutodeskModel, zenlelixMatNo, revitMatId)
                ' The duplicated type's layers are rebuilt from the imported section, material and
                ' thickness before the type is assigned.
                UpdateOneFloorSection(duplicatedFloorType, ZENLELIXFloor.Section, revitMatId, ZENLELIXFloor.Thickness, logIt)
                revitfloor.FloorType = duplicatedFloorType
                If logIt Then LogChange("Changed Floor type", revitfloor.Id, "to " & duplicatedFloorType.Name)
                If ZENLELIXFloor.isDeck Then _
                        RevitDBUtils.SetDoubleParameter(revitfloor, BuiltInParameter.FLOOR_ATTR_DEFAULT_THICKNESS_COMPOSITE_PARAM, ZENLELIXFloor.TotalThickness, tolerance, paramChanged)
                AvailableFloorTypes(zenlelixSectionName) = revitfloor.FloorType
            End If
        Catch ex As Exception
            AddWarning(ex.Message, revitfloor.Id.IntegerValue, "update floor")
        End Try
    End Sub

    ''' <summary>
    ''' Creates a Level for each level record whose ID is -1, at its elevation and with its name,
    ''' and records it in levelsDictionary keyed by elevation. A later level at the same elevation
    ''' overwrites the entry. One Try covers the whole loop, so the first failure stops the
    ''' remaining levels.
    ''' </summary>
    Private Sub AddNewStories(ByVal AutoDeskModel As S_AutoDeskModel)
        XMLMainElementAdd("Add-New-Level", "12", 0, Nothing, Nothing)
        Try
            For Index As Integer = 1 To AutoDeskModel.NumberRevitLevels
                If AutoDeskModel.RevitLevels(Index).ID = -1 Then
                    Dim newStory As Level = Level.Create(pApplication.ActiveUIDocument.Document, AutoDeskModel.RevitLevels(Index).Elevation)
                    newStory.Name = AutoDeskModel.RevitLevels(Index).Name
                    levelsDictionary(newStory.Elevation) = newStory
                End If
            Next
        Catch ex As Exception
            AddWarning(ex.Message, 0, "add new levels")
        End Try
    End Sub

    ''' <summary>
    ''' Runs two passes over the wall records with the same filter: the first counts candidates for
    ''' the progress denominator, and the second creates them. Both filters must stay identical or
    ''' the displayed count will not match. New element ids go into etabsWallsInRevit, which is also
    ''' passed to the opening routine, so new walls are visible there when this runs first.
    ''' </summary>
    Private Sub AddNewWalls(ByVal AutoDeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByVal etabsWallsInRevit As SortedDictionary(Of Integer, ElementId), ByVal wallsToReplaceIds As SortedDictionary(Of Integer, ElementId), ByRef totalNewMembers As Integer)
        ' Without any available wall type nothing is created, and totalNewMembers keeps its
        ' incoming value.
        If AvailableWallTypes Is Nothing OrElse AvailableWallTypes.Count() = 0 Then Exit Sub
        totalNewMembers = 0
        For i As Integer = 1 To AutoDeskModel.NumberRevitWalls
            If AutoDeskModel.RevitWalls(i).isOpeningProp Then Continue For
            If EXRFileVersionNumber < 5 Then
                If AutoDeskModel.RevitWalls(i).ID <> -10000 Then Continue For
            Else
                If etabsWallsInRevit.ContainsKey(i) Then Continue For
            End If
            totalNewMembers += 1
        Next
        Dim totalCount As Integer = 0
        XMLMainElementAdd("Add-New-Wall", "15", 0, Nothing, Nothing)
        For i As Integer = 1 To AutoDeskModel.NumberRevitWalls
            ' On cancellation the routine exits without advancing currentListIndex.
            If GetFormCancelled() Then Exit Sub
            If AutoDeskModel.RevitWalls(i).isOpeningProp Then Continue For
            If EXRFileVersionNumber < 5 Then
                If AutoDeskModel.RevitWalls(i).ID <> -10000 Then Continue For
            Else
                If etabsWallsInRevit.ContainsKey(i) Then Continue For
            End If
            Try
                Dim newElementId As ElementId = AddOneZENLELIXWall(AutoDeskModel, AutoDeskModel.RevitWalls(i), AutoDeskModel.RevitArcs, i)
                Dim replacingSuffix As String = ""
                ' The replaced element id from wallsToReplaceIds only annotates the log entry; no
                ' element is removed here.
                If wallsToReplaceIds.ContainsKey(i) Then
                    replacingSuffix = "to replace " & wallsToReplaceIds.Item(i).ToString
                End If
                If newElementId = ElementId.InvalidElementId Then
                    Continue For
                End If
                LogChange("Added Wall", newElementId, replacingSuffix)

                etabsWallsInRevit(i) = newElementId
                totalCount += 1
                sForm.lstActivity.Items(currentListIndex) = "  Total Walls Added..." & "(" & Trim(Str(totalCount)) & "/" & Trim(Str(totalNewMembers)) & ")"
                sForm.lstActivity.Refresh()
                ' Pumping messages every 25 additions keeps the form responsive during long runs.
                If totalCount Mod 25 = 0 Then Application.DoEvents()
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add new walls")
            End Try
        Next
        ' Advancing the index makes the next routine write its progress on a new line; if nothing
        ' was added, the same line is reused.
        If totalCount > 0 Then
            currentListIndex += 1
        End If
    End Sub

    ''' <summary>
    ''' Candidates are opening records with exactly four points. Below version 5 those with an ID of
    ''' 0 or more are skipped; from version 5 on, those already in etabsWallOpeningsInRevit are
    ''' skipped. Bounding limits are computed for every wall record, openings or not, and are passed
    ''' with etabsWallsInRevit to AddOneZENLELIXWallOpening for each candidate.
    ''' </summary>
    Private Sub AddNewWallOpenings(ByVal AutoDeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByVal etabsWallsInRevit As SortedDictionary(Of Integer, ElementId), ByVal etabsWallOpeningsInRevit As SortedDictionary(Of Integer, ElementId))

        Dim totalNewMembers As Integer = 0
        For i As Integer = 1 To AutoDeskModel.NumberRevitWalls
            If Not AutoDeskModel.RevitWalls(i).isOpeningProp Or AutoDeskModel.RevitWalls(i).NumberPoints <> 4 Then Continue For
            If EXRFileVersionNumber < 5 Then
                If AutoDeskModel.RevitWalls(i).ID >= 0 Then Continue For
            Else
                If etabsWallOpeningsInRevit.ContainsKey(i) Then Continue For
            End If
            totalNewMembers += 1
        Next
        Dim newElementIds(AutoDeskModel.NumberRevitWalls) As ElementId
        Dim openingLimits(AutoDeskModel.NumberRevitWalls) As udtObjectLimit
        Dim totalCount As Integer = 0
        XMLMainElementAdd("Add-New-Wall", "15", 0, Nothing, Nothing)

        For i As Integer = 1 To AutoDeskModel.NumberRevitWalls
            ' Limits are filled for records 1..n; the array has n+1 slots, and index 0 is unused.
            openingLimits(i) = FillLimit(AutoDeskModel.RevitWalls(i).NumberPoints, AutoDeskModel.RevitWalls(i).X, AutoDeskModel.RevitWalls(i).y, AutoDeskModel.RevitWalls(i).z)
        Next

        For i As Integer = 1 To AutoDeskModel.NumberRevitWalls
            If GetFormCancelled() Then Exit Sub
            If Not AutoDeskModel.RevitWalls(i).isOpeningProp Or AutoDeskModel.RevitWalls(i).NumberPoints <> 4 Then Continue For
            Try
                If EXRFileVersionNumber < 5 Then
                    If AutoDeskModel.RevitWalls(i).ID >= 0 Then Continue For
                Else
                    If etabsWallOpeningsInRevit.ContainsKey(i) Then Continue For
                End If
                Dim newElementId As ElementId = AddOneZENLELIXWallOpening(AutoDeskModel.RevitWalls(i), i, AutoDeskModel.NumberRevitWalls, etabsWallsInRevit, openingLimits)
                If newElementId <> ElementId.InvalidElementId Then
                    totalCount += 1
                    LogChange("Added Wall Opening", newElementId, "")
                    sForm.lstActivity.Items(currentListIndex) = "  Total Wall Openings Added..." & "(" & Trim(Str(totalCount)) & "/" & Trim(Str(totalNewMembers)) & ")"
                    sForm.lstActivity.Refresh()
                End If
                ' The check also passes while totalCount is still 0, so messages are pumped after
                ' every attempt until the first opening is created.
                If totalCount Mod 25 = 0 Then Application.DoEvents()
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add new wall openings")
            End Try

        Next
        If totalCount > 0 Then
            currentListIndex += 1
        End If
    End Sub
    ''' <summary>
    ''' Returns the first record, in index order and excluding Index itself, whose bounding box
    ''' contains Index's box on all three axes, comparing values rounded to three decimals; returns
    ''' 0 when none does. For example, an opening with x 2..4 and z 1..2 fits a wall with x 0..10
    ''' and z 0..3. Equal boxes also count as containment.
    ''' </summary>
    Friend Function FindOpeningParentArea(ByVal Index As Integer, ByVal tot As Integer, ByVal Limits() As udtObjectLimit) As Integer
        For i As Integer = 1 To tot
            If i = Index Then Continue For
            If Math.Round(Limits(Index).zmin, 3) < Math.Round(Limits(i).zmin, 3) Then Continue For
            If Math.Round(Limits(Index).zmax, 3) > Math.Round(Limits(i).zmax, 3) Then Continue For

            If Math.Round(Limits(Index).xmin, 3) < Math.Round(Limits(i).xmin, 3) Then Continue For
            If Math.Round(Limits(Index).xmax, 3) > Math.Round(Limits(i).xmax, 3) Then Continue For

            If Math.Round(Limits(Index).ymin, 3) < Math.Round(Limits(i).ymin, 3) Then Continue For
            If Math.Round(Limits(Index).ymax, 3) > Math.Round(Limits(i).ymax, 3) Then Continue For
            Return i
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Exits unless a default deck or slab floor type exists, and again when no candidate remains.
    ''' Candidates are non-opening records with at least three points that pass the version test.
    ''' Sloped records go to AddOneZENLELIXSlab and flat ones to AddOneZENLELIXFloor. Creation calls
    ''' sit outside any Try, so an exception from them leaves this routine.
    ''' </summary>
    Private Sub AddNewFloors(ByVal AutoDeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByVal etabsFloorsInRevit As SortedDictionary(Of Integer, ElementId), ByVal floorsToReplaceIds As SortedDictionary(Of Integer, ElementId), ByRef totalNewMembers As Integer)
        If DefaultDeckFloorType Is Nothing And DefaultSlabFloorType Is Nothing Then Exit Sub

        totalNewMembers = 0
        For i As Integer = 1 To AutoDeskModel.NumberRevitFloors
            ' Records with two or fewer points are skipped because they cannot bound an area.
            If AutoDeskModel.RevitFloors(i).IsOpening Or AutoDeskModel.RevitFloors(i).NumberPoints <= 2 Then Continue For
            If EXRFileVersionNumber < 5 Then
                If AutoDeskModel.RevitFloors(i).ID >= 0 Then Continue For
            Else
                If etabsFloorsInRevit.ContainsKey(i) Then Continue For
            End If
            totalNewMembers += 1
        Next
        If totalNewMembers = 0 Then Exit Sub

        XMLMainElementAdd("Add-New-Floor", "14", 0, Nothing, Nothing)

        Dim openingLimits(AutoDeskModel.NumberRevitFloors) As udtObjectLimit
        For i As Integer = 1 To AutoDeskModel.NumberRevitFloors
            Try
                openingLimits(i).initialize()
                With AutoDeskModel.RevitFloors(i)
                    openingLimits(i) = FillLimit(.NumberPoints, .X, .y, .z)
                End With
            Catch ex As Exception
                ' A failure for one record is reported as a warning, and the loop continues with
                ' the next record.
                AddWarning(ex.Message, 0, "compute ETABS floor extents")
            End Try
        Next
        Dim totalCount As Integer = 0

        For i As Integer = 1 To AutoDeskModel.NumberRevitFloors
            If GetFormCancelled() Then Exit Sub
            If AutoDeskModel.RevitFloors(i).IsOpening Or AutoDeskModel.RevitFloors(i).NumberPoints <= 2 Then Continue For
            If EXRFileVersionNumber < 5 Then
                If AutoDeskModel.RevitFloors(i).ID >= 0 Then Continue For
            Else
                If etabsFloorsInRevit.ContainsKey(i) Then Continue For
            End If

            Dim newElementId As ElementId = ElementId.InvalidElementId
            ' Sloped floors are created through AddOneZENLELIXSlab, and flat ones through
            ' AddOneZENLELIXFloor.
            If AutoDeskModel.RevitFloors(i).IsSloped Then
                newElementId = AddOneZENLELIXSlab(AutoDeskModel, AutoDeskModel.RevitFloors(i), i, AutoDeskModel.RevitArcs)
            Else
                newElementId = AddOneZENLELIXFloor(AutoDeskModel, AutoDeskModel.RevitFloors(i), i, AutoDeskModel.RevitArcs)
            End If
            If newElementId <> ElementId.InvalidElementId Then
                ' Only successful creations are recorded in etabsFloorsInRevit and counted toward
                ' the progress text.
                etabsFloorsInRevit(i) = newElementId
                totalCount += 1
                Dim label As String = ""
                If floorsToReplaceIds.ContainsKey(i) Then
                    label = "to replace " & floorsToReplaceIds.Item(i).ToString
                End If
                LogChange("Added Floor", newElementId, label)
                sForm.lstActivity.Items(currentListIndex) = "  Total Floors Added..." & "(" & Trim(Str(totalCount)) & "/" & Trim(Str(totalNewMembers)) & ")"
                sForm.lstActivity.Refresh()
                If totalCount Mod 25 = 0 Then Application.DoEvents()
            End If
        Next
        If totalCount > 0 Then
            currentListIndex += 1
        End If
    End Sub
End Module
