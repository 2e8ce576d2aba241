Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

Partial Module modImport

    ''' <summary>
    ''' LineNos holds 1-based indices into RevitLines, ordered from the first to the last line of
    ''' one member, and must not be empty. First is called before the Try, so an empty list throws
    ''' instead of returning InvalidElementId.
    ''' </summary>
    Friend Function AddOneZENLELIXFrameObject(ByVal AutoDeskModel As modVer3.S_AutoDeskModel, ByVal LineNos As List(Of Int32), Optional ByVal bottomSpliceHeight As Double = 0R, Optional ByVal topSpliceHeight As Double = 0R) As ElementId
        If (LineNos Is Nothing) Or (AutoDeskModel.RevitLines Is Nothing) Then
            Return ElementId.InvalidElementId
        End If

        Dim firstLineNo As Int32 = LineNos.First
        Dim lastLineNo As Int32 = LineNos.Item(LineNos.Count - 1)
        ' Index 0 and negative values are rejected because RevitLines is used 1-based.
        If firstLineNo <= 0 Or lastLineNo <= 0 Then
            Return ElementId.InvalidElementId
        End If

        ' The base comes from the first line's z1 and the top from the last line's z2. Min and Max
        ' reorder them for lines drawn downward, so z1 = 12 and z2 = 0 give base 0 and top 12.
        Dim frameBaseElevation As Double = AutoDeskModel.RevitLines(firstLineNo).z1
        Dim frameTopElevation As Double = AutoDeskModel.RevitLines(lastLineNo).z2
        Dim structuralBaseElevation As Double = Math.Min(frameBaseElevation, frameTopElevation)
        Dim structuralTopElevation As Double = Math.Max(frameBaseElevation, frameTopElevation)

        Dim frametype As Int64 = AutoDeskModel.RevitLines(firstLineNo).LineType
        Dim frameSectionName As String = AutoDeskModel.RevitLines(firstLineNo).Section.Name

        Try
            Dim structuraltype As FamilySymbol = Nothing
            ' The section name maps to a family and type pair, which then maps to a project
            ' symbol. If either lookup misses, the type falls back to the default. Beams and
            ' braces share the framing family table.
            Select Case frametype
                Case modVer3.eRevitFrameType.COLUMN
                    structuraltype = defaultColumnType
                    If SelectedColumnTypes.ContainsKey(frameSectionName) Then
                        Dim frameTypeInfo As PairStrings = SelectedColumnTypes(frameSectionName)
                        If ProjectColumnFamilyTypesByFamily.ContainsKey(frameTypeInfo) Then
                            structuraltype = ProjectColumnFamilyTypesByFamily(frameTypeInfo)
                        End If
                    End If
                Case modVer3.eRevitFrameType.BEAM
                    structuraltype = defaultFramingType
                    If SelectedBeamTypes.ContainsKey(frameSectionName) Then
                        Dim frameTypeInfo As PairStrings = SelectedBeamTypes(frameSectionName)
                        If ProjectFramingFamilyTypesByFamily.ContainsKey(frameTypeInfo) Then
                            structuraltype = ProjectFramingFamilyTypesByFamily(frameTypeInfo)
                        End If
                    End If
                Case modVer3.eRevitFrameType.BRACE
                    structuraltype = defaultFramingType
                    If SelectedBraceTypes.ContainsKey(frameSectionName) Then
                        Dim frameTypeInfo As PairStrings = SelectedBraceTypes(frameSectionName)
                        If ProjectFramingFamilyTypesByFamily.ContainsKey(frameTypeInfo) Then
                            structuraltype = ProjectFramingFamilyTypesByFamily(frameTypeInfo)
                        End If
                    End If
            End Select
            Dim MaterialName As String = ""
            ' The larger of the line and section material numbers wins, and 0 means none. A number
            ' outside 1 to NumberRevitMaterials leaves MaterialName empty.
            Dim MatNo As Int32 = Math.Max(AutoDeskModel.RevitLines(firstLineNo).MatNo, AutoDeskModel.RevitLines(firstLineNo).Section.MatNo)
            If MatNo > 0 AndAlso MatNo <= AutoDeskModel.NumberRevitMaterials Then
                MaterialName = AutoDeskModel.RevitMaterials(MatNo).MaterialName
            End If
            ' The base level is searched downward and the top level upward from the frame ends.
            Dim zenlelixBaseLevel As Level = GetStoryLevelForSAPImport(structuralBaseElevation, True)
            Dim zenlelixTopLevel As Level = GetStoryLevelForSAPImport(structuralTopElevation, False)
            ' Columns and braces need both levels. Beams need only the base level.
            If frametype = modVer3.eRevitFrameType.COLUMN Then
                If (zenlelixBaseLevel Is Nothing) Or (zenlelixTopLevel Is Nothing) Then
                    Return ElementId.InvalidElementId
                End If
                If structuraltype Is Nothing Then
                    structuraltype = defaultColumnType
                End If
                If structuraltype Is Nothing Then
                    ' The message box appears only once per flag. After that, further columns
                    ' without a family fail without a prompt because the flag is never cleared
                    ' here.
                    If Not StructuralColumnWarning Then MsgBox("No structural column family is present in Revit project. Unable to create new column.")
                    StructuralColumnWarning = True
                    Return ElementId.InvalidElementId
                End If

                Return PlaceColumn(AutoDeskModel, LineNos, structuraltype, zenlelixBaseLevel, zenlelixTopLevel, bottomSpliceHeight, topSpliceHeight, MaterialName)
            ElseIf frametype = modVer3.eRevitFrameType.BEAM Then
                If (zenlelixBaseLevel Is Nothing) Then
                    Return ElementId.InvalidElementId
                End If
                If structuraltype Is Nothing Then
                    structuraltype = defaultFramingType
                End If
                If structuraltype Is Nothing Then
                    If Not StructuralBeamWarning Then MsgBox("No structural framing family is present in Revit project. Unable to create new beam.")
                    StructuralBeamWarning = True
                    Return ElementId.InvalidElementId
                End If

                ' The beam receives the raw z1 of the first line and z2 of the last line, not the
                ' sorted values.
                Return PlaceBeam(AutoDeskModel, AutoDeskModel.RevitLines(firstLineNo), zenlelixBaseLevel, structuraltype, frameBaseElevation, frameTopElevation, MaterialName)
            ElseIf frametype = modVer3.eRevitFrameType.BRACE Then
                If (zenlelixBaseLevel Is Nothing) Or (zenlelixTopLevel Is Nothing) Then
                    Return ElementId.InvalidElementId
                End If
                If structuraltype Is Nothing Then
                    structuraltype = defaultFramingType
                End If
                If structuraltype Is Nothing Then
                    If Not StructuralBraceWarning Then MsgBox("No structural framing family is present in Revit project. Unable to create new brace.")
                    StructuralBraceWarning = True
                    Return ElementId.InvalidElementId
                End If

                Return PlaceBrace(AutoDeskModel.RevitLines(firstLineNo), AutoDeskModel.RevitArcs, zenlelixBaseLevel, zenlelixTopLevel, structuraltype, MaterialName)
            End If
        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, " add new framing element")
        End Try

        Return ElementId.InvalidElementId
    End Function

    ''' <summary>
    ''' The name must match a project bar type key exactly. An unmatched name gives Nothing.
    ''' </summary>
    Friend Function GetRebarBarType(ByVal RebarBarType As String) As RebarBarType
        If ProjectRebarBarTypes.ContainsKey(RebarBarType) Then
            Return ProjectRebarBarTypes(RebarBarType)
        Else
            Return Nothing
        End If
    End Function

    Friend Function GetRebarHookType(ByVal RebarHookType As String) As RebarHookType
        If ProjectRebarHookTypes.ContainsKey(RebarHookType) Then
            Return ProjectRebarHookTypes(RebarHookType)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Every value other than Left maps to Right.
    ''' </summary>
    Friend Function GetRebarHookOrientation(ByVal RebarHookOrientation As modVer3.eReinforcementRebarHookOrientation) As RebarHookOrientation
        Select Case RebarHookOrientation
            Case modVer3.eReinforcementRebarHookOrientation.Left
                Return Autodesk.Revit.DB.Structure.RebarHookOrientation.Left
            Case Else
                Return Autodesk.Revit.DB.Structure.RebarHookOrientation.Right
        End Select
    End Function
    ''' <summary>
    ''' Returns the name of the first other line whose envelope contains both end nodes of line i,
    ''' or Nothing if there is none.
    ''' </summary>
    Friend Function GetEnclosingLineObjectName(i As Int32, AutodeskModel As modVer3.S_AutoDeskModel) As String
        With AutodeskModel.RevitLines(i)
            Dim newp1 As XYZ = .NodePoint1
            Dim newp2 As XYZ = .NodePoint2
            For j As Int32 = 1 To AutodeskModel.NumberRevitLines
                If (i <> j) Then
                    With AutodeskModel.RevitLines(j)
                        If (.IsWithinEnvelope(newp1)) AndAlso (.IsWithinEnvelope(newp2)) Then
                            Return (.Name)
                        End If
                    End With
                End If
            Next j
        End With
        Return Nothing
    End Function

    Friend Function GetStoryLevelForSAPImport(
            ByVal z As Double,
            Optional ByVal getBelow As Boolean = True
    ) As Level

        If levelsDictionary.Count = 0 Then
            Return Nothing
        End If
        ' When SAP2000 cutoffs exist they fully replace the level search below and getBelow is
        ' ignored. A mapped elevation with no matching level gives Nothing.
        If SAP2000levelCutoffs.Count > 0 Then
            Dim bestLevelHeight As Double = GetSAP2000LevelElevation(z)
            If levelsDictionary.ContainsKey(bestLevelHeight) Then
                Return levelsDictionary(bestLevelHeight)
            Else
                Return Nothing
            End If
        End If

        ' This and the following checks assume levelsDictionary enumerates in ascending elevation.
        ' Outside the 0.01 band, anything below the lowest level snaps to it and anything above
        ' the highest level snaps to it, whatever getBelow is.
        If z < levelsDictionary.First.Key - 0.01 Then
            Return levelsDictionary.First.Value
        End If

        If z > levelsDictionary.Last.Key + 0.01 Then
            Return levelsDictionary.Last.Value
        End If

        ' A z within 0.01 of a level takes that level, the band the checks above and the loop
        ' below leave out. Example with levels 0, 10 and 20: z = 9.995 gives level 10.
        Dim nearLevel As Level = levelsDictionary.FirstOrDefault(Function(kvp) Math.Abs(kvp.Key - z) <= 0.01).Value
        If nearLevel IsNot Nothing Then
            Return nearLevel
        End If

        Dim prevz As Double = levelsDictionary.First.Key
        Dim prevLevel As Level = levelsDictionary.First.Value
        For Each kvp As KeyValuePair(Of Double, Level) In levelsDictionary
            Dim curz As Double = kvp.Key
            Dim curLevel As Level = kvp.Value
            ' A level is picked only when z lies strictly between two levels and at least 0.01
            ' below the upper one. For levels 0 and 10 and z = 5, getBelow True gives level 0 and
            ' getBelow False gives level 10. The first pass compares the first key with itself, so
            ' it never matches.
            If z > prevz And z < curz - 0.01 Then
                If getBelow Then
                    Return prevLevel
                Else
                    Return curLevel
                End If
            End If
            prevz = curz
            prevLevel = curLevel
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Cutoffs are read in enumeration order and the first whose key + 0.01 is at least z wins. A z
    ''' above every cutoff maps to the last value. Callers must ensure SAP2000levelCutoffs is not
    ''' empty, otherwise Last throws.
    ''' </summary>
    Private Function GetSAP2000LevelElevation(ByVal z As Double) As Double
        For Each kvp As KeyValuePair(Of Double, Double) In SAP2000levelCutoffs
            Dim levelCutoff As Double = kvp.Key
            If z <= levelCutoff + 0.01 Then
                Return kvp.Value
            End If
        Next
        Return SAP2000levelCutoffs.Last.Value
    End Function

    Private Function PlaceBeam(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal ZenlelixLine As modVer3.rvtLines, ByVal baseLevel As Level, ByVal beamType As FamilySymbol, ByVal z1 As Double, ByVal z2 As Double, ByVal matName As String) As ElementId
        Dim bReversed As Boolean
        Dim ZenlelixArcs As modVer3.rvtArcs() = AutodeskModel.RevitArcs

        Dim FamilyInstanceId As ElementId = ElementId.InvalidElementId
        Try

            Dim Sectionname As String = Trim(ZenlelixLine.Section.Name)

            Dim curve As Curve = CreateRevitMemberCurve(ZenlelixLine, ZenlelixArcs, bReversed)
            If curve Is Nothing Then
                Return ElementId.InvalidElementId
            End If
            Dim structuralType As Autodesk.Revit.DB.Structure.StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam
            Dim beamInstance As FamilyInstance = Nothing
            If TypeOf curve Is Line Then
                Dim line As Line = curve
                beamInstance = pApplication.ActiveUIDocument.Document.Create.NewFamilyInstance(line, beamType, baseLevel, structuralType)
            Else
                beamInstance = pApplication.ActiveUIDocument.Document.Create.NewFamilyInstance(curve, beamType, baseLevel, structuralType)
            End If
            If beamInstance Is Nothing Then
                Return ElementId.InvalidElementId
            End If
            FamilyInstanceId = beamInstance.Id

            Dim succeeded As Boolean

            SetIdParameter(beamInstance, BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM, baseLevel.Id, succeeded)


            ' When the curve was flipped to run bottom to top, the local axes turn around, so the
            ' orientation angle is negated to keep the section facing the same way.
            Dim rotation As Double = If(bReversed, -ZenlelixLine.OrientationAngle, ZenlelixLine.OrientationAngle)
            SetFramingMemberRotation(beamInstance, rotation, False)

            SetBeamCamberAndStuds(beamInstance, ZenlelixLine, False)

            SetFamilyInstanceMaterial(beamInstance, matName, False)

            'assign ZenleLix label and reinforcement guids if any
            If Not String.IsNullOrEmpty(ZenlelixLine.GUIDS.OriginatingGUID) Then
                AssignETABSSAP2000orSAFEGUID(beamInstance, ZenlelixLine.GUIDS, True, Nothing)
            End If

            'if no ETABS GUID value is present, write the sap2000 name or label to any newly created family instance
            AssignETABSSAP2000orSAFENameOrLabel(beamInstance, ZenlelixLine.Name, ZenlelixLine.ETABSUniqueName)

            UpdateOneFrameEndReleases(ZenlelixLine, bReversed, beamInstance, False)

            Dim OffsetI As New XYZ(0.0#, 0.0#, 0.0#)
            Dim OffsetJ As New XYZ(0.0#, 0.0#, 0.0#)
            GetOneFrameZenleLixEndOffsets(ZenlelixLine, ZenlelixLine, bReversed, bReversed, OffsetI, OffsetJ)
            UpdateOneFrameEndOffsets(OffsetI, OffsetJ, beamInstance)

            ' The elevations are swapped together with the curve, so the first value always
            ' belongs to the curve start.
            UpdateOneFrameCardinalPointsAndOffsetsForBeam(ZenlelixLine, beamInstance, baseLevel.ProjectElevation, If(bReversed, z2, z1), If(bReversed, z1, z2), False)

            PlaceBeamReinforcement(AutodeskModel, ZenlelixLine.GUIDS.ETABSGUID$, beamInstance, curve)

        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, " add new beam")
        End Try
        ' FamilyInstanceId is stored right after creation, so a later failure in parameter, offset
        ' or rebar setup is logged and the partly configured beam's id is still returned.
        Return FamilyInstanceId
    End Function

    Private Function PlaceBrace(ByVal csiline As modVer3.rvtLines, ByVal zenlelixArcs As modVer3.rvtArcs(), ByVal baseLevel As Level, ByVal topLevel As Level, ByVal braceType As FamilySymbol, ByVal matName As String) As ElementId
        Dim bReversed As Boolean
        Dim BraceInstanceId As ElementId = ElementId.InvalidElementId
        Try
            Dim Sectionname As String = Trim(csiline.Section.Name)

            Dim curve As Curve = CreateRevitMemberCurve(csiline, zenlelixArcs, bReversed)
            If curve Is Nothing Then
                Return ElementId.InvalidElementId
            End If

            Dim structuralType As Autodesk.Revit.DB.Structure.StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace

            Dim braceInstance As FamilyInstance = pApplication.ActiveUIDocument.Document.Create.NewFamilyInstance(curve, braceType, baseLevel, structuralType)
            If braceInstance Is Nothing Then
                Return ElementId.InvalidElementId
            End If
            BraceInstanceId = braceInstance.Id

            Dim succeeded As Boolean

            SetIdParameter(braceInstance, BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM, baseLevel.Id, succeeded)

            SetIdParameter(braceInstance, BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, baseLevel.Id, succeeded)

            SetIdParameter(braceInstance, BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, topLevel.Id, succeeded)

            Dim rotation As Double = If(bReversed, -csiline.OrientationAngle, csiline.OrientationAngle)
            SetFramingMemberRotation(braceInstance, rotation, False)

            SetFamilyInstanceMaterial(braceInstance, matName, False)

            AssignETABSSAP2000orSAFEGUID(braceInstance, csiline.GUIDS, True, Nothing)

            'if no ETABS GUID value is present, write the sap2000 name or label to any newly created family instance
            AssignETABSSAP2000orSAFENameOrLabel(braceInstance, csiline.Name, csiline.ETABSUniqueName)

            UpdateOneFrameCardinalPoint(csiline, braceInstance, False)
        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, "add new brace")
        End Try

        Return BraceInstanceId
    End Function

    ''' <summary>
    ''' A member with ArcNo &gt; 0 always becomes an arc taken from zenlelixArcs, which is 1-based.
    ''' Otherwise a line is built between the offset points, not the node points. The curve always
    ''' starts at the lower end. reversed is only ever set to True, so callers must pass in False.
    ''' </summary>
    Private Function CreateRevitMemberCurve(ByVal csiline As modVer3.rvtLines, ByVal zenlelixArcs As modVer3.rvtArcs(), ByRef reversed As Boolean) As Curve
        If csiline.ArcNo > 0 Then
            Return CreateRevitArc(zenlelixArcs(csiline.ArcNo), reversed)
        End If
        Dim p1 As XYZ = csiline.OffsetPoint1
        Dim p2 As XYZ = csiline.OffsetPoint2
        If p1.Z > p2.Z Then
            Dim temppt As XYZ = p1
            p1 = p2
            p2 = temppt
            reversed = True
        End If

        ' Equal Z ends keep their drawn order. Line.CreateBound throws for coincident points, and
        ' the caller's Try catches it.
        Return Line.CreateBound(p1, p2)
    End Function

    ''' <summary>
    ''' Arc.Create takes start, end and a point on the arc. The intermediate point stays on the arc
    ''' after the ends are swapped, so it is not moved.
    ''' </summary>
    Friend Function CreateRevitArc(ByVal arc As modVer3.rvtArcs, ByRef reversed As Boolean) As Arc
        Dim p1 As XYZ = arc.StartPoint
        Dim p2 As XYZ = arc.EndPoint
        Dim p3 As XYZ = arc.IntermediatePoint
        If (p1.Z > p2.Z) Then
            Dim temppt As XYZ = p1
            p1 = p2
            p2 = temppt
            reversed = True
        End If
        Return Autodesk.Revit.DB.Arc.Create(p1, p2, p3)
    End Function

    ''' <summary>
    ''' Takes the lower offset end of the first line and the upper offset end of the last line, so a
    ''' stack of split lines becomes one bottom-to-top curve whatever direction each piece was drawn
    ''' in.
    ''' </summary>
    Private Function CreateRevitSlantedColumnCurve(ByVal csiline1 As modVer3.rvtLines, ByVal zenlelixLine2 As modVer3.rvtLines) As Curve
        Dim p1 As XYZ
        Dim p2 As XYZ
        Dim reversed1 As Boolean = csiline1.z2 < csiline1.z1
        Dim reversed2 As Boolean = zenlelixLine2.z2 < zenlelixLine2.z1

        p1 = csiline1.NodePoint1
        p2 = csiline1.NodePoint2

        Dim bottomP As XYZ = If(reversed1, csiline1.OffsetPoint2, csiline1.OffsetPoint1)
        Dim topP As XYZ = If(reversed2, zenlelixLine2.OffsetPoint1, zenlelixLine2.OffsetPoint2)

        Return Line.CreateBound(bottomP, topP)
    End Function

    Private Function PlaceColumn(ByVal AutoDeskModel As modVer3.S_AutoDeskModel, ByVal LineNos As List(Of Int32), ByVal columnType As FamilySymbol, ByVal baseLevel As Level, ByVal topLevel As Level, ByVal bottomSpliceHeight As Double, ByVal topSpliceHeight As Double, ByVal matName As String) As ElementId
        If (LineNos Is Nothing) Or (AutoDeskModel.RevitLines Is Nothing) Then
            Return ElementId.InvalidElementId
        End If

        Dim firstLineNo As Int32 = LineNos.First
        Dim lastLineNo As Int32 = LineNos.Item(LineNos.Count - 1)
        If firstLineNo <= 0 Or lastLineNo <= 0 Then
            Return ElementId.InvalidElementId
        End If

        Dim firstReversed As Boolean = AutoDeskModel.RevitLines(firstLineNo).z1 > AutoDeskModel.RevitLines(firstLineNo).z2
        Dim lastReversed As Boolean = AutoDeskModel.RevitLines(lastLineNo).z1 > AutoDeskModel.RevitLines(lastLineNo).z2

        Dim frameBaseElevation As Double = System.Math.Min(AutoDeskModel.RevitLines(firstLineNo).z1, AutoDeskModel.RevitLines(firstLineNo).z2)
        Dim frameTopElevation As Double = System.Math.Max(AutoDeskModel.RevitLines(lastLineNo).z1, AutoDeskModel.RevitLines(lastLineNo).z2)

        ' Splice heights shift the ends. For example, a frame base at 0 with bottomSpliceHeight 3
        ' gives a bottom elevation of 3.
        Dim bottomElevation As Double = frameBaseElevation + bottomSpliceHeight
        Dim topElevation As Double = frameTopElevation + topSpliceHeight

        Dim columnId As ElementId = ElementId.InvalidElementId
        Try
            Dim p1 As XYZ = AutoDeskModel.RevitLines(firstLineNo).OffsetPoint1
            ' The column is placed at the base level elevation using X and Y from the first line's
            ' OffsetPoint1. For a vertical column both ends share X and Y, so a reversed line
            ' gives the same point.
            Dim BasePoint As XYZ = New XYZ(p1.X, p1.Y, baseLevel.ProjectElevation)

            Dim columnInstance As FamilyInstance = pApplication.ActiveUIDocument.Document.Create.NewFamilyInstance(BasePoint, columnType, baseLevel, Autodesk.Revit.DB.Structure.StructuralType.Column)
            If columnInstance Is Nothing Then
                modLogFile.AddWarning("call to Document.Create.NewFamilyInstance failed", 0, "add new column")
                Return ElementId.InvalidElementId
            End If
            ' The id is kept before further setup so that a later exception still returns the
            ' created column.
            columnId = columnInstance.Id

            Dim bIsColumnSlanted As Boolean = False
            ' A column is treated as slanted only when MakeRevitColumnSlanted succeeds. Otherwise
            ' it is rotated as a vertical column about BasePoint.
            If Not isETABSVerticalColumn(AutoDeskModel.RevitLines(firstLineNo)) Then
                If MakeRevitColumnSlanted(columnInstance, True) Then
                    bIsColumnSlanted = True
                    Dim newCurve As Curve = CreateRevitSlantedColumnCurve(AutoDeskModel.RevitLines(firstLineNo), AutoDeskModel.RevitLines(lastLineNo))
                    CType(columnInstance.Location, LocationCurve).Curve = newCurve
                End If
            End If

            SetColumnLevelandOffsetParameters(columnInstance, baseLevel, topLevel, topElevation, bottomElevation)

            Dim rotation As Double = If(firstReversed, -AutoDeskModel.RevitLines(firstLineNo).OrientationAngle, AutoDeskModel.RevitLines(firstLineNo).OrientationAngle)
            If bIsColumnSlanted Then
                SetFramingMemberRotation(columnInstance, rotation, False)
            Else
                RotateVerticalColumn(columnInstance, BasePoint, rotation, 0, False)
            End If

            SetFamilyInstanceMaterial(columnInstance, matName, False)

            'each column family will be assigned all of the guids for all of the sap2000 frames that are included in the column
            Dim lineguids As New System.Collections.Generic.List(Of [String])()
            ' The column carries the ETABS GUIDs of every line in the stack, with empty ones
            ' skipped. They are only written when the first line has an OriginatingGUID.
            For Each i As Int32 In LineNos
                If Not String.IsNullOrEmpty(AutoDeskModel.RevitLines(i).GUIDS.ETABSGUID) Then
                    lineguids.Add(AutoDeskModel.RevitLines(i).GUIDS.ETABSGUID)
                End If
            Next
            If Not String.IsNullOrEmpty(AutoDeskModel.RevitLines(firstLineNo).GUIDS.OriginatingGUID) Then
                AssignETABSSAP2000orSAFEGUID(columnInstance, AutoDeskModel.RevitLines(firstLineNo).GUIDS, True, lineguids)
            End If

            'if no ETABS GUID value is present, write the sap2000 name or label to any newly created family instance
            AssignETABSSAP2000orSAFENameOrLabel(columnInstance, AutoDeskModel.RevitLines(firstLineNo).Name, AutoDeskModel.RevitLines(firstLineNo).ETABSUniqueName)

            ' The bottom releases come from the first line and the top releases from the last
            ' line. Each side uses its own reversal flag so that the i and j ends are read from
            ' the correct drawn end.
            UpdateOneColumnEndReleases(AutoDeskModel.RevitLines(firstLineNo), AutoDeskModel.RevitLines(lastLineNo), firstReversed, lastReversed, columnInstance, False)

            Dim OffsetI As New XYZ(0.0#, 0.0#, 0.0#)
            Dim OffsetJ As New XYZ(0.0#, 0.0#, 0.0#)
            GetOneFrameZenleLixEndOffsets(AutoDeskModel.RevitLines(firstLineNo), AutoDeskModel.RevitLines(lastLineNo), firstReversed, lastReversed, OffsetI, OffsetJ)
            UpdateOneFrameEndOffsets(OffsetI, OffsetJ, columnInstance)

            PlaceColumnReinforcement(AutoDeskModel, AutoDeskModel.RevitLines(firstLineNo).GUIDS.ETABSGUID$, columnInstance)

        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, "add new column")
        End Try

        Return columnId
    End Function

    ''' <summary>
    ''' This is a linear 1-based search and the first matching ETABSGUID wins. outInfo is left
    ''' unchanged when nothing matches.
    ''' </summary>
    Private Function FindETABSReinforcementData(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal InGUID As String, ByRef outInfo As modVer3.rvtFrameRebarInfo) As Boolean
        For n As Int32 = 1 To AutodeskModel.NumberRevitFrameRebarInfo
            If AutodeskModel.RevitFrameRebarInfo(n).GUIDS.ETABSGUID = InGUID Then
                outInfo = AutodeskModel.RevitFrameRebarInfo(n)
                Return True
            End If
        Next
        Return False
    End Function

End Module
