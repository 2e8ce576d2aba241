' Creates Revit structural elements from an imported model held in S_AutoDeskModel: line loads,
' area loads, framing members, and replacement columns, walls, floors, beams and braces for meshed
' groups. The bulk routines scan the model's 1-based arrays and pick out items that are new. An
' item counts as new when its ID is -1 for files older than version 5, or otherwise when its index
' is missing from a set of indices already in Revit. Each new item goes to an AddOne* routine that
' builds the element in the active document and returns its ElementId, or InvalidElementId on
' failure. Each bulk routine writes an XML main element, keeps the form's activity row at
' currentListIndex up to date with running counts, logs created elements with LogChange, and
' checks GetFormCancelled before each item. Errors are caught per element and recorded with
' AddWarning rather than ending the import.
#Region "Imports"
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports System.Collections.Generic
Imports Autodesk.Revit.DB.Events

#End Region

Partial Module modImport

#Region "Global Variables Found on frmAutoDeskFromCSIXRevit"
    ' for better user interface
#End Region

#Region "ProgramTimes"
#End Region

#Region "Temp Data for ZenleLix Locations"
#End Region

#Region "Import ETABS Information"

    ''' <summary>
    ''' Builds one LineLoad from an rvtLineLoads record's endpoint coordinates and its i-end and
    ''' j-end force and moment components; returns the new Id, or InvalidElementId after a warning
    ''' if any step throws.
    ''' </summary>
    Friend Function AddOneZENLELIXLineLoad(ZENLELIXLineLoad As rvtLineLoads) As ElementId
        Try
            ' Looked up first so the case can be assigned after creation; an InvalidElementId
            ' result leaves the load's case untouched further down.
            Dim loadcaseid As ElementId = FindLoadCaseIdFromName(ZENLELIXLineLoad.LoadCaseName)

            Dim rvtLineLoad As LineLoad = Nothing
            Dim startPt As XYZ = New XYZ(ZENLELIXLineLoad.xi, ZENLELIXLineLoad.yi, ZENLELIXLineLoad.zi)
            Dim iForces As XYZ = New XYZ(ZENLELIXLineLoad.Fxi, ZENLELIXLineLoad.Fyi, ZENLELIXLineLoad.Fzi)
            Dim iMoments As XYZ = New XYZ(ZENLELIXLineLoad.Mxi, ZENLELIXLineLoad.Myi, ZENLELIXLineLoad.Mzi)

            Dim EndPt As XYZ = New XYZ(ZENLELIXLineLoad.xj, ZENLELIXLineLoad.yj, ZENLELIXLineLoad.zj)
            Dim jForces As XYZ = New XYZ(ZENLELIXLineLoad.Fxj, ZENLELIXLineLoad.Fyj, ZENLELIXLineLoad.Fzj)
            Dim jMoments As XYZ = New XYZ(ZENLELIXLineLoad.Mxj, ZENLELIXLineLoad.Myj, ZENLELIXLineLoad.Mzj)

            ' The load is created with only the i-end force and moment, and with no symbol and no
            ' sketch plane; the j-end vectors are applied afterwards, and only when they differ
            ' from the i-end ones.
            rvtLineLoad = LineLoad.Create(pApplication.ActiveUIDocument.Document, startPt, EndPt, iForces, iMoments, Nothing, Nothing)
            Dim LoadTol = 6.852177964766101E-07
            ' Vectors within LoadTol of each other count as equal, which keeps the load uniform.
            ' Example: an i force of (0,0,-1) and a j force of (0,0,-2) differ by far more than
            ' the tolerance, so ForceVector2 becomes (0,0,-2) and the load varies along the line.
            If (Not jForces.IsAlmostEqualTo(iForces, LoadTol)) Or (Not jMoments.IsAlmostEqualTo(iMoments, LoadTol)) Then
                rvtLineLoad.ForceVector2 = jForces
            End If

            If (Not jMoments.IsAlmostEqualTo(iMoments, LoadTol)) Then
                rvtLineLoad.MomentVector2 = jMoments
            End If

            If loadcaseid <> ElementId.InvalidElementId Then
                rvtLineLoad.LoadCaseId = loadcaseid
            End If
            ' When the element exposes the built-in parameter with this numeric value and the
            ' record's ETABS GUID is non-empty, the GUID is written there so the created load
            ' carries its source identifier.
            Dim guidParam As Parameter = rvtLineLoad.Parameter(CType(-1015083, BuiltInParameter))
            If (guidParam IsNot Nothing) Then
                If Not String.IsNullOrEmpty(ZENLELIXLineLoad.GUIDS.ETABSGUID) Then
                    guidParam.Set(ZENLELIXLineLoad.GUIDS.ETABSGUID)
                End If
            End If

            Return rvtLineLoad.Id

        Catch ex As Exception
            AddWarning(ex.Message, 0, "add new line load")
            Return ElementId.InvalidElementId
        End Try
    End Function

    Private Sub AddNewAreaLoads(AutodeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByVal etabsAreaLoadsInRevit As SortedSet(Of Integer), areaLoadsToReplaceIds As SortedDictionary(Of Integer, ElementId))
        ' This first pass only counts candidates, so the progress message can show a total and the
        ' routine can return before writing any XML element when nothing is new.
        Dim NewAreaLoads As Integer = 0
        For i = 1 To AutodeskModel.NumberRevitAreaLoads
            ' Zero-magnitude loads are skipped in both passes, so they are neither counted in the
            ' total nor created.
            If Not AreaLoadIsZeroMagnitude(AutodeskModel.RevitAreaLoads(i)) Then
                ' Newness depends on the file version: older files mark new loads with ID = -1,
                ' while newer ones list the indices already in Revit. The add loop below repeats
                ' this same test, so the total matches the number of attempts.
                If If(EXRFileVersionNumber < 5, AutodeskModel.RevitAreaLoads(i).ID = -1, Not etabsAreaLoadsInRevit.Contains(i)) Then
                    NewAreaLoads = NewAreaLoads + 1
                End If
            End If
        Next
        If NewAreaLoads = 0 Then
            Exit Sub
        End If
        XMLMainElementAdd("Add-New-AreaLoad", "19", 0, Nothing, Nothing)
        Dim addcounter As Integer = 0
        For i = 1 To AutodeskModel.NumberRevitAreaLoads
            ' Cancelling returns at once, leaving the loads made so far in place and
            ' currentListIndex unchanged.
            If GetFormCancelled() Then Exit Sub
            If Not AreaLoadIsZeroMagnitude(AutodeskModel.RevitAreaLoads(i)) Then
                If If(EXRFileVersionNumber < 5, AutodeskModel.RevitAreaLoads(i).ID = -1, Not etabsAreaLoadsInRevit.Contains(i)) Then
                    Dim newAreaLoadid As ElementId = AddOneZENLELIXAreaLoad(AutodeskModel.RevitAreaLoads(i), AutodeskModel.RevitArcs)
                    If newAreaLoadid <> ElementId.InvalidElementId Then

                        addcounter += 1
                        Dim replacing As String = ""
                        ' areaLoadsToReplaceIds uses the same 1-based index as RevitAreaLoads, so
                        ' the log entry can name the Revit element that the new load replaces.
                        If areaLoadsToReplaceIds.ContainsKey(i) Then
                            replacing = "to replace " & areaLoadsToReplaceIds(i).ToString()
                        End If
                        LogChange("Added Area Load", newAreaLoadid, replacing)
                    End If
                    ' Progress is refreshed after every attempt, including failed ones, but
                    ' addcounter rises only when an element is actually created.
                    sForm.lstActivity.Items(currentListIndex) = "  Total Area Loads Added...(" & Trim(Str(addcounter)) & "/" & Trim(Str(NewAreaLoads)) & ")"
                    sForm.lstActivity.Refresh()
                    ' Pending window messages are processed every 25 additions. While early
                    ' attempts fail, addcounter stays at 0, and 0 Mod 25 is 0, so this also runs
                    ' on each of those attempts.
                    If addcounter Mod 25 = 0 Then Application.DoEvents()
                End If
            End If
        Next
        ' Moves to a fresh activity row only when this phase added something, so the next phase
        ' writes below it.
        If addcounter > 0 Then currentListIndex = currentListIndex + 1


    End Sub

    Friend Function AddOneZENLELIXAreaLoad(ByVal ZENLELIXAreaLoad As rvtAreaLoads, ByVal csiarcs As rvtArcs()) As ElementId
        Dim paramSet As Boolean
        Try
            ' A boundary needs at least three points; with two or fewer the method returns
            ' InvalidElementId and records no warning.
            If ZENLELIXAreaLoad.NumberCurvePoints <= 2 Then Return ElementId.InvalidElementId
            Dim loadcaseid As ElementId = FindLoadCaseIdFromName(ZENLELIXAreaLoad.LoadCaseName)

            Dim rvtAreaLoad As AreaLoad = Nothing
            Dim loadZ As Double = ZENLELIXAreaLoad.LoadZ
            ' True when RefPointZ(1) is within 0.01 of 1 or -1, that is, the load lies in a
            ' horizontal plane.
            Dim OnCurrentAxz = (Math.Abs(Math.Abs(ZENLELIXAreaLoad.RefPointZ(1)) - 1) < 0.01)
            Dim SameAreaDirection = True

            ' Example: a RefPointZ(1) of -1 gives |-1+1| = 0, which is at most 0.01, so the
            ' vertical component is negated and SameAreaDirection records the reversed plane
            ' normal.
            If Math.Abs(ZENLELIXAreaLoad.RefPointZ(1) + 1) <= 0.01 Then
                loadZ = -loadZ
                SameAreaDirection = False
            End If

            ' Copies the boundary into an rvtPlaneArea, the form that CountAreaArcs and
            ' CreateRevitFloorCurvesList take instead of the load record.
            Dim revarea As rvtPlaneArea = GetAreaLoadPlaneArea(ZENLELIXAreaLoad)

            Dim arcIndex1 As Integer
            Dim arcIndex2 As Integer
            Dim FloorArcPrimary As Double
            Dim floorCurves As List(Of Curve)

            ' Arc-aware boundaries are built only for horizontal loads; every other case uses
            ' straight segments. Both operands of And are evaluated, so CountAreaArcs runs even
            ' when OnCurrentAxz is False.
            If CountAreaArcs(revarea, csiarcs, arcIndex1, arcIndex2) > 0 And OnCurrentAxz Then
                Dim CCWEdgeLoop As Boolean = True
                floorCurves = CreateRevitFloorCurvesList(ZENLELIXAreaLoad.NumberCurvePoints, revarea, ZENLELIXAreaLoad.CurvePointX, ZENLELIXAreaLoad.CurvePointY, ZENLELIXAreaLoad.CurvePointz, csiarcs, False, FloorArcPrimary, CCWEdgeLoop)
                If OnCurrentAxz Then
                    ' CCWEdgeLoop starts True and is passed to the curve builder; if it ends up
                    ' different from SameAreaDirection, loadZ is negated once more. Example:
                    ' RefPointZ(1) = -1 with CCWEdgeLoop still True flips loadZ twice, which
                    ' restores its original sign.
                    If SameAreaDirection <> CCWEdgeLoop Then
                        loadZ = -loadZ
                    End If
                End If

            Else
                floorCurves = CreateCurvesFromPointCoords(ZENLELIXAreaLoad.NumberCurvePoints, ZENLELIXAreaLoad.CurvePointX, ZENLELIXAreaLoad.CurvePointY, ZENLELIXAreaLoad.CurvePointz)
            End If

            ' CurveLoop.Append needs each curve to start where the previous one ended, so either
            ' curve list must already be in boundary order.
            Dim floorCurveLoop As CurveLoop = CreateCurveLoopFromCurveList(floorCurves)

            Dim forceVector As XYZ = New XYZ(ZENLELIXAreaLoad.LoadX, ZENLELIXAreaLoad.LoadY, loadZ)

            Dim LstCurvLoop As New List(Of CurveLoop) From {floorCurveLoop}
            ' A single outer loop is passed, with no area load type.
            rvtAreaLoad = AreaLoad.Create(pApplication.ActiveUIDocument.Document, LstCurvLoop, forceVector, Nothing)

            ' Sets the built-in integer parameter with this numeric value to 0; paramSet reports
            ' whether that worked, but nothing reads it afterwards.
            RevitDBUtils.SetIntegerParameter(rvtAreaLoad, CType(-1015001, BuiltInParameter), 0, paramSet)
            If loadcaseid <> ElementId.InvalidElementId Then

                rvtAreaLoad.LoadCaseId = loadcaseid
            End If
            ' Same GUID tagging as in AddOneZENLELIXLineLoad.
            Dim guidParam As Parameter = rvtAreaLoad.Parameter(CType(-1015083, BuiltInParameter))
            If (guidParam IsNot Nothing) Then
                If Not String.IsNullOrEmpty(ZENLELIXAreaLoad.GUIDS.ETABSGUID) Then
                    guidParam.Set(ZENLELIXAreaLoad.GUIDS.ETABSGUID)
                End If
            End If
            Return rvtAreaLoad.Id
        Catch ex As Exception
            AddWarning(ex.Message, 0, "add new area load")
            Return ElementId.InvalidElementId
        End Try
    End Function

    ''' <summary>
    ''' Turns the 1-based coordinate arrays, with slot 0 unused, into a closed polygon of straight
    ''' segments. Example: numPoints = 4 gives segments 1-2, 2-3, 3-4 and 4-1; the last segment
    ''' wraps back to the start through j = 1.
    ''' </summary>
    Private Function CreateCurvesFromPointCoords(numPoints As Integer, x() As Double, y() As Double, z() As Double) As List(Of Curve)
        Dim m_curves = New List(Of Curve)
        For i = 1 To numPoints
            Dim pointi As New XYZ(x(i), y(i), z(i))
            Dim j As Integer = If(i = numPoints, 1, i + 1)
            Dim pointj As New XYZ(x(j), y(j), z(j))
            ' Exceptions from Line.CreateBound are not caught here and reach the Catch in
            ' AddOneZENLELIXAreaLoad.
            m_curves.Add(Line.CreateBound(pointi, pointj))
        Next
        Return m_curves
    End Function

    Private Function CreateCurveLoopFromCurveList(curves As List(Of Curve)) As CurveLoop
        Dim m_curveLoop As CurveLoop = New CurveLoop
        For Each rvtcurve In curves
            ' Curves are appended in list order; an exception from Append also reaches the
            ' caller's Catch.
            m_curveLoop.Append(rvtcurve)
        Next
        Return m_curveLoop
    End Function


    ''' <summary>
    ''' Builds the plane-area record from the load record. Clone gives the record its own copies of
    ''' the Double arrays, so later changes to them do not touch the load.
    ''' </summary>
    Private Function GetAreaLoadPlaneArea(ZENLELIXAreaLoad As rvtAreaLoads) As rvtPlaneArea
        Dim returnArea As New rvtPlaneArea
        With returnArea
            .NumberPoints = ZENLELIXAreaLoad.NumberCurvePoints
            .Ptx = ZENLELIXAreaLoad.CurvePointX.Clone
            .Pty = ZENLELIXAreaLoad.CurvePointY.Clone
            .Ptz = ZENLELIXAreaLoad.CurvePointz.Clone
            ' arcNo is resized to NumberPoints+1 entries so that indices 1 to NumberPoints fit.
            ReDim .arcNo(.NumberPoints)
            For i = 1 To .NumberPoints
                ' Each point's arc number is read from the load record's ForceX array; CInt rounds
                ' it to the nearest integer.
                .arcNo(i) = CInt(ZENLELIXAreaLoad.ForceX(i))
            Next
        End With
        Return returnArea
    End Function

    ''' <summary>
    ''' Creates framing for new model lines and returns a map from 1-based line index to the created
    ''' ElementId; if the user cancels, the caller gets the entries made so far.
    ''' </summary>
    Private Function AddNewLines(AutodeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByVal etabsFramesInRevit As SortedSet(Of Integer),
                                  ByVal framesToReplaceIds As SortedDictionary(Of Integer, ElementId)) As SortedDictionary(Of Integer, ElementId)
        ' Resets the module-level warning flags at the start of each framing pass.
        StructuralColumnWarning = False
        StructuralBeamWarning = False
        StructuralBraceWarning = False

        Dim NewFramingObjects As Integer = 0
        For i = 1 To AutodeskModel.NumberRevitLines
            ' Same version-dependent newness test as for area loads; the add loop repeats it.
            If If(EXRFileVersionNumber < 5, AutodeskModel.RevitLines(i).ID = -1, Not etabsFramesInRevit.Contains(i)) Then
                NewFramingObjects = NewFramingObjects + 1
            End If
        Next
        Dim newFrameIds As New SortedDictionary(Of Integer, ElementId)
        ' Returns an empty dictionary, without writing any XML element, when no line is new.
        If NewFramingObjects = 0 Then
            Return newFrameIds
        End If

        XMLMainElementAdd("Add-New-Frame", "13", 0, Nothing, Nothing)

        'utility to handle changes in the direction of a revit line when mapping to ETABS lines
        Dim dirChecker As New SortedDictionary(Of XYZ, SortedDictionary(Of Double, Integer))(New ZenleLixXRevitGeom.DBXYZCompare(0.01))

        Dim addcounter As Integer = 0
        For i = 1 To AutodeskModel.NumberRevitLines
            If GetFormCancelled() Then
                Return newFrameIds
            End If
            ' Each line has its own Try, so a failure is recorded as a warning and the loop goes
            ' on to the next line.
            Try
                If If(EXRFileVersionNumber < 5, AutodeskModel.RevitLines(i).ID = -1, Not etabsFramesInRevit.Contains(i)) Then

                    ' A line lying entirely within another line object is reported as omitted and
                    ' not created. It still counts in NewFramingObjects, so the displayed total
                    ' can be larger than the final count.
                    Dim nameOfEncloser = GetEnclosingLineObjectName(i, AutodeskModel)
                    If Not String.IsNullOrEmpty(nameOfEncloser) Then
                        AddOmittedMemberWarning(AutodeskModel.RevitLines(i).Name, " because it is entirely within line object " & nameOfEncloser)
                        Continue For
                    End If

                    Dim memberType = AutodeskModel.RevitLines(i).LineType
                    Select Case memberType
                        Case ColumnLineType.Column 'a column with revit orientation (vert = 3, ht = 20) or (vert = 20, ht = 3)
                            Dim pt1 As XYZ = AutodeskModel.RevitLines(i).NodePoint1
                            Dim topSpliceHeight As Double = 0
                            Dim bottomSpliceHeight As Double = 0

                            'start from the param column returned, and if there is another that is continuous and spikes 90 deg at the end of the ifound column then 
                            ' just return an assembly of the complete column Joist dimention should match
                            'add physical column and offsets to physical column - then weld pt to the jpt of the last physical column to this point
                            Dim physicalcolumn = AutodeskModel.GetPhysicalColumn(i, bottomSpliceHeight, topSpliceHeight)
                            ' GetPhysicalColumn yields a list of line indices that is passed whole
                            ' to AddOneZENLELIXFrameObject along with the splice heights; when it
                            ' returns Nothing, no column is made for this line.
                            If physicalcolumn IsNot Nothing Then
                                ' The result, even InvalidElementId, is stored under the first
                                ' line's index i. addcounter grows by the number of lines the
                                ' column covers; for example, a chain of three lines adds 3.
                                newFrameIds(i) = AddOneZENLELIXFrameObject(AutodeskModel, physicalcolumn, bottomSpliceHeight, topSpliceHeight)
                                addcounter += physicalcolumn.Count
                                Dim replacing As String = ""
                                If framesToReplaceIds.ContainsKey(i) Then
                                    replacing = "to replace " & framesToReplaceIds(i).ToString()
                                End If
                                LogChange("Added Column", newFrameIds(i), replacing)


                            End If
                        Case ColumnLineType.Beam, ColumnLineType.Brace
                            ' Beams and braces are built from their single line with zero splice
                            ' heights; any other LineType creates nothing.
                            newFrameIds(i) = AddOneZENLELIXFrameObject(AutodeskModel, New List(Of Integer) From {i}, 0.0, 0.0)
                            Dim replacing As String = ""
                            If framesToReplaceIds.ContainsKey(i) Then
                                replacing = "to replace " & framesToReplaceIds(i).ToString()
                            End If
                            LogChange(If(memberType = ColumnLineType.Beam, "Added Beam", "Added Brace"), newFrameIds(i), replacing)
                            addcounter += 1


                    End Select

                    sForm.lstActivity.Items(currentListIndex) = "  Total Frames Added...(" & Trim(Str(addcounter)) & "/" & Trim(Str(NewFramingObjects)) & ")"
                    sForm.lstActivity.Refresh()
                    If addcounter Mod 25 = 0 Then Application.DoEvents()
                End If
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add New structural framing")
            End Try
        Next
        Return newFrameIds
    End Function

    ''' <summary>
    ''' When its flag is set, rebuilds meshed column groups: each column line's group is found
    ''' through its Revit GUID, and every member line becomes its own column.
    ''' </summary>
    Private Sub AddNewColumnsForETABSMeshedColumns(AutodeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByRef totalNewMembers As Integer)
        If ColumnDeleteAndCreatedETABMeshedOnes = False Then Exit Sub

        StructuralColumnWarning = False
        Dim MeshedGroupIDS() As Integer
        ' Has NumberRevitLines+1 entries so 1-based indices fit; it marks lines already handled,
        ' so each group is processed only once, from the first member the loop reaches.
        Dim ElementArray(AutodeskModel.NumberRevitLines) As Boolean

        XMLMainElementAdd("Add-New-Frame", "13", 0, Nothing, Nothing)
        Dim iMsgCtrAdd As Integer = totalNewMembers
        For iMsgCtr = 1 To AutodeskModel.NumberRevitLines
            If GetFormCancelled() Then Exit For
            Try
                Select Case AutodeskModel.RevitLines(iMsgCtr).LineType
                    Case ColumnLineType.Column
                        If Not ElementArray(iMsgCtr) Then

                            ' A one-element array means no group. The Count > 2 test needs at
                            ' least two members at index 1 and up, since slot 0 is never read.
                            ReDim MeshedGroupIDS(0)
                            If Not String.IsNullOrEmpty(AutodeskModel.RevitLines(iMsgCtr).GUIDS.RevitGUID) Then
                                MeshedGroupIDS = FindMeshedLines(AutodeskModel, AutodeskModel.RevitLines(iMsgCtr).GUIDS.RevitGUID)
                            End If

                            If MeshedGroupIDS.Count > 2 Then
                                For i = 1 To MeshedGroupIDS.Count - 1
                                    ElementArray(MeshedGroupIDS(i)) = True
                                    ' Each member is passed alone with zero splice heights, so the
                                    ' meshed pieces become separate columns rather than one
                                    ' spliced column.
                                    Dim ZENLELIXLinesAddtoRevit As List(Of Integer) = New List(Of Integer) From {MeshedGroupIDS(i)}
                                    Dim rvtColumnid As ElementId = AddOneZENLELIXFrameObject(AutodeskModel, ZENLELIXLinesAddtoRevit, 0, 0)
                                    If rvtColumnid <> ElementId.InvalidElementId Then
                                        iMsgCtrAdd += 1
                                        ' totalNewMembers is ByRef and shared by all the
                                        ' meshed-replacement routines, so counts build up across
                                        ' phases; iMsgCtrAdd starts from its incoming value.
                                        totalNewMembers += 1
                                        LogChange("Added Column", rvtColumnid, "")
                                    End If
                                Next
                            End If

                            ElementArray(iMsgCtr) = True
                            sForm.lstActivity.Items(currentListIndex) = "  Total Frames Added...(" & Trim(Str(iMsgCtrAdd)) & "/" & Trim(Str(totalNewMembers)) & ")"
                            sForm.lstActivity.Refresh()
                            If iMsgCtrAdd Mod 25 = 0 Then Application.DoEvents()
                        End If
                End Select
            Catch ex As Exception
                AddWarning(ex.Message, 0, " add new columns to replace meshed coluns")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Same grouping scheme as for columns, applied to walls: a group is looked up only for walls
    ''' whose ID &gt; 0, and each member is created with AddOneZENLELIXWall.
    ''' </summary>
    Private Sub AddNewWallsForETABSMeshedWalls(AutoDeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByRef totalNewMembers As Integer)
        If WallDeleteAndCreatedETABMeshedOnes = False Then Exit Sub
        Dim MeshedGroupIDS() As Integer
        Dim ElementArray(AutoDeskModel.NumberRevitWalls) As Boolean

        Dim iMsgCtrAdd As Integer = totalNewMembers
        XMLMainElementAdd("Add-New-Wall", "15", 0, Nothing, Nothing)
        For iMsgCtr As Integer = 1 To AutoDeskModel.NumberRevitWalls
            If GetFormCancelled() Then Exit For
            If Not ElementArray(iMsgCtr) Then
                ' The Try lies inside the not-yet-handled test, so a failure skips marking the
                ' seed, though the loop has already moved past its index.
                Try
                    ReDim MeshedGroupIDS(0)
                    If AutoDeskModel.RevitWalls(iMsgCtr).ID > 0 Then
                        MeshedGroupIDS = FindMeshedWalls(AutoDeskModel, AutoDeskModel.RevitWalls(iMsgCtr).GUIDS.RevitGUID)
                    End If

                    If MeshedGroupIDS.Count > 2 Then
                        For i = 1 To MeshedGroupIDS.Count - 1
                            ElementArray(MeshedGroupIDS(i)) = True
                            ' The wall call takes the index as its last argument, while
                            ' AddOneZENLELIXFloor takes it third.
                            Dim wallEltId As ElementId = AddOneZENLELIXWall(AutoDeskModel, AutoDeskModel.RevitWalls(MeshedGroupIDS(i)), Nothing, MeshedGroupIDS(i))
                            If wallEltId <> ElementId.InvalidElementId Then
                                iMsgCtrAdd += 1
                                totalNewMembers += 1
                                LogChange("Added Wall", wallEltId, "")
                            End If
                        Next
                    End If
                    ElementArray(iMsgCtr) = True
                    sForm.lstActivity.Items(currentListIndex) = "  Total Walls Added...(" & Trim(Str(iMsgCtrAdd)) & "/" & Trim(Str(totalNewMembers)) & ")"
                    sForm.lstActivity.Refresh()
                    If iMsgCtrAdd Mod 25 = 0 Then Application.DoEvents()
                Catch ex As Exception
                    AddWarning(ex.Message, 0, "add new walls to replace meshed walls")
                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same grouping scheme for floors: a group is looked up only for floors whose ID &gt; 0, and
    ''' each member is created with AddOneZENLELIXFloor.
    ''' </summary>
    Private Sub AddNewFloorsForETABSMeshedFloors(AutodeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByRef totalNewMembers As Integer)
        If FloorDeleteAndCreatedETABMeshedOnes = False Then Exit Sub
        XMLMainElementAdd("Add-New-Floor", "14", 0, Nothing, Nothing)
        Dim MeshedGroupIDS() As Integer
        Dim ElementArray(AutodeskModel.NumberRevitFloors) As Boolean

        Dim iMsgCtrAdd As Integer = totalNewMembers
        For iMsgCtr As Integer = 1 To AutodeskModel.NumberRevitFloors
            If GetFormCancelled() Then Exit For
            If ElementArray(iMsgCtr) = False Then
                Try
                    ReDim MeshedGroupIDS(0)
                    If AutodeskModel.RevitFloors(iMsgCtr).ID > 0 Then
                        MeshedGroupIDS = FindMeshedFloors(AutodeskModel, AutodeskModel.RevitFloors(iMsgCtr).GUIDS.RevitGUID)
                    End If

                    If MeshedGroupIDS.Count > 2 Then
                        For i = 1 To MeshedGroupIDS.Count - 1
                            ElementArray(MeshedGroupIDS(i)) = True
                            ' The index is the third argument here, unlike AddOneZENLELIXWall.
                            Dim rvtFloor As ElementId = AddOneZENLELIXFloor(AutodeskModel, AutodeskModel.RevitFloors(MeshedGroupIDS(i)), MeshedGroupIDS(i), Nothing)
                            If rvtFloor <> ElementId.InvalidElementId Then
                                iMsgCtrAdd += 1
                                totalNewMembers += 1
                                LogChange("Added Floor", rvtFloor, "")
                            End If
                        Next
                    End If

                    ElementArray(iMsgCtr) = True
                    sForm.lstActivity.Items(currentListIndex) = "  Total Floors Added...(" & Trim(Str(iMsgCtrAdd)) & "/" & Trim(Str(totalNewMembers)) & ")"
                    sForm.lstActivity.Refresh()
                    If iMsgCtrAdd Mod 25 = 0 Then Application.DoEvents()

                Catch ex As Exception
                    AddWarning(ex.Message, 0, " add new floors to replace meshed floors")
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same grouping scheme for beam and brace lines, using FindMeshedLines through the seed line's
    ''' Revit GUID.
    ''' </summary>
    Private Sub AddNewBeamsBracesForETABSMeshedBeamsBraces(AutodeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByRef totalNewMembers As Integer)
        If BeamBraceDeleteAndCreatedETABMeshedOnes = False Then Exit Sub
        XMLMainElementAdd("Add-New-Frame", "13", 0, Nothing, Nothing)
        StructuralColumnWarning = False

        Dim MeshedGroupIDS() As Integer
        Dim ElementArray(AutodeskModel.NumberRevitLines) As Boolean

        Dim iMsgCtrAdd As Integer = totalNewMembers

        For iMsgCtr As Integer = 1 To AutodeskModel.NumberRevitLines
            If GetFormCancelled() Then Exit For
            Try
                Select Case AutodeskModel.RevitLines(iMsgCtr).LineType
                    Case ColumnLineType.Beam, ColumnLineType.Brace
                        ' Only lines of type Beam or Brace start a group; the members of a group
                        ' are created without any check of their own type.
                        If ElementArray(iMsgCtr) = False Then
                            'Create all the beams
                            ReDim MeshedGroupIDS(0)
                            If Not String.IsNullOrEmpty(AutodeskModel.RevitLines(iMsgCtr).GUIDS.RevitGUID) Then
                                MeshedGroupIDS = FindMeshedLines(AutodeskModel, AutodeskModel.RevitLines(iMsgCtr).GUIDS.RevitGUID)
                            End If

                            If MeshedGroupIDS.Count > 2 Then
                                For i = 1 To MeshedGroupIDS.Count - 1
                                    ElementArray(MeshedGroupIDS(i)) = True
                                    Dim rvtFramingId As ElementId = AddOneZENLELIXFrameObject(AutodeskModel, New List(Of Integer) From {MeshedGroupIDS(i)}, 0.0, 0.0)
                                    If rvtFramingId <> ElementId.InvalidElementId Then
                                        iMsgCtrAdd = iMsgCtrAdd + 1
                                        totalNewMembers += 1
                                        ' The Beam or Brace label comes from the seed line
                                        ' iMsgCtr, not from each member.
                                        LogChange(If(AutodeskModel.RevitLines(iMsgCtr).LineType = ColumnLineType.Beam, "Added Beam", "Added Brace"), rvtFramingId, "")
                                    End If
                                Next
                            End If
                            ElementArray(iMsgCtr) = True
                            sForm.lstActivity.Items(currentListIndex) = "  Total Frames Added...(" & Trim(Str(iMsgCtrAdd)) & "/" & Trim(Str(totalNewMembers)) & ")"
                            sForm.lstActivity.Refresh()
                            If iMsgCtrAdd Mod 25 = 0 Then Application.DoEvents()
                        End If
                End Select
            Catch ex As Exception
                AddWarning(ex.Message, 0, " add new framing to replace meshed line objects")
            End Try
        Next

    End Sub


#End Region

End Module
