' Reconciles existing Revit structural framing instances (columns, beams, braces) with the
' imported line model held in S_AutoDeskModel. UpdateOneFrameModel handles one element: it matches
' the element to a model line through its analytical model and originating GUID, and tells the
' caller through ByRef flags whether to erase, replace or move it. When none of those flags ends
' the call early, it writes section, material, GUIDs, releases, offsets, rotation and
' justification onto the element. Moves happen in a later pass, where MoveRevitFrames walks the
' collected element ids and calls MoveRevitFrame, which picks the column or curve location
' updater. The module-level ImportGeometry and ImportDesigns switches decide which of these
' changes run.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms
Imports Autodesk.Revit.UI
Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports REX.ContentGenerator.DataDefinitionService
Imports System.Reflection
Partial Module modImport

#Region "Global Variables"


#End Region


#Region "FrameModel"

    ''' <summary>
    ''' Returns the model line numbers this element accounts for, or Nothing when there is no match,
    ''' the element is to be erased, or an exception occurred. eraseIt is set when the analytical
    ''' model cannot be read, when the line belongs to an enclosing object, when the line was
    ''' erased, or when no physical column can be built. replaceIt is set for meshed members under a
    ''' delete-and-recreate option, and moveIt plus displacement when the location differs.
    ''' isPrecastSlab is filled by GetRevitLineIndex.
    ''' </summary>
    Private Function UpdateOneFrameModel(ByVal AutodeskModel As modVer3.S_AutoDeskModel,
                                ByVal anElement As FamilyInstance,
                                ByRef moveIt As Boolean,
                                ByRef replaceIt As Boolean,
                                ByRef eraseIt As Boolean,
                                ByRef displacement As XYZ,
                                ByRef isPrecastSlab As Boolean) As List(Of Integer)

        Dim aModel As AnalyticalModel = Nothing

        Try
            ' A throw here is treated as an element with no usable analytical model, so the caller
            ' is told to erase it.
            aModel = anElement.GetAnalyticalModel()
        Catch ex As Exception
            eraseIt = True
            Return Nothing
        End Try

        ' An absent or disabled analytical model leaves the element untouched, and no flag is set.
        If aModel Is Nothing OrElse aModel.IsEnabled = False Then
            Return Nothing
        End If

        Try
            Dim guid As String = RetrieveOriginatingGUID(anElement)
            Dim wasMeshed As Boolean = False
            Dim wasPrecastSlab As Boolean = False
            ' A result of 0 or less means no match. When isPrecastSlab comes back True, the index
            ' points into RevitFloors rather than RevitLines.
            Dim firstLineNo As Integer = AutodeskModel.GetRevitLineIndex(anElement.Id.IntegerValue, anElement.UniqueId, guid, wasMeshed, isPrecastSlab, wasPrecastSlab)
            ' Section and material are read from RevitLines only for non-slab matches. The
            ' material number takes the larger of the line's own MatNo and the section's MatNo, so
            ' a line with 0 and a section with 3 gives 3.
            Dim newSectionName As String = If(firstLineNo > 0 And Not isPrecastSlab, AutodeskModel.RevitLines(firstLineNo).Section.Name, "")
            Dim newmatNo As Integer = If(firstLineNo > 0 And (Not isPrecastSlab), Math.Max(AutodeskModel.RevitLines(firstLineNo).MatNo, AutodeskModel.RevitLines(firstLineNo).Section.MatNo), 0)

            If firstLineNo > 0 Then
                ' A non-empty enclosing object name means another object owns this line. The
                ' element is flagged for erase, but the line number is still returned so the
                ' caller counts the line as handled.
                Dim st = GetEnclosingLineObjectName(firstLineNo, AutodeskModel)
                If Not String.IsNullOrEmpty(st) Then
                    eraseIt = True
                    Return New List(Of Integer) From {firstLineNo}
                End If
            End If

            ' eType stays 0 for no match and for slabs; the slab branch below forces it to Beam.
            Dim eType As Integer = If(firstLineNo > 0 And (Not isPrecastSlab), AutodeskModel.RevitLines(firstLineNo).LineType, 0)
            Dim MeshedPartsLineNos As List(Of Integer) = Nothing

            ' In the meshed case the imported member was split into several lines, and
            ' FindMeshedLines collects them. With geometry import and the matching
            ' delete-and-recreate option on, the element is replaced by those pieces. Otherwise, a
            ' mapping entry with a positive selected index redirects firstLineNo, and section and
            ' material are re-read from that line.
            If wasMeshed And (Not isPrecastSlab) Then
                'This is an original ETABS 3d object ETABS either meshed nor a deleted ETABS extrude object (which was repositioned and meshed here)
                Select Case eType
                    Case ColumnLineType.Column
                        MeshedPartsLineNos = AutodeskModel.FindMeshedLines(anElement.Id.IntegerValue, anElement.UniqueId, guid, eType)
                        If ImportGeometry And ColumnDeleteAndCreatedETABMeshedOnes Then
                            replaceIt = True
                            Return MeshedPartsLineNos
                        Else
                            If MappedColumns.ContainsKey(anElement.Id.IntegerValue) Then
                                Dim mColumn = MappedColumns(anElement.Id.IntegerValue)
                                If mColumn.ETABSSelectedindex > 0 Then
                                    firstLineNo = mColumn.ETABSSelectedindex
                                    newSectionName = AutodeskModel.RevitLines(firstLineNo).Section.Name
                                    newmatNo = Math.Max(AutodeskModel.RevitLines(firstLineNo).MatNo, AutodeskModel.RevitLines(firstLineNo).Section.MatNo)
                                End If
                            End If
                        End If


                    ' Beams follow the column pattern, but use the option shared with braces.
                    Case ColumnLineType.Beam
                        MeshedPartsLineNos = AutodeskModel.FindMeshedLines(anElement.Id.IntegerValue, anElement.UniqueId, guid, eType)
                        If ImportGeometry And BeamBraceDeleteAndCreatedETABMeshedOnes Then
                            replaceIt = True
                            Return MeshedPartsLineNos
                        Else
                            If MappedBeams.ContainsKey(anElement.Id.IntegerValue) Then
                                Dim mBeam = MappedBeams(anElement.Id.IntegerValue)
                                If mBeam.ETABSSelectedindex > 0 Then
                                    firstLineNo = mBeam.ETABSSelectedindex
                                    newSectionName = AutodeskModel.RevitLines(firstLineNo).Section.Name
                                    newmatNo = Math.Max(AutodeskModel.RevitLines(firstLineNo).MatNo, AutodeskModel.RevitLines(firstLineNo).Section.MatNo)
                                End If
                            End If
                        End If


                    ' Braces use the same shared beam/brace option and their own mapping table.
                    Case ColumnLineType.Brace
                        MeshedPartsLineNos = AutodeskModel.FindMeshedLines(anElement.Id.IntegerValue, anElement.UniqueId, guid, eType)
                        If ImportGeometry And BeamBraceDeleteAndCreatedETABMeshedOnes Then
                            replaceIt = True
                            Return MeshedPartsLineNos
                        Else
                            If MappedBraces.ContainsKey(anElement.Id.IntegerValue) Then
                                Dim mBrace = MappedBraces(anElement.Id.IntegerValue)
                                If mBrace.ETABSSelectedindex > 0 Then
                                    firstLineNo = mBrace.ETABSSelectedindex
                                    newSectionName = AutodeskModel.RevitLines(firstLineNo).Section.Name
                                    newmatNo = Math.Max(AutodeskModel.RevitLines(firstLineNo).MatNo, AutodeskModel.RevitLines(firstLineNo).Section.MatNo)
                                End If
                            End If
                        End If

                End Select

            Else

                ' A precast slab match is handled as a beam, with section and material taken from
                ' RevitFloors at the same index.
                If isPrecastSlab Then
                    eType = ColumnLineType.Beam
                    newSectionName = If(firstLineNo > 0, AutodeskModel.RevitFloors(firstLineNo).Section.Name, "")
                    newmatNo = If(firstLineNo > 0, Math.Max(AutodeskModel.RevitFloors(firstLineNo).MatNo, AutodeskModel.RevitFloors(firstLineNo).Section.MatNo), 0)

                ElseIf ImportGeometry Then
                    ' Outside the meshed and slab cases, the erased-line check runs only when
                    ' geometry is being imported.
                    If AutodeskModel.wasLineErased(firstLineNo, anElement.Id.IntegerValue, anElement.UniqueId, guid) Then
                        eraseIt = True
                        Return Nothing
                    End If
                End If

            End If

            ' Still no line after any remapping, so there is nothing to update and no flag is set.
            If firstLineNo = 0 Then
                Return Nothing
            End If

            Dim lineNo As Integer = firstLineNo
            Dim physicalsLines As List(Of Integer) = Nothing
            Dim bottomSpliceHeight As Double = 0.0
            Dim topSpliceHeight As Double = 0.0

            If eType = ColumnLineType.Column Then
                Dim activeZenleLixLine = AutodeskModel.RevitLines(firstLineNo)
                Dim pt11 = activeZenleLixLine.NodePoint1
                ' A column may span several stacked lines. The last entry of the returned list
                ' supplies the far end, and the splice heights come back ByRef. A Nothing result
                ' means the column cannot be assembled, so the element is flagged for erase.
                physicalsLines = AutodeskModel.GetPhysicalColumn(firstLineNo, bottomSpliceHeight, topSpliceHeight)
                If physicalsLines Is Nothing Then
                    eraseIt = True
                    Return Nothing
                End If
                lineNo = physicalsLines(physicalsLines.Count - 1)
            End If

            Dim reversed As Boolean = False
            Dim displacement1 As XYZ = New XYZ(0, 0, 0)
            Dim displacement2 As XYZ = New XYZ(0, 0, 0)

            ' Location is compared only for non-meshed, non-slab elements during geometry import.
            ' On a mismatch, the reported displacement is the midpoint that MidPointXYZ computes
            ' from the two end displacements.
            If ImportGeometry AndAlso Not wasMeshed AndAlso Not isPrecastSlab AndAlso
                        Not SameFrameModelLocation(AutodeskModel, firstLineNo, lineNo, bottomSpliceHeight, topSpliceHeight, aModel, reversed, displacement1, displacement2) Then
                displacement = ZenleLixXRevitGeom.MidPointXYZ(displacement1, displacement2)
                moveIt = True
            End If

            ' The default return is the column's physical pieces, or just the single matched line
            ' for other types.
            If MeshedPartsLineNos Is Nothing Then
                If eType = ColumnLineType.Column Then
                    MeshedPartsLineNos = physicalsLines
                Else
                    MeshedPartsLineNos = New List(Of Integer) From {firstLineNo}
                End If
            End If

            ' The section is skipped for elements previously matched as a precast slab. Material
            ' is applied only for an index from 1 to NumberRevitMaterials, so 0 (no match, or a
            ' slab without material) leaves it alone.
            If ImportDesigns Then
                If Not wasPrecastSlab Then
                    UpdateOneFrameSection(newSectionName, eType, anElement, isPrecastSlab)
                End If
                Dim mat As String = ""
                If newmatNo > 0 AndAlso newmatNo <= AutodeskModel.NumberRevitMaterials Then
                    mat = AutodeskModel.RevitMaterials(newmatNo).MaterialName
                    SetFamilyInstanceMaterial(anElement, mat, True)
                End If
            End If

            ' Slabs stop here, because the steps below index RevitLines with a number that, for
            ' slabs, refers to RevitFloors.
            If isPrecastSlab Then
                Return MeshedPartsLineNos
            End If

            ' GUIDs are written back only for non-meshed lines that carry an originating GUID.
            If Not wasMeshed AndAlso Not String.IsNullOrEmpty(AutodeskModel.RevitLines(firstLineNo).GUIDS.OriginatingGUID) Then
                RevitDBUtils.AssignETABSSAP2000orSAFEGUID(anElement, AutodeskModel.RevitLines(firstLineNo).GUIDS, True, Nothing)
            End If

            If ImportDesigns And Not wasMeshed Then
                SetBeamCamberAndStuds(anElement, AutodeskModel.RevitLines(firstLineNo), True)
            End If

            ' Column handling below depends on the element's category, not on eType.
            Dim isColumn As Boolean = (anElement.Category.Id.IntegerValue = BuiltInCategory.OST_StructuralColumns)
            Dim newOffset1 As XYZ = New XYZ(0, 0, 0)
            Dim newOffset2 As XYZ = New XYZ(0, 0, 0)

            'Update End Releases and Offsets
            If ImportGeometry And Not wasMeshed And Not moveIt Then
                If isColumn Then
                    Dim firstLine4End = AutodeskModel.RevitLines(firstLineNo)
                    Dim lastLine4End = AutodeskModel.RevitLines(lineNo)

                    Dim reversed1 As Boolean = firstLine4End.z2 < firstLine4End.z1
                    Dim reversed2 As Boolean = lastLine4End.z2 < lastLine4End.z1
                    UpdateOneColumnEndReleases(firstLine4End, lastLine4End, reversed1, reversed2, anElement, True)
                    GetOneFrameZenleLixEndOffsets(firstLine4End, lastLine4End, reversed1, reversed2, newOffset1, newOffset2)
                    UpdateOneFrameEndOffsets(newOffset1, newOffset2, anElement)
                    Dim newZ1 = Math.Min(firstLine4End.z1, firstLine4End.z2)
                    Dim newZ2 = Math.Max(lastLine4End.z1, lastLine4End.z2)
                    UpdateColumnLevelOffsetParameters(anElement, newZ1, newZ2, bottomSpliceHeight, topSpliceHeight, True)
                Else
                    ' Non-column frames use the reversed flag from SameFrameModelLocation and pass
                    ' the same line as both ends.
                    UpdateOneFrameEndReleases(AutodeskModel.RevitLines(firstLineNo), reversed, anElement, True)
                    GetOneFrameZenleLixEndOffsets(AutodeskModel.RevitLines(firstLineNo), AutodeskModel.RevitLines(firstLineNo), reversed, reversed, newOffset1, newOffset2)
                    UpdateOneFrameEndOffsets(newOffset1, newOffset2, anElement)
                End If

            End If

            If ImportGeometry Then
                ' Rotation is updated during any geometry import, including for meshed elements.
                UpdateOneFrameRotation(AutodeskModel.RevitLines(firstLineNo), reversed, anElement, eType, True)
            End If

            ' Justification is rewritten only for non-meshed elements whose line type value is
            ' above 1.
            If ImportGeometry And Not wasMeshed And eType > 1 Then
                'add beam cardinal points (horizontal and vertical justifications)
                UpdateOneFrameCardinalPoint(AutodeskModel.RevitLines(firstLineNo), anElement, True)
            End If

            Return MeshedPartsLineNos

        Catch ex As Exception
            ' Any failure becomes a warning against the element and returns Nothing; flags set
            ' before the failure remain set.
            AddWarning(ex.Message, anElement.Id.IntegerValue, " update framing")
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' The column counts as vertical when both plan coordinate differences are under 0.01. For
    ''' example, ends (0,0,0) and (0.005,0,10) are vertical.
    ''' </summary>
    Friend Function isETABSVerticalColumn(csiline As rvtLines) As Boolean
        Dim Pt1 As XYZ = csiline.NodePoint1
        Dim Pt2 As XYZ = csiline.NodePoint2
        Return Math.Abs(Pt1.X - Pt2.X) < 0.01 AndAlso Math.Abs(Pt1.Y - Pt2.Y) < 0.01
    End Function

    ''' <summary>
    ''' A parameter value of 1 or 2 counts as slanted. If the parameter cannot be read, the result
    ''' is False.
    ''' </summary>
    Friend Function isRevitSlantedColumn(anElement As FamilyInstance) As Boolean
        Dim iValue As Integer = 0
        If Not RevitDBUtils.GetIntegerParameter(anElement, BuiltInParameter.SLANTED_COLUMN_TYPE_PARAM, iValue) Then Return False
        Return ((iValue = 1) Or (iValue = 2))
    End Function

    ''' <summary>
    ''' Writes 2 for slanted or 0 otherwise. Success is reported only when the parameter was set and
    ''' the element's Location kind then matches: LocationCurve for slanted, LocationPoint for
    ''' vertical.
    ''' </summary>
    Friend Function MakeRevitColumnSlanted(anElement As FamilyInstance, doIt As Boolean) As Boolean
        Dim slantedType As Integer = 0
        If doIt Then slantedType = 2 ' slanted
        Dim changed As Boolean
        If Not RevitDBUtils.SetIntegerParameter(anElement, BuiltInParameter.SLANTED_COLUMN_TYPE_PARAM, slantedType, changed) Then Return False
        If doIt Then
            Return TypeOf (anElement.Location) Is LocationCurve
        Else
            Return TypeOf (anElement.Location) Is LocationPoint
        End If
    End Function

    ''' <summary>
    ''' The expected ends are the first line's start node raised by the bottom splice height and the
    ''' last line's end node raised by the top splice height. The offset variants use plan offset
    ''' points for beams and offset points for other types. Returns False on any exception, so the
    ''' caller treats that as a needed move.
    ''' </summary>
    Friend Function SameFrameModelLocation(ByVal AutodeskModel As modVer3.S_AutoDeskModel, firstLineNo As Integer, lastLineNo As Integer, bottomSpliceHeight As Double,
                                       topSpliceHeight As Double, ByVal aModel As AnalyticalModel, ByRef reversed As Boolean, ByRef displacement1 As XYZ, ByRef displacement2 As XYZ) As Boolean
        Dim firstZenleLixFiNode = AutodeskModel.RevitLines(firstLineNo).NodePoint1
        Dim lastZenleLixFiNode = AutodeskModel.RevitLines(lastLineNo).NodePoint2
        Dim BottomSpliceOffset As XYZ = New XYZ(0, 0, bottomSpliceHeight)
        Dim TopSpliceOffset As XYZ = New XYZ(0, 0, topSpliceHeight)
        firstZenleLixFiNode = firstZenleLixFiNode.Add(BottomSpliceOffset)
        lastZenleLixFiNode = lastZenleLixFiNode.Add(TopSpliceOffset)
        Dim lineType = AutodeskModel.RevitLines(firstLineNo).LineType
        Dim firstZenleLixFiNodeOffset As XYZ = If(lineType = ColumnLineType.Beam, AutodeskModel.RevitLines(firstLineNo).PlanOffsetPoint1, AutodeskModel.RevitLines(firstLineNo).OffsetPoint1)
        Dim lastZenleLixFiNodeOffset As XYZ = If(lineType = ColumnLineType.Beam, AutodeskModel.RevitLines(lastLineNo).PlanOffsetPoint2, AutodeskModel.RevitLines(lastLineNo).OffsetPoint2)
        Dim arcNo = AutodeskModel.RevitLines(firstLineNo).ArcNo

        Try

            Dim crvs = aModel.GetCurves(AnalyticalCurveType.ActiveCurves)
            Dim crvsOpenings = aModel.GetCurves(AnalyticalCurveType.AllExtra)
            ' A single arc among the extra curves is treated as a construction-opening curve, and
            ' it is compared against the offset points only.
            Dim hasConstructionOpeningCrv As Boolean = crvsOpenings IsNot Nothing AndAlso crvsOpenings.Count = 1 AndAlso TypeOf crvsOpenings(0) Is Arc
            Dim crv As Curve
            If crvs Is Nothing OrElse crvs.Count = 0 Then
                Return False
            End If

            ' Several active curves with no such arc cannot be compared, so the element is
            ' reported as not in place.
            If crvs.Count > 1 And Not hasConstructionOpeningCrv Then
                Return False
            End If
            crv = If(hasConstructionOpeningCrv, crvsOpenings(0), crvs(0))

            If hasConstructionOpeningCrv Then
                Return ZenleLixXRevitGeom.SameCurveLocation(AutodeskModel, crv, firstZenleLixFiNodeOffset, lastZenleLixFiNodeOffset, arcNo, reversed, displacement1, displacement2)
            End If
            ' Node points are tried first, and their displacements become the ByRef outputs.
            If ZenleLixXRevitGeom.SameCurveLocation(AutodeskModel, crv, firstZenleLixFiNode, lastZenleLixFiNode, arcNo, reversed, displacement1, displacement2) Then
                Return True
            End If
            crv = crvs(0)
            ' As a fallback, the offset points are compared with throwaway displacement vectors,
            ' so the displacements from the node comparison are kept; reversed can still be
            ' overwritten.
            Return ZenleLixXRevitGeom.SameCurveLocation(AutodeskModel, crv, firstZenleLixFiNodeOffset, lastZenleLixFiNodeOffset, arcNo, reversed, New XYZ, New XYZ)

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces both points with the ends of the first active analytical curve. If there is none,
    ''' the inputs are left unchanged.
    ''' </summary>
    Friend Sub CheckAnalyticalModelCurve(aModel As Autodesk.Revit.DB.Structure.AnalyticalModel, ByRef rvtPt1 As XYZ, ByRef rvtPt2 As XYZ)
        Dim crvs = aModel.GetCurves(AnalyticalCurveType.ActiveCurves)
        If crvs Is Nothing OrElse crvs.Count = 0 Then
            Return
        End If
        Dim crv As Curve = crvs(0)
        rvtPt1 = crv.GetEndPoint(0)
        rvtPt2 = crv.GetEndPoint(1)

    End Sub

    ''' <summary>
    ''' frameToMoveIds maps element id to line number. Successes are added to movedFrames and logged
    ''' with their displacement, or a zero vector when none is recorded. Failures are recorded in
    ''' framesWontMove under the same line number. The status line is refreshed after each
    ''' successful move.
    ''' </summary>
    Friend Sub MoveRevitFrames(ByVal AutodeskModel As modVer3.S_AutoDeskModel, frameToMoveIds As SortedDictionary(Of Integer, Integer),
                        frameDisplacements As SortedDictionary(Of Integer, XYZ), movedFrames As List(Of ElementId), framesWontMove As SortedDictionary(Of Integer, Integer))
        If frameToMoveIds Is Nothing OrElse frameToMoveIds.Count = 0 Then Return
        Dim n As Integer = 1
        Dim moved As Integer = 0
        Dim tot As Integer = frameToMoveIds.Count
        Dim elementIds As List(Of Integer) = New List(Of Integer)(frameToMoveIds.Keys)
        ' The SortedDictionary keys come out ascending, so reversing the list processes the
        ' highest ids first.
        elementIds.Reverse()

        For Each Item As Integer In elementIds
            n += 1
            ' DoEvents runs every 25 iterations so the form keeps repainting during long runs.
            If n Mod 25 = 0 Then Application.DoEvents()
            Dim displacement = New XYZ
            If frameDisplacements.ContainsKey(Item) Then displacement = frameDisplacements(Item)
            Dim rvtItemId As ElementId = New ElementId(Item)
            Dim lineNo As Integer = frameToMoveIds(Item)
            ' Non-positive line numbers are skipped silently and are not recorded as failures.
            If lineNo <= 0 Then Continue For

            If Not MoveRevitFrame(AutodeskModel, rvtItemId, lineNo, tot, n) Then
                framesWontMove(Item) = lineNo
            Else
                movedFrames.Add(rvtItemId)
                LogMove("Structural Member", rvtItemId, displacement)
                moved += 1
                If moved > tot Then Continue For
                sForm.lstActivity.Items(5) = "  Total Frames Moved...(" &
                                                    Trim(Str(moved)) & "/" & Trim(Str(tot)) & ")"
                sForm.lstActivity.Refresh()
            End If

        Next Item


    End Sub

    ''' <summary>
    ''' Looks the element up in the active document. Column lines that are not truss members go
    ''' through physical column assembly and the column updater. All other lines, including columns
    ''' inside trusses, get a new location curve. The status text is refreshed when n is 1 or a
    ''' multiple of 5.
    ''' </summary>
    Friend Function MoveRevitFrame(ByVal AutodeskModel As modVer3.S_AutoDeskModel, elementId As ElementId, lineNo As Integer, tot As Integer, n As Integer) As Boolean
        'moves the center line of a member
        Dim anElement As FamilyInstance = TryCast(pApplication.ActiveUIDocument.Document.GetElement(elementId), FamilyInstance)
        If anElement Is Nothing Then Return False
        If lineNo <= 0 Then Return False
        If n = 1 Or n Mod 5 = 0 Then
            sForm.lstActivity.Items(1) = "Processing " & anElement.Name & "..." & Trim(Str(n))
            sForm.lstActivity.Refresh()
        End If

        If (AutodeskModel.RevitLines(lineNo).LineType = ColumnLineType.Column) And Not IsATrussMember(elementId) Then
            'Column or Pier of wall Type of Object
            Dim bottomSpliceHeight As Double
            Dim topSpliceHeight As Double
            Dim physicalLines As List(Of Integer) = AutodeskModel.GetPhysicalColumn(lineNo, bottomSpliceHeight, topSpliceHeight)
            If physicalLines Is Nothing Then Return False
            Dim lastLineNo As Integer = physicalLines(physicalLines.Count - 1)
            Return UpdateOneColumnLocation(anElement, AutodeskModel.RevitLines(lineNo), AutodeskModel.RevitLines(lastLineNo), bottomSpliceHeight, topSpliceHeight)
        Else
            Return UpdateOneFrameLocation(anElement, AutodeskModel.RevitLines(lineNo), AutodeskModel.RevitArcs)
        End If

    End Function

    ''' <summary>
    ''' Unpins the element, then replaces its location curve with one built from the line and the
    ''' arc table. Elements without a LocationCurve, a curve that cannot be built, or any exception
    ''' all return False.
    ''' </summary>
    Private Function UpdateOneFrameLocation(fam As FamilyInstance, ZENLELIXLine As modVer3.rvtLines, zenlelixArcs() As modVer3.rvtArcs) As Boolean
        Try
            If fam.Pinned Then
                fam.Pinned = False
            End If
            ' If the element is still pinned after the attempt to unpin it, it is left alone.
            If fam.Pinned Then Return False
            Dim loc = fam.Location
            If loc Is Nothing Then Return False
            If (loc.GetType IsNot GetType(LocationCurve)) Then Return False
            Dim reversed As Boolean = False
            Dim crv As Curve = CreateRevitMemberCurve(ZENLELIXLine, zenlelixArcs, reversed)
            If crv Is Nothing Then Return False
            TryCast(loc, LocationCurve).Curve = crv
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The column's slanted state follows the plan verticality of its first piece. The base level
    ''' comes from the lowest z of the first piece and the top level from the highest z of the last
    ''' piece. Any exception returns False.
    ''' </summary>
    Private Function UpdateOneColumnLocation(fam As FamilyInstance, ZENLELIXLine1 As modVer3.rvtLines, zenlelixLine2 As modVer3.rvtLines, bottomSpliceHeight As Double, topSpliceHeight As Double) As Boolean

        Try
            If fam.Pinned Then
                fam.Pinned = False
            End If
            If fam.Pinned Then Return False
            Dim isvertical As Boolean = isETABSVerticalColumn(ZENLELIXLine1)
            ' This runs before Location is read below, because the slanted type decides whether
            ' the column has a point or a curve location.
            MakeRevitColumnSlanted(fam, Not isvertical)
            Dim reversed As Boolean = ZENLELIXLine1.z1 > ZENLELIXLine1.z2

            Dim newZ1 = Math.Min(ZENLELIXLine1.z1, ZENLELIXLine1.z2)
            Dim newZ2 = Math.Max(zenlelixLine2.z1, zenlelixLine2.z2)
            Dim newBaseLevel = GetStoryLevelForSAPImport(newZ1, True)
            Dim TopLevel = GetStoryLevelForSAPImport(newZ2, False)
            ' Offsets are the extreme z plus the splice height; for example, z 10 with a splice of
            ' 2 gives 12. These are passed top first, then bottom.
            Dim newBOffset = newZ1 + bottomSpliceHeight
            Dim newTOffset = newZ2 + topSpliceHeight
            If newBaseLevel Is Nothing Or TopLevel Is Nothing Then Return False

            Dim loc = fam.Location
            If loc Is Nothing Then Return False

            If TypeOf (loc) Is LocationPoint Then
                ' Point columns sit at the offset point of their lower end, which is OffsetPoint2
                ' when the line runs downward.
                Dim newPoint As XYZ = If(reversed, ZENLELIXLine1.OffsetPoint2, ZENLELIXLine1.OffsetPoint1)
                TryCast(loc, LocationPoint).Point = newPoint
            ElseIf TypeOf (loc) Is LocationCurve Then
                Dim locCurv As LocationCurve = TryCast(fam.Location, LocationCurve)
                Dim crv = CreateRevitSlantedColumnCurve(ZENLELIXLine1, zenlelixLine2)
                locCurv.Curve = crv
            End If

            SetColumnLevelandOffsetParameters(fam, newBaseLevel, TopLevel, newTOffset, newBOffset)

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Truss members are forced to brace handling. Column and brace lines are routed by category:
    ''' the column category uses the column setter, and anything else uses the brace setter. Line
    ''' types other than Column, Brace or Beam change nothing. Failures become warnings naming the
    ''' section.
    ''' </summary>
    Private Sub UpdateOneFrameSection(ZENLELIXSectionName As String, ltype As Integer, memb As FamilyInstance, isPrecastSlab As Boolean)
        Dim isColumn As Boolean = (memb.Category.Id.IntegerValue = BuiltInCategory.OST_StructuralColumns)
        Try
            If IsATrussMember(memb.Id) Then ' Revit may have aligned a column frame to a truss depth, but we do not want to change the column type because of this.
                ltype = ColumnLineType.Brace
            End If
            Select Case ltype
                Case ColumnLineType.Column, ColumnLineType.Brace
                    If isColumn Then
                        SetOneColumnSection(memb, ZENLELIXSectionName)
                    Else
                        SetOneBraceSection(memb, ZENLELIXSectionName)
                    End If
                Case ColumnLineType.Beam
                    SetOneBeamSection(memb, ZENLELIXSectionName, isPrecastSlab)
            End Select

        Catch ex As Exception
            AddWarning(ex.Message, memb.Id.IntegerValue, "assign '" + ZENLELIXSectionName + "'.")
        End Try

    End Sub

    ''' <summary>
    ''' Reads the cardinal point from the second parameter of the first section and converts it to
    ''' vertical and horizontal justification. A change is logged only when logIt is set and the
    ''' parameter actually changed. Any exception becomes a warning against the element.
    ''' </summary>
    Private Sub UpdateOneFrameCardinalPoint(OneLine As modVer3.rvtLines,
                                            ByRef famInstance As FamilyInstance,
                                            logIt As Boolean)
        Dim Z_LV_Justification As Integer = 0
        Dim HJust As Integer = 0 'latDir --> HJust
        Dim VJust As Integer = 0
        Dim paramV = famInstance.Parameter(BuiltInParameter.Z_JUSTIFICATION)
        If paramV IsNot Nothing Then Z_LV_Justification = paramV.AsInteger
        Dim verticalJustificationChanged As Boolean
        Dim HorizontalJustificationChanged As Boolean

        Try
            Dim oneSection = OneLine.AutoSections(0)
            ' Sections with fewer than three parameters, or without a Cardinal Point entry at that
            ' position, are left as they are.
            If oneSection.NumberParameters < 3 OrElse oneSection.Parameters(1).Name <> "Cardinal Point" Then Return
            GetFrameZDirAndlatDirFromCardinalPoint(oneSection.Parameters(1).LValue, VJust, HJust)
            'We must be careful here:
            Dim vj As Integer = 0
            RevitDBUtils.GetIntegerParameter(famInstance, BuiltInParameter.Z_LEVEL_JUSTIFICATION, vj)
            ' A Z_LEVEL_JUSTIFICATION value of 3 keeps the current vertical justification.
            If vj <> 3 Then ' Not custom NO changes when BuiltInParameter.Z_LEVEL_JUSTIFICATION = 3
                RevitDBUtils.SetIntegerParameter(famInstance, BuiltInParameter.Z_JUSTIFICATION, VJust, verticalJustificationChanged)
                If logIt And verticalJustificationChanged Then
                    LogChange("Changed Beam vertical justification", famInstance.Id, "")
                End If
            End If

            'We must be careful here:
            Dim hj As Integer = 0

            RevitDBUtils.GetIntegerParameter(famInstance, BuiltInParameter.Y_LEVEL_JUSTIFICATION, hj)

            ' A target of 1 does not override an existing value of 2. For example, cardinal point
            ' 5 maps to 1, so an element already at 2 keeps 2 and nothing is written.
            If hj = 2 And HJust = 1 Then
                HJust = hj
            End If

            If HJust <> hj Then
                ' do change
                RevitDBUtils.SetIntegerParameter(famInstance, BuiltInParameter.Y_LEVEL_JUSTIFICATION, HJust, HorizontalJustificationChanged)
                If logIt And HorizontalJustificationChanged Then
                    LogChange("Changed Beam horizontal justification", famInstance.Id, "")
                End If
            End If
        Catch ex As Exception
            AddWarning(ex.Message, famInstance.Id.IntegerValue, "set cardinal point or member offsets")
        End Try


    End Sub

    ''' <summary>
    ''' Start and end level offsets are measured from the bottom level elevation. An end within
    ''' tolerance of that level keeps its current offset rather than being reset. For example, z0 =
    ''' 12.5 with a level at 10 sets a start offset of 2.5. Read-only parameters produce a warning,
    ''' and the cardinal point is updated afterwards.
    ''' </summary>
    Friend Sub UpdateOneFrameCardinalPointsAndOffsetsForBeam(OneLine As modVer3.rvtLines,
                                                    ByRef Elem As FamilyInstance,
                                                    BottomLevelElevation As Double,
                                                    z0 As Double, z1 As Double, logIt As Boolean)
        ' change the cardinal point, start level offset and end level offset
        If Elem Is Nothing Then Return

        ' now set the beam offsets
        Dim Tol As Double = 1 / 12 / 100
        Dim param As Parameter
        If Math.Abs(z0 - BottomLevelElevation) > Tol Then
            param = Elem.Parameter(BuiltInParameter.STRUCTURAL_BEAM_END0_ELEVATION)
            If param IsNot Nothing Then
                If param.IsReadOnly Then
                    AddWarning("Parameter is read only ", Elem.Id.IntegerValue, "set 'Start Level Offset'")
                Else
                    param.[Set](z0 - BottomLevelElevation)
                End If
            End If
        End If

        If Math.Abs(z1 - BottomLevelElevation) > Tol Then
            param = Elem.Parameter(BuiltInParameter.STRUCTURAL_BEAM_END1_ELEVATION)
            If param IsNot Nothing Then
                If param.IsReadOnly Then
                    AddWarning("Parameter is read only ", Elem.Id.IntegerValue, "set 'End Level Offset'")
                Else
                    param.[Set](z1 - BottomLevelElevation)
                End If
            End If
        End If

        UpdateOneFrameCardinalPoint(OneLine, Elem, logIt)

    End Sub

    ''' <summary>
    ''' Cardinal points 1 to 3 give zDir 3, 4 to 6 give zDir 1, and 7 to 9 give zDir 0. Within each
    ''' group, latDir is 0, 1 and 3. Point 10 gives 2 and 2, and any other value falls back to the
    ''' same result as 5; for example, 6 gives latDir 3 and zDir 1.
    ''' </summary>
    Private Sub GetFrameZDirAndlatDirFromCardinalPoint(InCardinalPoint As Integer, ByRef zDir As Integer, ByRef latDir As Integer)
        Select Case InCardinalPoint
            Case 1
                latDir = 0
                zDir = 3
            Case 2
                latDir = 1
                zDir = 3
            Case 3
                latDir = 3
                zDir = 3
            Case 4
                latDir = 0
                zDir = 1
            Case 5
                latDir = 1
                zDir = 1
            Case 6
                latDir = 3
                zDir = 1
            Case 7
                latDir = 0
                zDir = 0
            Case 8
                latDir = 1
                zDir = 0
            Case 9
                latDir = 3
                zDir = 0
            Case 10
                latDir = 2
                zDir = 2
            Case Else
                latDir = 1
                zDir = 1
        End Select
    End Sub


#End Region

End Module
