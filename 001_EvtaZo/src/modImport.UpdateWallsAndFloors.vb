' Reconciles Revit walls, floors and their openings with the wall and floor records held in an
' S_AutoDeskModel during an import. Each per-element Update function looks up the matching record
' and reports through ByRef flags whether the caller should erase, replace or move the element. It
' may also push thickness and section data onto the element through the design helpers. It returns
' the model indices the caller should act on. Moves collected for walls are applied later by
' MoveRevitWalls and MoveRevitWall, which rewrite the location curve from the record. Change
' detection compares sets of characteristic points (vertices and arc centres) taken from Revit
' geometry and from the record, and the global switches ImportGeometry and ImportDesigns decide
' which checks run.
Imports System.Math
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI


Partial Module modImport

    ''' <summary>
    ''' Returns the meshed part indices when the wall has a main counterpart, otherwise a one-item
    ''' list holding its own record index. It returns Nothing on erase, on no matching record and on
    ''' any unexpected exception. eraseIt and replaceIt are only ever set to True and moveIt only
    ''' when checked, so the caller must pass them reset. displacement is written only when a move
    ''' is detected.
    ''' </summary>
    Private Function UpdateOneRevitWall(ByVal AutodeskModel As modVer3.S_AutoDeskModel,
                                       ByVal w As Wall,
                             ByRef moveIt As Boolean,
                             ByRef replaceIt As Boolean,
                             ByRef eraseIt As Boolean,
                             ByRef displacement As XYZ) As List(Of Integer)
        Dim aModel As AnalyticalModel = Nothing
        Try
            aModel = w.GetAnalyticalModel()
        Catch
            ' A wall whose analytical model cannot even be read is marked for erasure before any
            ' record lookup happens.
            eraseIt = True
            Return Nothing
        End Try


        Try
            Dim wId As Integer = w.Id.IntegerValue
            Dim wUniqueId As String = w.UniqueId
            Dim originatingGUID As String = RetrieveOriginatingGUID(w)
            Dim foundMainCounterpart As Boolean = False
            ' Also sets foundMainCounterpart, which decides between the meshed path and the direct
            ' path below.
            Dim indx As Integer = AutodeskModel.GetRevitWallIndex(wId, wUniqueId, originatingGUID, foundMainCounterpart)

            ' -----------------------------------------------------------------

            Dim meshed_wall_Ids As List(Of Integer) = Nothing
            ' A main counterpart means FindMeshedWalls supplies the records for this wall. With
            ' geometry import and the delete-and-recreate option set, the wall is replaced by them
            ' and every later check is skipped.
            If foundMainCounterpart Then
                meshed_wall_Ids = AutodeskModel.FindMeshedWalls(w.Id.IntegerValue, w.UniqueId, originatingGUID)
                If ImportGeometry And WallDeleteAndCreatedETABMeshedOnes Then
                    replaceIt = True
                    Return meshed_wall_Ids
                End If
            Else
                If ImportGeometry Then
                    ' The erase check only applies to walls matched directly, and only while
                    ' geometry is being imported.
                    If AutodeskModel.wasWallErased(indx, wId, wUniqueId, originatingGUID) Then
                        eraseIt = True
                        Return Nothing
                    End If
                End If
            End If

            ' Main-counterpart walls that were not replaced also arrive here, and an index of 0
            ' means no record matched, so nothing is done.
            If indx = 0 Then
                Return Nothing
            End If
            If meshed_wall_Ids Is Nothing Then
                ' Without meshed parts the result is the wall's own record, e.g. indx 7 gives the
                ' list {7}.
                meshed_wall_Ids = New List(Of Integer)({indx})
            End If


            ' Location checks run only for directly matched walls. Any exception inside this block
            ' marks the wall for erasure instead of just warning.
            If ImportGeometry And foundMainCounterpart = False Then
                ' ----------------------------------
                ' Atention index 1 based here !!
                Try
                    If AutodeskModel.RevitWalls(indx).isRectangularWall Then
                        Dim start_pZenlelix As XYZ = AutodeskModel.RevitWalls(indx).rectangularWallStartPoint
                        Dim end_pZenlelix As XYZ = AutodeskModel.RevitWalls(indx).rectangularWallEndPoint

                        ' Nothing means the outline corners could not be found, which also leads
                        ' to erasure. Otherwise moveIt takes the answer and wasWallMoved has
                        ' already filled displacement.
                        Dim geom_moved As Boolean? = wasWallMoved(aModel, AutodeskModel.RevitWalls(indx), displacement)
                        If Not geom_moved.HasValue Then
                            eraseIt = True
                            Return Nothing
                        End If
                        moveIt = geom_moved.Value

                    ElseIf AutodeskModel.RevitWalls(indx).isArcWall Then
                        Dim lowest_arc_no As Integer = AutodeskModel.RevitWalls(indx).lowestArcNo
                        Dim wLocation As Location = w.Location
                        If TypeOf wLocation Is LocationCurve Then
                            Dim wLocCurve As LocationCurve = TryCast(wLocation, LocationCurve)
                            Dim ptToMove0 As XYZ = New XYZ(0, 0, 0)
                            Dim ptToMove1 As XYZ = New XYZ(0, 0, 0)
                            ' A lowestArcNo of 0 skips the comparison, so such an arc wall is
                            ' never flagged to move. When the curve differs, SameArcLocation fills
                            ' the two move points, and their combination becomes the displacement.
                            If lowest_arc_no > 0 AndAlso (Not ZenleLixXRevitGeom.SameArcLocation(wLocCurve.Curve, AutodeskModel.RevitArcs(lowest_arc_no), ptToMove0, ptToMove1)) Then
                                displacement = ZenleLixXRevitGeom.MidPointXYZ(ptToMove0, ptToMove1)
                                moveIt = True ' signal move
                            End If
                        End If
                    Else

                        If AutodeskModel.RevitWalls(indx).isVerticalWall Then
                            Dim zenlelixPlanArea As modVer3.rvtPlaneArea = Nothing
                            Try
                                With AutodeskModel.RevitWalls(indx)
                                    ' Vertical walls that are neither rectangular nor arcs are
                                    ' compared as planar outlines. A changed outline is not
                                    ' expressed as a move, so the wall is marked for replacement
                                    ' and its indices are returned at once.
                                    If wasAreaMoved(aModel, .NumberPoints, zenlelixPlanArea, .X, .y, .z, AutodeskModel.RevitArcs) Then
                                        replaceIt = True
                                        Return meshed_wall_Ids
                                    End If
                                End With
                            Catch ex As Exception
                                ' This failure only warns, so the wall still goes on to the design
                                ' update below.
                                AddWarning("Analytical model not available", w.Id.IntegerValue, "Update Revit Wall location")
                            End Try
                        Else
                            ' A slanted wall keeps its current location, and only a warning is
                            ' recorded.
                            AddWarning("", w.Id.IntegerValue, "Location of slanted wall not updated")
                        End If

                    End If
                Catch ex As Exception
                    eraseIt = True
                    Return Nothing
                End Try
            End If

            ' Design data comes from the wall's own record, or for a main-counterpart wall from
            ' the index selected in MappedWalls. A wall missing from MappedWalls, or a selected
            ' index of 0, skips the update.
            If ImportDesigns Then
                If foundMainCounterpart = False Then
                    UpdateWallThicknessAndSection(AutodeskModel, w, AutodeskModel.RevitWalls(indx), True)
                Else
                    If MappedWalls.ContainsKey(w.Id.IntegerValue) Then
                        Dim idx As Integer = MappedWalls(w.Id.IntegerValue).ETABSSelectedindex
                        If idx > 0 Then
                            UpdateWallThicknessAndSection(AutodeskModel, w, AutodeskModel.RevitWalls(idx), True)
                        End If
                    End If
                End If
            End If

            Return meshed_wall_Ids
        Catch ex As Exception
            AddWarning(ex.Message, w.Id.IntegerValue, "update wall")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Applies the moves collected in wallsToMoveIds, which maps a Revit element id to a 1-based
    ''' wall record index. Entries with an index of 0 or below are skipped silently. A wall that
    ''' cannot be moved is stored in wallsWontMove under its element id, overwriting any earlier
    ''' entry. Each successful move is logged with its stored displacement, or a zero vector when
    ''' WallDisplacements has none.
    ''' </summary>
    Friend Sub MoveRevitWalls(ByVal AutodeskModel As modVer3.S_AutoDeskModel,
                              ByVal wallsToMoveIds As SortedDictionary(Of Integer, Integer),
                              ByVal WallDisplacements As SortedDictionary(Of Integer, XYZ),
                              ByVal wallsWontMove As SortedDictionary(Of Integer, Integer))

        If wallsToMoveIds Is Nothing OrElse wallsToMoveIds.Count = 0 Then
            Return
        End If
        Dim k As Integer = 0
        Dim total_todo As Integer = wallsToMoveIds.Count
        For Each pair As KeyValuePair(Of Integer, Integer) In wallsToMoveIds
            Dim elid As Integer = pair.Key
            Dim csiw As Integer = pair.Value
            Dim elementId As New ElementId(elid)
            If csiw <= 0 Then Continue For

            If MoveRevitWall(elementId, AutodeskModel.RevitWalls(csiw), AutodeskModel.RevitArcs) = False Then
                wallsWontMove(elid) = csiw
            Else
                Dim displacement As XYZ = New XYZ()
                If WallDisplacements.ContainsKey(elid) Then
                    displacement = WallDisplacements(elid)
                End If
                LogMove("Wall", elementId, displacement)
                ' k counts only successes while total_todo counts every entry, e.g. 5 entries with
                ' one skipped and one failed finish at 3/5.
                k += 1
                If sForm IsNot Nothing Then
                    ' Writes over the eighth item (index 7) of the activity list, so that list
                    ' must already hold at least eight items.
                    sForm.lstActivity.Items(7) = "  Total Walls Moved...(" & Trim(Str(k)) & "/" & total_todo.ToString & ")"
                    sForm.lstActivity.Refresh()
                End If

            End If
        Next

    End Sub
    ''' <summary>
    ''' Rewrites the wall's location curve from its record and reports whether the element could be
    ''' changed. It returns False for a wall that stays pinned, for a non-wall element and for any
    ''' exception, including a missing element. It returns True without changing anything when the
    ''' record is neither rectangular nor an arc, or the wall has no location curve.
    ''' </summary>
    Friend Function MoveRevitWall(ByVal elementId As ElementId,
                                  ByVal ZENLELIXWall As modVer3.rvtWalls,
                                  ByVal zenlelixArcs As modVer3.rvtArcs()) As Boolean


        Try
            Dim e As Element = pApplication.ActiveUIDocument.Document.GetElement(elementId)
            ' Unpinning is tried first, and the second check catches the case where the pin could
            ' not be removed.
            If e.Pinned Then e.Pinned = False
            If e.Pinned Then Return False

            Dim w As Wall = TryCast(e, Wall)
            If w Is Nothing Then Return False

            If ZENLELIXWall.isRectangularWall Then
                Dim start_pZenlelix As XYZ = ZENLELIXWall.rectangularWallStartPoint
                Dim end_pZenlelix As XYZ = ZENLELIXWall.rectangularWallEndPoint

                Dim wLocation As Location = w.Location
                If TypeOf wLocation Is LocationCurve Then
                    Dim wLocCurve As LocationCurve = TryCast(wLocation, LocationCurve)

                    ' Correct orientation if necessary
                    If Not ZenleLixXRevitGeom.PointsMatchCurveOrientation(start_pZenlelix, end_pZenlelix, wLocCurve.Curve) Then
                        ' Swapping keeps the new line running in the same direction as the current
                        ' location curve, so the wall is moved without being reversed.
                        Dim temp As XYZ = start_pZenlelix
                        start_pZenlelix = end_pZenlelix
                        end_pZenlelix = temp
                    End If

                    Dim wallLine As Line = Line.CreateBound(start_pZenlelix, end_pZenlelix)
                    wLocCurve.Curve = wallLine
                End If
            ElseIf ZENLELIXWall.isArcWall Then
                Dim lowest_arc_no As Integer = ZENLELIXWall.lowestArcNo

                Dim wLocation As Location = w.Location
                If TypeOf wLocation Is LocationCurve Then
                    Dim wLocCurve As LocationCurve = TryCast(wLocation, LocationCurve)
                    ' just move the wall 
                    Dim wallArc As Arc = CreateWallBaseArc(ZENLELIXWall, zenlelixArcs)
                    ' The arc is rebuilt from the record and the shared arc table, replacing the
                    ' whole location curve rather than shifting it.
                    wLocCurve.Curve = wallArc
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Puts a wall opening on the straight line between the rectangular endpoints of the wall
    ''' record found for it. It returns that record index, or 0 when the opening is erased,
    ''' unmatched or an exception occurs. eraseIt is only ever set to True.
    ''' </summary>
    Private Function UpdateOneRevitWallOpening(ByVal AutodeskModel As modVer3.S_AutoDeskModel,
                                       ByVal op As Opening,
                                       ByRef eraseIt As Boolean) As Integer

        Try
            Dim originatingGUID As String = RetrieveOriginatingGUID(op)
            Dim indx As Integer = AutodeskModel.GetRevitWallOpeningIndex(op.Id.IntegerValue, op.UniqueId, originatingGUID)


            ' Unlike walls, this erase check runs whatever ImportGeometry is set to.
            If AutodeskModel.wasWallErased(indx, op.Id.IntegerValue, op.UniqueId, originatingGUID) Then
                eraseIt = True
                Return 0
            End If

            If indx = 0 Then Return 0

            ' Atention index 1 based here !!
            Dim start_pZenlelix As XYZ = AutodeskModel.RevitWalls(indx).rectangularWallStartPoint
            Dim end_pZenlelix As XYZ = AutodeskModel.RevitWalls(indx).rectangularWallEndPoint
            Dim wLocation As Location = op.Location
            If TypeOf wLocation Is LocationCurve Then
                Dim wLocCurve As LocationCurve = TryCast(wLocation, LocationCurve)

                Dim ptToMove0 As New XYZ(0, 0, 0)
                Dim ptToMove1 As New XYZ(0, 0, 0)
                Dim swap As Boolean
                ' Only a mismatch rewrites the curve, and the record endpoints are then used in
                ' their stored order.
                If Not ZenleLixXRevitGeom.SameCurveLocation(AutodeskModel, wLocCurve.Curve, start_pZenlelix, end_pZenlelix, 0, swap, ptToMove0, ptToMove1) Then
                    If op.Pinned Then op.Pinned = False
                    If Not op.Pinned Then
                        Dim openingLine As Line = Line.CreateBound(start_pZenlelix, end_pZenlelix)
                        wLocCurve.Curve = openingLine
                    Else
                        ' The opening keeps its position when the pin cannot be removed, and only
                        ' a warning is recorded.
                        AddWarning("its being pinned", op.Id.IntegerValue, "move wall opening")
                    End If

                End If
            End If

            Return indx

        Catch ex As Exception
            AddWarning(ex.Message, op.Id.IntegerValue, " move wall opening")
            Return 0
        End Try

    End Function


    ' the element is modified and it returns the indices in the AutodeskModel of either:
    ' its mesh parts if replaceIt = true or the index of its main part with changes applied (location and/or design)
    Private Function UpdateOneRevitFloor(ByVal AutodeskModel As modVer3.S_AutoDeskModel,
                                         ByVal f As Floor,
                                         ByRef replaceIt As Boolean,
                                         ByRef eraseIt As Boolean) As List(Of Integer)
        Try
            Dim originatingGUID As String = RetrieveOriginatingGUID(f)
            Dim foundMainCounterpart As Boolean = False
            ' Follows the same lookup, erase and replace rules as UpdateOneRevitWall, but a floor
            ' is never moved; any outline change leads to replacement.
            Dim indx As Integer = AutodeskModel.GetRevitFloorIndex(f.Id.IntegerValue, f.UniqueId, originatingGUID, foundMainCounterpart)

            ' -----------------------------------------------------------------

            Dim meshed_floor_Ids As List(Of Integer) = Nothing
            If foundMainCounterpart Then
                meshed_floor_Ids = AutodeskModel.FindMeshedFloors(f.Id.IntegerValue, f.UniqueId, originatingGUID)
                If ImportGeometry And FloorDeleteAndCreatedETABMeshedOnes Then
                    replaceIt = True
                    Return meshed_floor_Ids
                End If
            Else
                If ImportGeometry Then
                    If AutodeskModel.wasFloorErased(indx, f.Id.IntegerValue, f.UniqueId, originatingGUID) Then
                        eraseIt = True
                        Return Nothing
                    End If
                End If
            End If

            If indx = 0 Then Return Nothing

            If meshed_floor_Ids Is Nothing Then
                meshed_floor_Ids = New List(Of Integer)({indx})
            End If

            ' Unlike walls, the outline check also runs for main-counterpart floors that were not
            ' replaced, using RevitFloors(indx). A missing or disabled analytical model only
            ' warns, because wasAreaMoved then returns False. The floor is therefore kept and its
            ' design is still updated.
            If ImportGeometry Then
                Try
                    Dim analyt_model As AnalyticalModel = f.GetAnalyticalModel
                    If analyt_model Is Nothing OrElse analyt_model.IsEnabled = False Then
                        AddWarning("Analytical model not available", f.Id.IntegerValue, "Update Revit Floor location")
                    End If

                    With AutodeskModel.RevitFloors(indx)
                        If wasAreaMoved(analyt_model, .NumberPoints, .FirstArea, .X, .y, .z, AutodeskModel.RevitArcs) Then
                            replaceIt = True
                            Return meshed_floor_Ids
                        End If
                    End With
                Catch ex As Exception
                    ' Exceptions in the location check only warn here, whereas for walls they lead
                    ' to erasure.
                    AddWarning("Analytical model not available", f.Id.IntegerValue, "Update Revit Floor location")
                End Try
            End If

            ' The design source is chosen as for walls: the floor's own record, or the index
            ' selected in MappedFloors when it is above 0.
            If ImportDesigns Then
                If foundMainCounterpart = False Then
                    UpdateFloorDirectionThicknessAndSection(AutodeskModel, f, AutodeskModel.RevitFloors(indx), True)
                Else
                    If MappedFloors.ContainsKey(f.Id.IntegerValue) Then
                        Dim idx As Integer = MappedFloors(f.Id.IntegerValue).ETABSSelectedindex
                        If idx > 0 Then
                            UpdateFloorDirectionThicknessAndSection(AutodeskModel, f, AutodeskModel.RevitFloors(idx), True)
                        End If
                    End If
                End If
            End If

            Return meshed_floor_Ids
        Catch ex As Exception
            AddWarning(ex.Message, f.Id.IntegerValue, "update floor")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Detects a move of a rectangular wall by comparing the lower-left and upper-right corners of
    ''' its analytical outline with the record's start and end points. It returns Nothing when a
    ''' corner is unavailable, False when both corners match, and otherwise True with displacement
    ''' set.
    ''' </summary>
    Private Function wasWallMoved(ByVal am As AnalyticalModel,
                                  ByVal zenlelixWall As modVer3.rvtWalls,
                                  ByRef displacement As XYZ) As Nullable(Of Boolean)
        Dim start_pZenlelix As XYZ = zenlelixWall.rectangularWallStartPoint
        Dim end_pZenlelix As XYZ = zenlelixWall.rectangularWallEndPoint

        Dim xyzSet As SortedSet(Of XYZ) = GetAnalyticalModelCharacteristicXYZs(am)
        Dim ll As XYZ = ZenleLixXRevitGeom.GetLowerLeftCorner(xyzSet)
        Dim ur As XYZ = ZenleLixXRevitGeom.GetUpperRightCorner(xyzSet)

        If ll Is Nothing Or ur Is Nothing Then
            Return Nothing ' dont know
        End If

        ' Both comparisons are evaluated, and both corners must match within the default
        ' IsAlmostEqualTo tolerance for the wall to count as unmoved.
        If ll.IsAlmostEqualTo(start_pZenlelix) And ur.IsAlmostEqualTo(end_pZenlelix) Then
            Return False
        End If

        ' Offsets are taken per corner, e.g. ll (10,0,0) against a start of (8,0,0) gives (2,0,0).
        ' MidPointXYZ then combines the two offsets into a single displacement.
        Dim ptToMove0 As XYZ = ll - start_pZenlelix
        Dim ptToMove1 As XYZ = ur - end_pZenlelix
        displacement = ZenleLixXRevitGeom.MidPointXYZ(ptToMove0, ptToMove1)

        Return True
    End Function

    ''' <summary>
    ''' Reports a changed outline only when the comparison runs and the point sets differ. An
    ''' unavailable analytical model or any exception gives False, so an unknown state counts as
    ''' unchanged.
    ''' </summary>
    Private Function wasAreaMoved(ByVal am As AnalyticalModel,
                                            ByVal numPnts As Integer,
                                            ByVal area As modVer3.rvtPlaneArea,
                                            ByVal x As Double(),
                                            ByVal y As Double(),
                                            ByVal z As Double(),
                                            ByVal zenlelixArcs As modVer3.rvtArcs()) As Boolean
        Try
            If am Is Nothing OrElse am.IsEnabled = False Then
                Return False ' dont know
            End If

            Dim xyzSet_Rvt As SortedSet(Of XYZ) = GetAnalyticalModelCharacteristicXYZs(am)
            Dim xyzSet_Retrieved As SortedSet(Of XYZ) = rvtAreaCharacteristicDBXYZs(numPnts, area, x, y, z, zenlelixArcs)
            ' Comparing sets ignores order, so the same outline traversed from a different start
            ' vertex still matches, and repeated points count once.
            Return Not xyzSet_Rvt.SetEquals(xyzSet_Retrieved)
        Catch ex As Exception
            Return False ' dont know
        End Try

    End Function
    ''' <summary>
    ''' Collects the start point of each curve in the first connected loop, plus the centre of each
    ''' arc; any further loops are ignored. End points are not needed because, in a connected loop,
    ''' each one is the next curve's start. Adding the centre separates a curved edge from a
    ''' straight one with the same endpoints.
    ''' </summary>
    Private Function GetAnalyticalModelCharacteristicXYZs(ByVal aModel As AnalyticalModel) As SortedSet(Of XYZ)
        Dim curvesLoopList As List(Of List(Of CurveAndStartPoint)) = ZenleLixXRevitGeom.ConnectAreaCurves(aModel.GetCurves(AnalyticalCurveType.ActiveCurves))
        Dim xyzSet As New SortedSet(Of XYZ)(New ZenleLixXRevitGeom.DBXYZCompare(0.01))
        ' No loops gives an empty set, which never equals a non-empty record set.
        If curvesLoopList Is Nothing OrElse curvesLoopList.Count = 0 Then Return xyzSet
        Dim oneLoop As List(Of CurveAndStartPoint) = curvesLoopList(0)
        For Each curveAndStart As CurveAndStartPoint In oneLoop
            xyzSet.Add(curveAndStart.mstartPoint)
            If TypeOf (curveAndStart.mCurve) Is Arc Then
                Dim a As Arc = TryCast(curveAndStart.mCurve, Arc)
                xyzSet.Add(a.Center)
            End If
        Next
        Return xyzSet
    End Function

    ''' <summary>
    ''' Checks a floor opening against every floor record mapped to it. It returns those indices,
    ''' with replaceIt set when any record's outline differs. It returns Nothing when the opening is
    ''' erased, unmatched, has no boundary, or an exception occurs. The erase check is gated by
    ''' ImportGeometry, but the outline comparison runs regardless.
    ''' </summary>
    Private Function UpdateOneRevitFloorOpening(ByVal AutodeskModel As modVer3.S_AutoDeskModel,
                                       ByVal op As Opening,
                                       ByRef replaceIt As Boolean,
                                       ByRef eraseIt As Boolean) As List(Of Integer)

        Try
            Dim originatingGUID As String = RetrieveOriginatingGUID(op)

            If ImportGeometry = True AndAlso AutodeskModel.wasFloorOpeningErased(op.UniqueId, originatingGUID) Then
                eraseIt = True
                Return Nothing
            End If

            Dim ind As List(Of Integer) = AutodeskModel.GetRevitFloorOpeningIndices(op.Id.IntegerValue, op.UniqueId, originatingGUID)

            If ind Is Nothing OrElse ind.Count = 0 Then Return Nothing


            ' Opening BoundaryCurves && BoundaryRect && ZENLELIX Floor Polygon
            Dim boundaryCurves As CurveArray = op.BoundaryCurves
            ' BoundaryCurves is preferred and BoundaryRect is the fallback; with neither available
            ' the opening is left as it is.
            If boundaryCurves Is Nothing AndAlso op.BoundaryRect Is Nothing Then
                AddWarning("Opening boundary curves are not available", op.Id.IntegerValue, "move floor opening")
                Return Nothing
            End If

            Dim xyzSet_Rvt As SortedSet(Of XYZ)
            If boundaryCurves Is Nothing Then
                xyzSet_Rvt = GetBoundaryRectSpecificXYZs(op.BoundaryRect)
            Else
                xyzSet_Rvt = GetCurvesSpecificXYZs(boundaryCurves)
            End If
            ' With several records, Z is dropped on both sides so only plan positions matter. For
            ' example, opening points at z 10 can then match records lying at z 10 or z 20 alike.
            If ind.Count > 1 Then xyzSet_Rvt = FlattenSetOfXYZs(xyzSet_Rvt)

            For Each i As Integer In ind
                With AutodeskModel.RevitFloors(i)
                    ' Record outlines are built from the record's own coordinate arrays, with no
                    ' plane area passed.
                    Dim xyzSet_Retrieved As SortedSet(Of XYZ) = rvtAreaCharacteristicDBXYZs(.NumberPoints, Nothing, .X, .y, .z, AutodeskModel.RevitArcs)
                    If ind.Count > 1 Then xyzSet_Retrieved = FlattenSetOfXYZs(xyzSet_Retrieved)

                    ' The first mismatching record ends the loop, so no replacement happens only
                    ' when every record matches the opening's point set.
                    If Not xyzSet_Rvt.SetEquals(xyzSet_Retrieved) Then
                        replaceIt = True
                        Return ind
                    End If
                End With
            Next

            Return ind
        Catch ex As Exception
            AddWarning(ex.Message, op.Id.IntegerValue, "move floor opening")
            Return Nothing
        End Try

    End Function

    ' Make all Z coordinates 0
    Private Function FlattenSetOfXYZs(ByVal points As SortedSet(Of XYZ)) As SortedSet(Of XYZ)
        ' Points that differ only in Z collapse into one entry, so the result can hold fewer
        ' points than the input. Nothing in gives Nothing out.
        If points Is Nothing Then Return Nothing
        Dim result As SortedSet(Of XYZ) = New SortedSet(Of XYZ)(New ZenleLixXRevitGeom.DBXYZCompare(0.01))
        For Each pnt As XYZ In points
            result.Add(New XYZ(pnt.X, pnt.Y, 0.0))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Adds every point of the list as it is. Its caller only reaches here after checking that
    ''' BoundaryRect is not Nothing.
    ''' </summary>
    Private Function GetBoundaryRectSpecificXYZs(ByVal br As IList(Of XYZ)) As SortedSet(Of XYZ)
        Dim result As SortedSet(Of XYZ) = New SortedSet(Of XYZ)(New ZenleLixXRevitGeom.DBXYZCompare(0.01))
        For i As Integer = 0 To br.Count - 1
            result.Add(br(i))
        Next
        Return result
    End Function
    ''' <summary>
    ''' Unlike the analytical version, both end points of every curve are added. Shared end points
    ''' of adjoining curves collapse in the set, so a closed loop of four lines yields four corners.
    ''' Arc centres are added so that curved edges compare the same way on both sides.
    ''' </summary>
    Private Function GetCurvesSpecificXYZs(ByVal curves As CurveArray) As SortedSet(Of XYZ)
        Dim result As SortedSet(Of XYZ) = New SortedSet(Of XYZ)(New ZenleLixXRevitGeom.DBXYZCompare(0.01))
        For Each crv As Curve In curves
            result.Add(crv.GetEndPoint(0))
            result.Add(crv.GetEndPoint(1))
            If TypeOf crv Is Arc Then
                Dim a As Arc = TryCast(crv, Arc)
                result.Add(a.Center)
            End If
        Next
        Return result
    End Function


End Module
