Imports Autodesk.Revit
Imports Autodesk.Revit.DB

Partial Module modImport
    ''' <summary>
    ''' Absolute tolerance shared by every IsEqual comparison, whether the values are lengths or dot
    ''' products.
    ''' </summary>
    Friend Const Precision As Double = 0.00001

    Public Enum TopRebarLocation
        Start = 0
        Center = 1
        [End] = 2
        Full = 3
    End Enum

    Public Enum VerticalRebarLocation
        North = 0
        East = 1
        South = 2
        West = 3
    End Enum


    ''' <summary>
    ''' Returns True when the line runs perpendicular to the face plane. It tests the line against
    ''' two edges built from the first three triangulation vertices. A face that triangulates to
    ''' fewer than 3 vertices gives False.
    ''' </summary>
    Friend Function IsVertical(ByVal face As Face, ByVal line As Line, ByVal faceTrans As Transform, ByVal lineTrans As Transform) As Boolean
        Dim points As List(Of XYZ) = face.Triangulate().Vertices, vertexCount = points.Count
        If vertexCount < 3 Then Return False

        ' Get 3 points of the face and the end points of the line
        Dim faceP1 = points.Item(0), faceP2 = points.Item(1), faceP3 = points.Item(2)
        Dim lineP1 = line.GetEndPoint(0), lineP2 = line.GetEndPoint(1)

        ' A Nothing transform leaves those points as they are, so the face and the line must
        ' already share one coordinate system.
        If faceTrans IsNot Nothing Then
            faceP1 = TransformPoint(faceP1, faceTrans)
            faceP2 = TransformPoint(faceP2, faceTrans)
            faceP3 = TransformPoint(faceP3, faceTrans)
        End If

        If lineTrans IsNot Nothing Then
            lineP1 = TransformPoint(lineP1, lineTrans)
            lineP2 = TransformPoint(lineP2, lineTrans)
        End If

        Dim V12 As XYZ = SubXYZ(faceP1, faceP2)
        Dim V13 As XYZ = SubXYZ(faceP1, faceP3)


        ' The line vector is not normalised, so the 1e-5 tolerance on the dot products is
        ' absolute. A longer line must be aligned more closely to count. Example: face edges
        ' (1,0,0) and (0,1,0) with line vector (0,0,2) give dots 0 and 0, so the result is True.
        Dim vLine As XYZ = SubXYZ(lineP1, lineP2)

        ' Dot products
        Dim dot1 As Double = DotXYZ(V12, vLine)
        Dim dot2 As Double = DotXYZ(V13, vLine)

        ' Line is vertical if both dot products are zero (lack of precision...)
        Return IsEqual(dot1, 0) And IsEqual(dot2, 0)
    End Function


    ''' <summary>
    ''' Compares unit vectors, so magnitude is ignored. A dot product within 1e-5 of 1 allows
    ''' roughly 0.26 degrees of deviation, since cos θ ≈ 1 − θ²/2.
    ''' </summary>
    Private Function IsSameDirection(ByVal firstVec As XYZ, ByVal secondVec As XYZ) As Boolean
        Dim unit1 As XYZ = UnitVector(firstVec)
        Dim unit2 As XYZ = UnitVector(secondVec)
        Return IsEqual(DotXYZ(unit1, unit2), 1)
    End Function

    Friend Function IsOppositeDirection(ByVal firstVec As XYZ, ByVal secondVec As XYZ) As Boolean
        Dim unit1 As XYZ = UnitVector(firstVec)
        Dim unit2 As XYZ = UnitVector(secondVec)
        Return IsEqual(DotXYZ(unit1, unit2), -1)
    End Function

    ''' <summary>
    ''' The comparison is strict, so a difference of exactly Precision counts as unequal.
    ''' </summary>
    Friend Function IsEqual(ByVal d1 As Double, ByVal d2 As Double) As Boolean
        Return Math.Abs(d1 - d2) < Precision
    End Function

    ''' <summary>
    ''' A zero-length vector divides 0 by 0, which gives NaN components. IsEqual is then False, so
    ''' the direction tests below return False.
    ''' </summary>
    Private Function UnitVector(ByVal vector As XYZ) As XYZ
        Dim length As Double = GetLength(vector)
        Dim x As Double = vector.X / length
        Dim y As Double = vector.Y / length
        Dim z As Double = vector.Z / length
        Return New XYZ(x, y, z)
    End Function

    Private Function DotXYZ(ByVal p1 As XYZ, ByVal p2 As XYZ) As Double
        Dim X1 As Double = p1.X, Y1 As Double = p1.Y, Z1 As Double = p1.Z
        Dim X2 As Double = p2.X, Y2 As Double = p2.Y, Z2 As Double = p2.Z
        Return X1 * X2 + Y1 * Y2 + Z1 * Z2
    End Function

    ''' <summary>
    ''' Computes p1 × p2, and swapping the arguments negates the result. Example: (1,0,0) × (0,1,0)
    ''' = (0,0,1).
    ''' </summary>
    Public Function CrossXYZ(ByVal p1 As XYZ, ByVal p2 As XYZ) As XYZ
        Dim X1 As Double = p1.X, Y1 As Double = p1.Y, Z1 As Double = p1.Z
        Dim X2 As Double = p2.X, Y2 As Double = p2.Y, Z2 As Double = p2.Z
        Dim v1 As Double = Z2 * Y1 - Y2 * Z1
        Dim v2 As Double = X2 * Z1 - Z2 * X1
        Dim v3 As Double = Y2 * X1 - X2 * Y1
        Return New XYZ(v1, v2, v3)
    End Function

    ''' <summary>
    ''' Returns p1 − p2, a vector pointing from p2 to p1.
    ''' </summary>
    Friend Function SubXYZ(ByVal p1 As XYZ, ByVal p2 As XYZ) As XYZ
        Dim dX As Double = p1.X - p2.X
        Dim dY As Double = p1.Y - p2.Y
        Dim dZ As Double = p1.Z - p2.Z
        Return New XYZ(dX, dY, dZ)
    End Function

    Friend Function GetLength(ByVal vector As XYZ) As Double
        Dim X As Double = vector.X, Y As Double = vector.Y, Z As Double = vector.Z
        Return Math.Sqrt(X * X + Y * Y + Z * Z)
    End Function

    ''' <summary>
    ''' Direction is not normalised, so the step is Distance times its length. Example: origin
    ''' (1,0,0), direction (0,0,2), distance 3 gives (1,0,6).
    ''' </summary>
    Friend Function PointAtDistance(ByVal Origin As XYZ, ByVal Distance As Double, ByVal Direction As XYZ) As XYZ
        Dim nx As Double = Direction.X * Distance + Origin.X
        Dim ny As Double = Direction.Y * Distance + Origin.Y
        Dim nz As Double = Direction.Z * Distance + Origin.Z

        Return New XYZ(nx, ny, nz)
    End Function

    ''' <summary>
    ''' Each offset is measured from its level's ProjectElevation, which is why each level id is
    ''' written before its offset. Example: ElevBot 10.0 on a level at 12.0 gives a base offset of
    ''' −2.0.
    ''' </summary>
    Private Sub SetColumnLevelandOffsetParameters(ByVal column As FamilyInstance, ByVal baseLevel As DB.Level, ByVal topLevel As DB.Level,
                                       ByVal ElevTop As Double, ByVal ElevBot As Double)
        Dim didChange As Boolean
        ' set parameters
        RevitDBUtils.SetIdParameter(column, BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, baseLevel.Id, didChange)
        Dim offset As Double = ElevBot - baseLevel.ProjectElevation
        RevitDBUtils.SetDoubleParameter(column, BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM, offset, 0.01, didChange)

        RevitDBUtils.SetIdParameter(column, BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, topLevel.Id, didChange)
        offset = ElevTop - topLevel.ProjectElevation
        RevitDBUtils.SetDoubleParameter(column, BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM, offset, 0.01, didChange)

    End Sub

    ''' <summary>
    ''' Target elevations are the analysis extents shifted by the splice heights. Example: zMin 0
    ''' with a bottom splice of 1.5 on a level at 0 gives a base offset of 1.5. Levels already
    ''' assigned to the column are kept, and only missing ones are looked up by elevation.
    ''' </summary>
    Private Sub UpdateColumnLevelOffsetParameters(ByVal column As FamilyInstance, ByVal zMin As Double, ByVal zMax As Double,
                               ByVal bottomSpliceHeight As Double, ByVal topSpliceHeight As Double, ByVal logIt As Boolean)
        Dim didChange As Boolean

        ' exclude trusses, as no levels or offsets
        If IsATrussMember(column.Id) Then Return

        Dim elevTop As Double = zMax + topSpliceHeight
        Dim elevBot As Double = zMin + bottomSpliceHeight

        Dim baseLevelId As ElementId = ElementId.InvalidElementId
        Dim topLevelId As ElementId = ElementId.InvalidElementId

        RevitDBUtils.GetIdParameter(column, BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, baseLevelId)
        RevitDBUtils.GetIdParameter(column, BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, topLevelId)

        Dim baseLevelE As Element = pApplication.ActiveUIDocument.Document.GetElement(baseLevelId)
        Dim topLevelE As Element = pApplication.ActiveUIDocument.Document.GetElement(topLevelId)
        Dim baseLevel As DB.Level = DirectCast(baseLevelE, DB.Level)
        Dim topLevel As DB.Level = DirectCast(topLevelE, DB.Level)
        If baseLevel Is Nothing Then baseLevel = GetStoryLevelForSAPImport(zMin, True)
        If topLevel Is Nothing Then topLevel = GetStoryLevelForSAPImport(zMax, False)

        If baseLevel Is Nothing Or topLevel Is Nothing Then
            AddWarning("", column.Id.IntegerValue, "Set column splice location due to missing column level parameters")
            Return
        End If

        ' set parameters
        Dim offset As Double
        offset = elevBot - baseLevel.ProjectElevation
        ' A failed write is reported only when the splice height exceeds 0.01. With no splice the
        ' offset matters less. Returning here also skips the top offset.
        If Not RevitDBUtils.SetDoubleParameter(column, BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM, offset, 0.01, didChange) AndAlso Math.Abs(bottomSpliceHeight) > 0.01 Then
            AddWarning("", column.Id.IntegerValue, "Set column splice location due to missing column level parameters")
            Return
        End If
        If logIt And didChange Then
            LogChange("Changed Column base splice location", column.Id, "")
        End If

        offset = elevTop - topLevel.ProjectElevation
        If Not RevitDBUtils.SetDoubleParameter(column, BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM, offset, 0.01, didChange) AndAlso Math.Abs(topSpliceHeight) > 0.01 Then
            AddWarning("", column.Id.IntegerValue, "Set column splice location due to missing column level parameters")
            Return
        End If
        If logIt And didChange Then
            LogChange("Changed Column top splice location", column.Id, "")
        End If
    End Sub

    ''' <summary>
    ''' Material names that are empty or absent from m_materialsMap are ignored without a warning.
    ''' The built-in structural material parameter wins; other parameters are searched only when it
    ''' is absent.
    ''' </summary>
    Private Sub SetFamilyInstanceMaterial(ByVal member As FamilyInstance, ByVal matName As String, ByVal logIt As Boolean)
        If String.IsNullOrEmpty(matName) OrElse Not m_materialsMap.ContainsKey(matName) Then Return

        ' material id for name in map
        Dim matId As ElementId = m_materialsMap(matName).Id
        ' does not have assigned material
        If matId = ElementId.InvalidElementId Then Return

        Dim didChange As Boolean
        'first try standard built-in 
        Dim paramMat As Parameter = member.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM)
        If paramMat IsNot Nothing Then
            RevitDBUtils.SetIdParameter(paramMat, matId, didChange)
            If logIt And didChange Then LogChange("Changed Member material ", member.Id, "to " & matName)
        Else ' need to try shared parameters
            ' Every matching parameter receives the same material, and each change is logged
            ' separately.
            For Each param As Parameter In member.Parameters
                Dim paramName = param.Definition.Name
                Dim def = param.Definition
                ' check for standard material
                If param.StorageType = StorageType.ElementId AndAlso def.ParameterGroup = BuiltInParameterGroup.PG_MATERIALS AndAlso def.ParameterType = DB.ParameterType.Material Then
                    RevitDBUtils.SetIdParameter(param, matId, didChange)
                    If logIt And didChange Then LogChange("Changed Member material ", member.Id, "to " & matName)
                ElseIf paramName = "Column Material" Or paramName = "Beam Material" Then
                    RevitDBUtils.SetIdParameter(param, matId, didChange)
                    If logIt And didChange Then LogChange("Changed Member material ", member.Id, "to " & matName)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only sections mapped in SelectedColumnTypes are handled, and any other name leaves the
    ''' column unchanged.
    ''' </summary>
    Private Sub SetOneColumnSection(ByVal col As FamilyInstance, ByVal ZENLELIXSectionName As String)
        If Not SelectedColumnTypes.ContainsKey(ZENLELIXSectionName) Then Return

        Dim currentFamilyPair = SelectedColumnTypes(ZENLELIXSectionName)
        Dim newFamilySymbol As FamilySymbol = Nothing

        Dim currentFamily As String = col.Symbol.Name

        If (ProjectColumnFamilyTypesByFamily.ContainsKey(currentFamilyPair)) AndAlso (ProjectColumnFamilyTypesByFamily(currentFamilyPair) IsNot Nothing) Then
            newFamilySymbol = ProjectColumnFamilyTypesByFamily(currentFamilyPair)
            ' The symbol is swapped only when the family or type name differs, ignoring case. A
            ' repeated run therefore neither reassigns nor logs.
            If String.Compare(col.Symbol.FamilyName, newFamilySymbol.FamilyName, True) <> 0 Or String.Compare(currentFamily, newFamilySymbol.Name, True) <> 0 Then
                col.Symbol = newFamilySymbol
                LogChange("Changed Column section", col.Id, "from " & currentFamily & " to " & ZENLELIXSectionName)
            End If
        Else
            ' When no project symbol is mapped for the pair, the family is loaded first and then
            ' searched for the requested type.
            If LoadFamilyNameForColumn(currentFamilyPair.fName, currentFamilyPair.tName) Then
                ' the family was loaded now look for the corect size
                newFamilySymbol = FindIfSectionExistsInProject(currentFamilyPair.fName, currentFamilyPair.tName, 3)
                If newFamilySymbol IsNot Nothing Then
                    col.Symbol = newFamilySymbol
                    LogChange("Changed Column section", col.Id, "from " & currentFamily & " to " & ZENLELIXSectionName)
                Else
                    AddWarning("'" & Trim(currentFamilyPair.tName) & "' unavailable in the Revit database.", col.Id.IntegerValue, "update column type")
                End If
            Else
                AddWarning("'" & Trim(currentFamilyPair.tName) & "' unavailable in the Revit database.", col.Id.IntegerValue, "update column type")
            End If
        End If
    End Sub

    Private Sub SetOneBeamSection(ByVal beam As FamilyInstance, ByVal ZENLELIXSectionName As String, ByVal isPrecastSlab As Boolean)
        Dim currentFamilyPair As PairStrings = New PairStrings("", "")
        ' The precast map is used only when the flag is set and the map exists. Otherwise the
        ' ordinary beam map is used, even for precast slabs.
        If isPrecastSlab And Not SelectedPrecastSlabBeamTypes Is Nothing Then
            If Not SelectedPrecastSlabBeamTypes.ContainsKey(ZENLELIXSectionName) Then Return
            currentFamilyPair = SelectedPrecastSlabBeamTypes(ZENLELIXSectionName)
        Else
            If Not SelectedBeamTypes.ContainsKey(ZENLELIXSectionName) Then Return
            currentFamilyPair = SelectedBeamTypes(ZENLELIXSectionName)
        End If

        Dim newFamilySymbol As FamilySymbol = Nothing

        Dim currentFamily As String = beam.Symbol.Name

        If (ProjectFramingFamilyTypesByFamily.ContainsKey(currentFamilyPair)) AndAlso (ProjectFramingFamilyTypesByFamily(currentFamilyPair) IsNot Nothing) Then
            newFamilySymbol = ProjectFramingFamilyTypesByFamily(currentFamilyPair)
            If String.Compare(beam.Symbol.FamilyName, newFamilySymbol.FamilyName, True) <> 0 Or String.Compare(currentFamily, newFamilySymbol.Name, True) <> 0 Then
                beam.Symbol = newFamilySymbol
                LogChange("Changed Beam section", beam.Id, "from " & currentFamily & " to " & ZENLELIXSectionName)
            End If
        Else
            If LoadFamilyNameForBeam(currentFamilyPair.fName, currentFamilyPair.tName) Then
                ' the family was loaded now look for the corect size
                newFamilySymbol = FindIfSectionExistsInProject(currentFamilyPair.fName, currentFamilyPair.tName, modVer3.eRevitFrameType.BEAM)
                If newFamilySymbol IsNot Nothing Then
                    beam.Symbol = newFamilySymbol
                    LogChange("Changed Beam section", beam.Id, "from " & currentFamily & " to " & ZENLELIXSectionName)
                Else
                    ' These warnings carry element id 0 rather than the beam's id.
                    AddWarning("'" & Trim(ZENLELIXSectionName) & "' unavailable in the Revit database", 0, "update beam type")
                End If
            Else
                AddWarning("'" & Trim(ZENLELIXSectionName) & "' unavailable in the Revit database", 0, "update beam type")
            End If
        End If
    End Sub

    Private Sub SetOneBraceSection(ByVal brace As FamilyInstance, ByVal ZENLELIXSectionName As String)
        If Not SelectedBraceTypes.ContainsKey(ZENLELIXSectionName) Then Return

        Dim currentFamilyPair = SelectedBraceTypes(ZENLELIXSectionName)
        Dim newFamilySymbol As FamilySymbol = Nothing

        Dim currentFamily As String = brace.Symbol.Name
        ' Braces share the framing symbol lookup and family loading used for beams.
        If (ProjectFramingFamilyTypesByFamily.ContainsKey(currentFamilyPair)) AndAlso (ProjectFramingFamilyTypesByFamily(currentFamilyPair) IsNot Nothing) Then
            newFamilySymbol = ProjectFramingFamilyTypesByFamily(currentFamilyPair)
            If String.Compare(brace.Symbol.FamilyName, newFamilySymbol.FamilyName, True) <> 0 Or String.Compare(brace.Symbol.Name, newFamilySymbol.Name, True) <> 0 Then
                brace.Symbol = newFamilySymbol
                LogChange("Changed Brace section", brace.Id, "from " & currentFamily & " to " & ZENLELIXSectionName)
            End If
        Else
            If LoadFamilyNameForBeam(currentFamilyPair.fName, currentFamilyPair.tName) Then
                ' the family was loaded now look for the corect size
                newFamilySymbol = FindIfSectionExistsInProject(currentFamilyPair.fName, currentFamilyPair.tName, 2)
                If newFamilySymbol IsNot Nothing Then
                    brace.Symbol = newFamilySymbol
                    LogChange("Changed Brace section", brace.Id, "from " & currentFamily & " to " & ZENLELIXSectionName)
                Else
                    AddWarning("'" & Trim(ZENLELIXSectionName) & "'  unavailable in the Revit database", 0, "update brace type")
                End If
            Else
                AddWarning("'" & Trim(ZENLELIXSectionName) & " unvailable in the Revit database.", 0, "update brace type")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Angles are in radians. A change within 1e-4 of 0 or ±2π is skipped as a full turn. Example:
    ''' angle 6.2832 with current 0 is skipped. The column turns about a vertical axis through
    ''' point.
    ''' </summary>
    Private Sub RotateVerticalColumn(ByRef column As FamilyInstance, ByVal point As XYZ, ByVal angle As Double, ByVal currentRotation As Double, ByVal logIt As Boolean)
        Dim deltaRotation As Double = angle - currentRotation
        Dim tolerance As Double = 0.0001
        If (Math.Abs(deltaRotation) <= tolerance Or Math.Abs(deltaRotation - 2 * Math.PI) <= tolerance Or Math.Abs(deltaRotation + 2 * Math.PI) <= tolerance) Then Return

        Dim axis As XYZ = New XYZ(0, 0, 1)
        Dim unboundLine As DB.Line = DB.Line.CreateUnbound(point, axis)

        Dim location As LocationPoint
        ' Only point-located columns can be rotated this way.
        If Not column Is Nothing AndAlso TypeOf (column.Location) Is LocationPoint Then
            location = CType(column.Location, LocationPoint)
        Else
            AddWarning("location point not found", column.Id.IntegerValue, "rotate column")
            Return
        End If

        ' Rotated
        If Not location.Rotate(unboundLine, deltaRotation) Then
            AddWarning("", column.Id.IntegerValue, "rotate column")
        Else
            If logIt Then
                ' The change is logged in degrees. Example: a delta of π/2 logs as 90.
                Dim d = deltaRotation * 180.0 / Math.PI
                If logIt Then LogChange("Rotated Column", column.Id, "by " & d.ToString())
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only structural framing is written. A zero value writes an empty string, so values from a
    ''' previous run are cleared.
    ''' </summary>
    Private Sub SetBeamCamberAndStuds(ByVal beam As FamilyInstance, ByVal csiline As rvtLines, ByVal logIt As Boolean)
        If beam.Category.Id.IntegerValue <> BuiltInCategory.OST_StructuralFraming Then Return
        Dim didCamber As Boolean
        Dim v As String = ""
        If csiline.CamberSize > 0.0 Then v = "C=" & ZenleLixXRevitStrings.ConvertToArchitectUnits(csiline.CamberSize)
        RevitDBUtils.SetStringParameter(beam, BuiltInParameter.STRUCTURAL_CAMBER, v, didCamber)
        If logIt And didCamber Then LogChange("Changed Beam camber", beam.Id, "to " & If(String.IsNullOrEmpty(v), """""", v))

        Dim didStuds As Boolean
        v = ""
        ' Example: 14 studs are written as "(14)".
        If csiline.NumberOfstuds > 0.0 Then v = "(" & csiline.NumberOfstuds.ToString & ")"
        RevitDBUtils.SetStringParameter(beam, BuiltInParameter.STRUCTURAL_NUMBER_OF_STUDS, v, didStuds)
        If logIt And didStuds Then LogChange("Changed Beam shear studs", beam.Id, "to " & If(String.IsNullOrEmpty(v), """""", v))

        Dim didChangeI As Boolean, didChangeJ As Boolean

        ' Reactions are written with one decimal. Example: 12.345 becomes "12.3".
        v = If(csiline.MaximumShearI = 0.0, "", csiline.MaximumShearI.ToString("F1"))
        RevitDBUtils.AssignStringSharedParameter(beam, "Start Max. Shear Reaction", v, didChangeI)

        v = If(csiline.MaximumShearJ = 0.0, "", csiline.MaximumShearJ.ToString("F1"))
        RevitDBUtils.AssignStringSharedParameter(beam, "End Max. Shear Reaction", v, didChangeJ)

        If logIt And (didChangeI Or didChangeJ) Then LogChange("Changed Beam end reactions", beam.Id, "")
    End Sub

    ''' <summary>
    ''' Removes duplicate ids and ids with no element. The result is in ascending integer order, not
    ''' input order. Elements are unpinned by default. An id whose lookup or unpin throws is dropped
    ''' without a message, and a Nothing input gives an empty list.
    ''' </summary>
    Private Function MakeListOfElementIds(idNos As IEnumerable(Of ElementId), Optional unpin As Boolean = True) As List(Of ElementId)
        Dim idList As New List(Of ElementId)()
        If idNos Is Nothing Then Return idList
        Dim uniqueIds As New SortedSet(Of Integer)()

        For Each id In idNos
            Try
                If uniqueIds.Contains(id.IntegerValue) Then Continue For
                Dim elem = pApplication.ActiveUIDocument.Document.GetElement(id)
                If elem Is Nothing Then Continue For
                If unpin AndAlso elem.Pinned Then elem.Pinned = False
                uniqueIds.Add(id.IntegerValue)
            Catch ex As Exception
            End Try
        Next
        For Each idNum In uniqueIds
            idList.Add(New ElementId(idNum))
        Next

        Return idList
    End Function
End Module
