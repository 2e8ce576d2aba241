' Converts Revit area reinforcement, in-place family models and framing members into records in
' the module's shared arrays (RevitProjectFloorRebarInfo, RevitProjectWallRebarInfo,
' RevitProjectLines), then reports progress on sForm.lstActivity. Each export function checks its
' element and raises a global 1-based counter. It fills the record at that counter and afterwards
' rewrites a fixed progress line. A frame or in-place model becomes one RevitProjectLines record
' per segment between consecutive analytical points. The first segment receives the section data
' and later segments copy it. Releases and rigid links are attached to the first and last segment
' records, and exceptions inside each Try go to AddWarning with the element id.
Option Strict Off
Option Explicit On

Imports REX.ContentGenerator
Imports REX.ContentGenerator.Converters
Imports REX.ContentGenerator.Families
Imports REX.ContentGenerator.Shapes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Partial Module modExport

    ''' <summary>
    ''' Export floor reinforcement.
    ''' </summary>
    ''' <param name="areaRein">The interesting area reinforcement element.</param>
    ''' <returns>Return true if finished successfully, otherwise, return false.</returns>
    Private Function ExportOneFloorReinforcement(ByVal areaRein As AreaReinforcement) As Boolean

        ' Filled ByRef by GetRebarBarDiameterAndName; starting empty means a missing parameter
        ' leaves an empty bar type name in the record.
        Dim sBarType_TL1 As String = ""
        Dim sBarType_TL2 As String = ""
        Dim sBarType_BL1 As String = ""
        Dim sBarType_BL2 As String = ""

        ' Rejections before the counter increment leave every counter untouched, so only
        ' floor-hosted reinforcement is counted.
        If areaRein Is Nothing Then
            Return False
        End If

        Try

            ' Every element lookup in this module goes through the active UI document, so the
            ' reinforcement and its host must belong to that document.
            Dim hostId As ElementId = areaRein.GetHostId

            Dim hostElement As Element = pApplication.ActiveUIDocument.Document.GetElement(hostId)

            If hostElement Is Nothing Then
                Return False
            End If

            ' Reinforcement hosted by walls or anything else returns False here without consuming
            ' a floor slot.
            If TypeOf hostElement IsNot Floor Then
                Return False
            End If

            Dim hostFloor = TryCast(hostElement, Floor)

            If hostFloor Is Nothing Then
                Return False
            End If


            ' The counter is 1-based: the first accepted reinforcement uses slot 1. It is raised
            ' inside the Try, so an exception further down leaves it advanced even though False is
            ' returned.
            NumberRevitProjectFloorReinforcements = NumberRevitProjectFloorReinforcements + 1


            ' This slot, chosen by the reinforcement counter, is reset and stamped with the
            ' floor's UniqueId before any parameter is read.
            With RevitProjectFloorRebarInfo(NumberRevitProjectFloorReinforcements)

                .Initialize()
                .GUIDS.RevitGUID = hostFloor.UniqueId

                ' Each getter below reads one parameter selected by a BuiltInParameter cast from
                ' an integer. An absent parameter gives 0, False or an empty name rather than an
                ' exception.
                Dim D_TL1 As Double = GetRebarBarDiameterAndName(areaRein, CType(-1018105, BuiltInParameter), sBarType_TL1)
                Dim D_TL2 As Double = GetRebarBarDiameterAndName(areaRein, CType(-1018106, BuiltInParameter), sBarType_TL2)

                Dim D_BL1 As Double = GetRebarBarDiameterAndName(areaRein, CType(-1018107, BuiltInParameter), sBarType_BL1)
                Dim D_BL2 As Double = GetRebarBarDiameterAndName(areaRein, CType(-1018108, BuiltInParameter), sBarType_BL2)

                Dim N_TL1 As Integer = GetNumberRebars(areaRein, CType(-1018117, BuiltInParameter))
                Dim N_TL2 As Integer = GetNumberRebars(areaRein, CType(-1018118, BuiltInParameter))

                Dim N_BL1 As Integer = GetNumberRebars(areaRein, CType(-1018119, BuiltInParameter))
                Dim N_BL2 As Integer = GetNumberRebars(areaRein, CType(-1018120, BuiltInParameter))

                Dim SP_TL1 As Double = GetRebarSpacing(areaRein, CType(-1018121, BuiltInParameter))
                Dim SP_TL2 As Double = GetRebarSpacing(areaRein, CType(-1018122, BuiltInParameter))

                Dim PRE_TL1 As Boolean = IsRebarActive(areaRein, CType(-1018100, BuiltInParameter))
                Dim PRE_TL2 As Boolean = IsRebarActive(areaRein, CType(-1018102, BuiltInParameter))

                Dim PRE_BL1 As Boolean = IsRebarActive(areaRein, CType(-1018103, BuiltInParameter))

                Dim SP_BL1 As Double = GetRebarSpacing(areaRein, CType(-1018123, BuiltInParameter))

                Dim PRE_BL2 As Boolean = IsRebarActive(areaRein, CType(-1018104, BuiltInParameter))

                Dim SP_BL2 As Double = GetRebarSpacing(areaRein, CType(-1018124, BuiltInParameter))

                ' A result of 0 means no record exists yet for this floor, so a new one is taken
                ' by advancing NumberRevitProjectFloorInfos. Otherwise the found record is
                ' overwritten, so a floor with several area reinforcements ends up holding the
                ' values of the last one processed.
                Dim nowIndex As Integer = FindIfPreviouslyReinforcementAddedFloorElement(hostElement.UniqueId)

                If nowIndex = 0 Then
                    NumberRevitProjectFloorInfos = NumberRevitProjectFloorInfos + 1
                    nowIndex = NumberRevitProjectFloorInfos
                End If

                ' This record is addressed by the floor-info index, which is counted separately
                ' from the reinforcement counter used for the outer With.
                With RevitProjectFloorRebarInfo(nowIndex)

                    .GUIDS.RevitGUID = hostElement.UniqueId

                    ' The values read above go into the four layer/direction groups: TL1 and TL2
                    ' feed TopLayerDir1 and TopLayerDir2, and BL1 and BL2 feed BotLayerDir1 and
                    ' BotLayerDir2.
                    .TopLayerDir1.BarTypeFamilyName = sBarType_TL1
                    .TopLayerDir1.IsExist = PRE_TL1
                    .TopLayerDir1.Spacing = SP_TL1
                    .TopLayerDir1.NumberOfBars = N_TL1
                    ' Cover is always written as 0 here; no cover parameter is read from the
                    ' reinforcement.
                    .TopLayerDir1.Cover = 0

                    .TopLayerDir2.BarTypeFamilyName = sBarType_TL2
                    .TopLayerDir2.IsExist = PRE_TL2
                    .TopLayerDir2.Spacing = SP_TL2
                    .TopLayerDir2.NumberOfBars = N_TL2
                    .TopLayerDir2.Cover = 0

                    .BotLayerDir1.BarTypeFamilyName = sBarType_BL1
                    .BotLayerDir1.IsExist = PRE_BL1
                    .BotLayerDir1.Spacing = SP_BL1
                    .BotLayerDir1.NumberOfBars = N_BL1
                    .BotLayerDir1.Cover = 0

                    .BotLayerDir2.BarTypeFamilyName = sBarType_BL2
                    .BotLayerDir2.IsExist = PRE_BL2
                    .BotLayerDir2.Spacing = SP_BL2
                    .BotLayerDir2.NumberOfBars = N_BL2
                    .BotLayerDir2.Cover = 0

                End With

            End With

        Catch ex As Exception

            ' The error is logged against the reinforcement's element id, and the early return
            ' skips the progress line below.
            AddWarning(ex.Message, areaRein.Id.IntegerValue, "export floor reinforcement")
            Return False

        End Try


        ' Progress row 14 is only rewritten while the count stays within
        ' MaxRevitFloorReinforcements. Past that limit the row keeps its last text, but the
        ' function still returns True.
        If NumberRevitProjectFloorReinforcements <= MaxRevitFloorReinforcements Then

            sForm.lstActivity.Items(14) = "  Total Floor Reinforcements Processed...(" & Trim(Str(NumberRevitProjectFloorReinforcements)) & "/" & Trim(Str(MaxRevitFloorReinforcements)) & ")"
            sForm.lstActivity.Refresh()

        End If


        Return True

    End Function


    ''' <summary>
    ''' Reads an element-id parameter, resolves it to a RebarBarType, returns that type's
    ''' BarDiameter and passes its Name back through BarName. A missing parameter gives 0 and an
    ''' empty name.
    ''' </summary>
    Private Function GetRebarBarDiameterAndName(ByVal areaRein As AreaReinforcement, ByVal whichBars As BuiltInParameter, ByRef BarName As String) As Double

        Dim reinParameter As Parameter

        reinParameter = areaRein.Parameter(whichBars)

        If reinParameter Is Nothing Then
            BarName = ""
            Return 0
        End If

        Dim elemBarType As RebarBarType = TryCast(pApplication.ActiveUIDocument.Document.GetElement(reinParameter.AsElementId), RebarBarType)

        BarName = elemBarType.Name
        Return elemBarType.BarDiameter

    End Function


    ''' <summary>
    ''' Returns the parameter's integer value as stored, or 0 when the element has no such
    ''' parameter.
    ''' </summary>
    Private Function GetNumberRebars(ByVal areaRein As AreaReinforcement, ByVal whichBars As BuiltInParameter) As Integer
        Dim reinParameter As Parameter = areaRein.Parameter(whichBars)


        If reinParameter Is Nothing Then
            Return 0
        End If

        Return reinParameter.AsInteger


    End Function


    ''' <summary>
    ''' Returns the raw AsDouble value in Revit's internal units with no conversion, or 0 when the
    ''' parameter is absent.
    ''' </summary>
    Private Function GetRebarSpacing(ByVal areaRein As AreaReinforcement, ByVal whichBars As BuiltInParameter) As Double
        Dim reinParameter As Parameter = areaRein.Parameter(whichBars)


        If reinParameter Is Nothing Then
            Return 0
        End If

        Return reinParameter.AsDouble

    End Function

    ''' <summary>
    ''' Any nonzero integer counts as active: for example 1 gives True, while 0 or a missing
    ''' parameter gives False.
    ''' </summary>
    Private Function IsRebarActive(ByVal areaRein As AreaReinforcement, ByVal whichBars As BuiltInParameter) As Boolean
        Dim reinParameter As Parameter = areaRein.Parameter(whichBars)

        If reinParameter Is Nothing Then
            Return False
        End If

        Dim activeValue As Long

        activeValue = reinParameter.AsInteger()

        If activeValue = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Follows the same validate, count, initialize and report pattern as the floor export, but for
    ''' wall-hosted area reinforcement.
    ''' </summary>
    Private Function ExportOneWallReinforcement(ByVal areaRein As AreaReinforcement) As Boolean

        If areaRein Is Nothing Then Return False

        Try

            Dim hostId As ElementId = areaRein.GetHostId
            Dim nowDoc = pApplication.ActiveUIDocument.Document
            Dim hostElement As Element = nowDoc.GetElement(hostId)
            If hostElement Is Nothing Then Return False
            If TypeOf hostElement IsNot Wall Then Return False

            Dim hostWall = TryCast(hostElement, Wall)
            If hostWall Is Nothing Then Return False
            NumberRevitProjectWallReinforcements = NumberRevitProjectWallReinforcements + 1

            ' Only the reset and the wall's UniqueId are written to this slot. No layer values are
            ' stored in it.
            With RevitProjectWallRebarInfo(NumberRevitProjectWallReinforcements)

                .Initialize()

                .GUIDS.RevitGUID = hostWall.UniqueId

                Dim hrein = areaRein.Parameter(CType(-1018206, BuiltInParameter))


                If hrein IsNot Nothing Then
                    If hrein.HasValue Then
                        hostElement = nowDoc.GetElement(hostId)

                    End If
                End If
            End With
        Catch ex As Exception
            AddWarning(ex.Message, areaRein.Id.IntegerValue, "export wall reinforcement")
            Return False
        End Try


        ' Wall progress uses row 15 of the activity list, under the same limit rule as the floor
        ' row.
        If NumberRevitProjectWallReinforcements <= MaxRevitWallReinforcements Then
            sForm.lstActivity.Items(15) = "  Total Wall Reinforcements Processed...(" & Trim(Str(NumberRevitProjectWallReinforcements)) & "/" & Trim(Str(MaxRevitWallReinforcements)) & ")"
            sForm.lstActivity.Refresh()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Tessellates each active analytical curve of an in-place family into points and creates one
    ''' RevitProjectLines record per pair of consecutive points. nFirst and nLast bracket the
    ''' records made for this instance so the material number can be applied to all of them at the
    ''' end.
    ''' </summary>
    Private Function ExportOneInPlaceFamilyModel(ByVal familyInstance As FamilyInstance) As Boolean
        modXMLWriter.XMLMainElementAdd("InPlaceFamily", "7", 0, Nothing, Nothing)

        '//-- validate parameter
        If familyInstance Is Nothing Then Return False

        ' Without an enabled analytical model, no records are created and False is returned.
        Dim analyticalModel As AnalyticalModel = familyInstance.GetAnalyticalModel

        If analyticalModel Is Nothing OrElse analyticalModel.IsEnabled = False Then
            Return False
        End If

        ' nFirst starts at 0 and is set only once, on the instance's very first segment. nLast is
        ' reassigned at the last segment of each curve, so with several curves it ends on the
        ' final curve's last record.
        Dim nF1 As Integer, nF2 As Integer, iSect As Integer, nLast As Integer
        Dim nFirst As Integer

        Dim sap2000Guid As String = "", SAFEGUID As String = ""

        ' Tessellating a straight line yields 2 points and therefore one segment, while an arc
        ' yields several points and becomes a chain of chord segments.
        For Each nowCurve As Curve In analyticalModel.GetCurves(AnalyticalCurveType.ActiveCurves)

            Dim coords As IList(Of XYZ) = nowCurve.Tessellate

            ' Segment nF1 joins points nF1-1 and nF1. If a curve tessellates to fewer than 2
            ' points, the loop body does not run for it.
            For nF1 = 1 To coords.Count - 1

                '//-- Increase line counter
                NumberRevitProjectLines = NumberRevitProjectLines + 1

                If nFirst = 0 Then nFirst = NumberRevitProjectLines
                If nF1 = coords.Count - 1 Then nLast = NumberRevitProjectLines

                Try

                    '//Modification to write points for New beam families 2018-01-10

                    modXMLWriter.XMLMainElementAdd("InPlaceFamily", "7", 0, Nothing, Nothing)

                    With RevitProjectLines(NumberRevitProjectLines)
                        .GUIDS.RevitGUID = familyInstance.UniqueId
                        .ID = familyInstance.Id.IntegerValue
                        ' The returned value is the ETABS GUID, and sap2000Guid and SAFEGUID are
                        ' read back into the record right after the call.
                        .GUIDS.ETABSGUID = RetrieveFrameMemberETABSGuids(familyInstance, sap2000Guid, SAFEGUID)
                        .GUIDS.SAP2000GUID = sap2000Guid
                        .GUIDS.SAFEGUID = SAFEGUID
                        .Name = familyInstance.Name


                        .x1 = coords(nF1 - 1).X
                        .y1 = coords(nF1 - 1).Y
                        .z1 = coords(nF1 - 1).Z
                        .x2 = coords(nF1).X
                        .Y2 = coords(nF1).Y
                        .z2 = coords(nF1).Z

                        ' This replaces the instance name assigned a few lines above, so the
                        ' record ends up carrying the family type name. That name is later matched
                        ' against each type to choose the current Section.
                        .Name = familyInstance.Symbol.Name

                        ' Only point-based placements get an orientation, and it is stored with
                        ' its sign flipped. Curve-based locations leave the field untouched.
                        If TypeOf familyInstance.Location Is LocationPoint Then
                            Dim fiPoint = TryCast(familyInstance.Location, LocationPoint)
                            .OrientationAngle = -fiPoint.Rotation
                        End If

                        ' The IR array is sized to seven entries, indices 0 through 6.
                        ReDim .IR(6)
                    End With

                Catch ex As Exception
                    ' A failure here is logged but does not stop the loop, so the section handling
                    ' below still runs for this record.
                    AddWarning(ex.Message, familyInstance.Id.IntegerValue, "export in place family model")
                End Try

                ' The auto-section count is reset before the type loop, because that loop builds
                ' iSect upward from this value.
                RevitProjectLines(NumberRevitProjectLines).NumberAutoSections = 0

                Dim thisDocument = pApplication.ActiveUIDocument.Document

                ' Family types are queried only for the first segment; later segments copy from
                ' record nFirst.
                If nF1 = 1 Then

                    ' secNames is non-Nothing only when the upper-cased, normalized family name is
                    ' recognised. In that case each type's section parameters are also exported.
                    Dim secNames As List(Of String) = IsKnownRevitSectionFamily(RevitDBUtils.ImperialFamilyOrParameterName(UCASEX(familyInstance.Symbol.FamilyName)))

                    '//-- GET ALL TYPES OF ASSOCIATED FAMILY.
                    Dim extFamilySymbolIds = familyInstance.Symbol.Family.GetFamilySymbolIds

                    ' Each type of the family becomes one auto section at 1-based positions, with
                    ' the arrays grown by ReDim Preserve. For example, three types give
                    ' NumberAutoSections = 3 with entries 1 to 3, and index 0 is not filled here.
                    For Each nowElemId As ElementId In extFamilySymbolIds

                        Dim familySymbol = TryCast(thisDocument.GetElement(nowElemId), FamilySymbol)

                        If familySymbol IsNot Nothing Then
                            iSect = RevitProjectLines(NumberRevitProjectLines).NumberAutoSections

                            iSect = iSect + 1

                            RevitProjectLines(NumberRevitProjectLines).NumberAutoSections = iSect
                            ReDim Preserve RevitProjectLines(NumberRevitProjectLines).AutoSectionNames(iSect)
                            RevitProjectLines(NumberRevitProjectLines).AutoSectionNames(iSect) = Trim(familySymbol.Name)
                            ReDim Preserve RevitProjectLines(NumberRevitProjectLines).AutoSections(iSect)
                            RevitProjectLines(NumberRevitProjectLines).AutoSections(iSect).ID = familySymbol.Id.IntegerValue
                            If secNames IsNot Nothing Then ExportOneSectionParameters(RevitProjectLines(NumberRevitProjectLines).AutoSections(iSect), secNames, familySymbol)
                            ' The type whose name equals the record's Name becomes the record's
                            ' current Section. If no type name matches, Section is left as it was.
                            If familySymbol.Name = RevitProjectLines(NumberRevitProjectLines).Name Then
                                RevitProjectLines(NumberRevitProjectLines).Section = RevitProjectLines(NumberRevitProjectLines).AutoSections(iSect)
                            End If
                        End If
                    Next
                Else
                    ' The condition nF1 = 1 holds on the first segment of every curve, so each
                    ' curve's first segment re-queries the types. All other segments copy from
                    ' record nFirst, the first segment of the whole instance.
                    iSect = RevitProjectLines(nFirst).NumberAutoSections
                    RevitProjectLines(NumberRevitProjectLines).NumberAutoSections = iSect

                    ReDim Preserve RevitProjectLines(NumberRevitProjectLines).AutoSectionNames(iSect)
                    ReDim Preserve RevitProjectLines(NumberRevitProjectLines).AutoSections(iSect)

                    For nF2 = 1 To iSect
                        RevitProjectLines(NumberRevitProjectLines).AutoSectionNames(nF2) = RevitProjectLines(nFirst).AutoSectionNames(nF2)
                        RevitProjectLines(NumberRevitProjectLines).AutoSections(nF2) = RevitProjectLines(nFirst).AutoSections(nF2)
                    Next
                    RevitProjectLines(NumberRevitProjectLines).Section = RevitProjectLines(nFirst).Section
                End If

            Next   'nF1
        Next   'nowCurve

        Dim matAppearance As StructuralAssetClass = StructuralAssetClass.Undefined

        ' A single material number is resolved once per instance and then written into the Section
        ' of every record from nFirst to nLast.
        Dim matNo As Integer = ExportOneMaterialFromFamilyInstanceAndModel(familyInstance, analyticalModel, matAppearance)

        For nF1 = nFirst To nLast
            RevitProjectLines(nF1).Section.MatNo = matNo
            Dim rvtMnt As Integer = RevitProjectMaterials(matNo).MaterialType
        Next

        '//-- Line emphasis.
        If NumberRevitProjectLines = 1 Or NumberRevitProjectLines Mod 5 = 0 Or NumberRevitProjectLines = MaxRevitLines Then
            ' To limit UI refreshes, the frame row is redrawn only for the first record, every
            ' fifth record and the record equal to MaxRevitLines. For example, counts 1, 5, 10 and
            ' so on trigger a refresh.
            sForm.lstActivity.Items(4) = "  Total Frames Processed...(" & Trim(Str(NumberRevitProjectLines)) & "/" & Trim(Str(MaxRevitLines)) & ")"
            sForm.lstActivity.Refresh()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Exports a structural framing member as one RevitProjectLines record per segment of its
    ''' analytical points. Section data, optional cardinal-point parameters, releases and rigid
    ''' links are filled in, and the loop records the first and last segment indices in nF2 and nF3.
    ''' </summary>
    Private Function ExportOneFrameModel(ByVal familyInstance As FamilyInstance) As Boolean
        Dim nF2 As Integer, nF3 As Integer

        '//-- validate parameter
        If familyInstance Is Nothing Then Return False

        Dim analyticalModel As AnalyticalModel = familyInstance.GetAnalyticalModel

        If analyticalModel Is Nothing OrElse Not analyticalModel.IsEnabled Then
            Return False
        End If
        ' The XML element is added only after the analytical model has been checked.
        modXMLWriter.XMLMainElementAdd("Frame", "5", 0, Nothing, Nothing)
        Try
            '//-- get the revit family instance points
            Dim arcNo As Integer = 0
            ' arcNo is returned ByRef alongside the points and is later stored, scaled, in IR(0)
            ' of every segment.
            Dim almPoints = GetFamilyInstancePoints(analyticalModel, arcNo)

            ' Without points, no record is created and no counter is advanced.
            If almPoints Is Nothing Then
                AddWarning("analytical model points cannot be retrieved", familyInstance.Id.IntegerValue, "export frame element")
                Return False
            End If

            Dim sap2000Guid As String = ""
            Dim SAFEGUID As String = ""
            ' The GUIDs, rotation, material and structural type are computed once per instance and
            ' shared by every segment record.
            Dim etabsGuid As String = RetrieveFrameMemberETABSGuids(familyInstance, sap2000Guid, SAFEGUID)
            Dim memberOrientationAngle As Double = GetFramingMemberRotation(familyInstance)
            Dim appearance As StructuralAssetClass = StructuralAssetClass.Generic
            Dim matNo As Integer = ExportOneMaterialFromFamilyInstanceAndModel(familyInstance, analyticalModel, appearance) 'GET SOLID AND MATERIAL NUMBER 

            Dim stuType As StructuralType = familyInstance.StructuralType '//getStructuralType


            For nF1 As Integer = 1 To almPoints.Count - 1
                NumberRevitProjectLines = NumberRevitProjectLines + 1

                ' nF2 is the first record and nF3 the last one for this member; a single-segment
                ' member has nF2 = nF3.
                If nF1 = 1 Then nF2 = NumberRevitProjectLines
                If nF1 = almPoints.Count - 1 Then nF3 = NumberRevitProjectLines

                ' The last two arguments tell SetRvtLineEndPoints whether this segment is the
                ' first and/or the last of the member.
                SetRvtLineEndPoints(RevitProjectLines(NumberRevitProjectLines), almPoints(nF1 - 1), almPoints(nF1), nF1 = 1, nF1 = almPoints.Count - 1)

                With RevitProjectLines(NumberRevitProjectLines)
                    .GUIDS.RevitGUID = familyInstance.UniqueId
                    .ID = familyInstance.Id.IntegerValue
                    .Name = familyInstance.Symbol.Name
                    ' Columns, beams and braces map to their ColumnLineType; any other structural
                    ' type stores 0.
                    .LineType = If(stuType = StructuralType.Column, ColumnLineType.Column, If(stuType = StructuralType.Beam, ColumnLineType.Beam, If(stuType = StructuralType.Brace, ColumnLineType.Brace, 0)))
                    .GUIDS.ETABSGUID = etabsGuid
                    .GUIDS.SAP2000GUID = sap2000Guid
                    .GUIDS.SAFEGUID = SAFEGUID
                    .OrientationAngle = memberOrientationAngle
                    ReDim .IR(6)
                    ' arcNo is filled by GetFamilyInstancePoints and scaled by 100, e.g. 1 gives
                    ' 100.
                    .IR(0) = 100 * arcNo


                    Dim familyName = RevitDBUtils.ImperialFamilyOrParameterName(UCASEX(familyInstance.Symbol.FamilyName))
                    ' Metal members skip the family-name recognition. Both metal and recognised
                    ' families take the known-family path, where the first segment exports the
                    ' types and later segments duplicate them from record nF2.
                    Dim portionOfKnownFamily As List(Of String) = If(appearance = StructuralAssetClass.Metal, Nothing, IsKnownRevitSectionFamily(familyName))
                    Dim dValue As Double, dOffsetLeft As Double, dOffsetRight As Double, dOffsetYRight As Double
                    Dim LValue As Integer

                    If appearance = StructuralAssetClass.Metal Or portionOfKnownFamily IsNot Nothing Then

                        If nF1 = 1 Then

                            '//-- KNOWN FAMILY TYPE TO EXPORT AS SECTION PARAMETER AND AUTO SECTIONS.

                            ExportKnownFamilyTypesAsSectionAndAutoSections(familyInstance.Symbol, RevitProjectLines(NumberRevitProjectLines))
                        Else
                            DuplicateSectionAndAutoSections(RevitProjectLines(nF2), RevitProjectLines(NumberRevitProjectLines))
                        End If

                    Else

                        ' For other families the REX converter supplies the section parameters.
                        ' When the section type is missing or not exportable, the fallback below
                        ' stores a placeholder with zero auto sections, built only from the family
                        ' and type names.
                        Dim frameSection = TryCast(rexConverter.GetFamily(familyInstance, ECategoryType.Framing), REXFamilyType_ParamSection)
                        Dim secParam = If(frameSection IsNot Nothing, frameSection.Parameters, Nothing)

                        If IsExportableREXSectionShape(If(secParam IsNot Nothing, secParam.SectionType, ESectionType.Undefined)) Then

                            ExportFamilySectionParametersWithRexConverter(secParam, familyInstance.Symbol.FamilyName, familyInstance.Symbol.Name, stuType, RevitProjectLines(NumberRevitProjectLines))

                        Else

                            '//-- NO KNOWN SECTION TYPE OR NOT DEFINED WITHIN REVIT API


                            With RevitProjectLines(NumberRevitProjectLines)
                                ReDim .AutoSectionNames(0)
                                ReDim .AutoSections(0)
                                .NumberAutoSections = 0
                                .AutoSectionNames(0) = RevitDBUtils.ImperialFamilyOrParameterName(familyInstance.Symbol.FamilyName)
                                .Section.Name = familyInstance.Symbol.Name

                                .Section.Type = RevitDBUtils.ImperialFamilyOrParameterName(familyInstance.Symbol.FamilyName)
                                .Section.NumberParameters = 0
                                ReDim .Section.Parameters(0)
                                .Section.Parameters(0).Name = familyInstance.Symbol.FamilyName

                            End With

                        End If

                    End If

                    '//-- OPTIONAL PARAMETERS EXPORT:
                    RevitProjectLines(NumberRevitProjectLines).Section.MatNo = matNo
                    ' The offsets are reset before each call because GetFrameCardinalPoint fills
                    ' them ByRef.
                    dValue = 0 : dOffsetLeft = 0 : dOffsetRight = 0 : dOffsetYRight = 0
                    LValue = GetFrameCardinalPoint(familyInstance, dValue, dOffsetLeft, dOffsetRight, dOffsetYRight)

                    ' This guarantees that AutoSections(0) exists even if no section path
                    ' allocated the array.
                    If RevitProjectLines(NumberRevitProjectLines).AutoSections Is Nothing Then ReDim RevitProjectLines(NumberRevitProjectLines).AutoSections(0)

                    With RevitProjectLines(NumberRevitProjectLines).AutoSections(0)
                        .NumberParameters = 5
                        ReDim .Parameters(5)
                        .Parameters(1).Name = "Cardinal Point"
                        .Parameters(1).LValue = LValue
                        .Parameters(2).Name = "Offset I"
                        .Parameters(2).DValue = dValue
                        .Parameters(3).Name = "Offset J"
                        .Parameters(3).DValue = dOffsetRight
                        .Parameters(4).Name = "OffsetY I"
                        .Parameters(4).DValue = dOffsetLeft
                        .Parameters(5).Name = "OffsetY J"
                        .Parameters(5).DValue = dOffsetYRight
                    End With

                End With

            Next   '//-- F1

            ' Camber and stud count are read only for single-segment members. Val takes the
            ' leading numeric part of the text, so empty or non-numeric text gives 0.
            If nF2 = nF3 Then
                Dim OptParam As Parameter = familyInstance.Parameter(CType(-1001530, BuiltInParameter))
                If OptParam IsNot Nothing Then RevitProjectLines(nF2).CamberSize = Val(OptParam.AsString)
                OptParam = familyInstance.Parameter(CType(-1001529, BuiltInParameter))
                If OptParam IsNot Nothing Then RevitProjectLines(nF2).NumberOfstuds = Val(OptParam.AsString)

            End If

            '//-- RELEASES.
            If stuType = StructuralType.Column Then
                ' For columns, the bottom releases go on the first record and the top releases on
                ' the last. Beams and braces use start and end releases in the same way.
                GetColumnBottomReleases(analyticalModel, RevitProjectLines(nF2).IR)
                GetColumnTopReleases(analyticalModel, RevitProjectLines(nF3).IR)
            ElseIf stuType = StructuralType.Beam Or stuType = StructuralType.Brace Then
                GetStartFrameReleases(analyticalModel, RevitProjectLines(nF2).IR)
                GetEndFrameReleases(analyticalModel, RevitProjectLines(nF3).IR)
            End If

            '//-- Start and end rigid links.
            Dim startLinkIs As Boolean = False
            ' A head or tail link is exported only when exactly one such curve exists.
            Dim linkCurves As IList(Of Curve) = analyticalModel.GetCurves(AnalyticalCurveType.RigidLinkHead)

            If linkCurves IsNot Nothing Then
                If linkCurves.Count = 1 Then
                    startLinkIs = ExportStartRigidLink(RevitProjectLines(nF2), linkCurves(0))
                End If
            End If

            Dim endLinkIs As Boolean = False
            linkCurves = Nothing
            linkCurves = analyticalModel.GetCurves(AnalyticalCurveType.RigidLinkTail)

            If linkCurves IsNot Nothing Then
                If linkCurves.Count = 1 Then
                    endLinkIs = ExportEndRigidLink(RevitProjectLines(nF3), linkCurves(0))
                End If
            End If

            linkCurves = Nothing
            ' With exactly two self rigid links, the one whose midpoint is nearer NodePoint1 of
            ' the first record becomes the start link, and the one nearer NodePoint2 of the last
            ' record becomes the end link. This applies only where no head or tail link was
            ' already exported. For example, midpoint distances of 0.5 and 10 pick curve 0; a tie
            ' picks curve 1.
            linkCurves = analyticalModel.GetCurves(AnalyticalCurveType.SelfRigidLink)

            If linkCurves.Count = 2 AndAlso linkCurves(0) IsNot Nothing AndAlso linkCurves(1) IsNot Nothing Then

                Dim nowCurve1 = linkCurves(0)
                Dim nowCurve2 = linkCurves(1)

                Dim nowcPoint1 = ZenleLixXRevitGeom.MidPointXYZ(nowCurve1.GetEndPoint(0), nowCurve1.GetEndPoint(1))
                Dim nowcPoint2 = ZenleLixXRevitGeom.MidPointXYZ(nowCurve2.GetEndPoint(0), nowCurve2.GetEndPoint(1))

                If Not startLinkIs Then

                    Dim dist1 As Double = nowcPoint1.DistanceTo(RevitProjectLines(nF2).NodePoint1)
                    Dim dist2 As Double = nowcPoint2.DistanceTo(RevitProjectLines(nF2).NodePoint1)

                    startLinkIs = ExportStartRigidLink(RevitProjectLines(nF2), If((dist1 < dist2), linkCurves(0), linkCurves(1)))

                End If

                If Not endLinkIs Then

                    Dim dist1 As Double = nowcPoint1.DistanceTo(RevitProjectLines(nF3).NodePoint2)
                    Dim dist2 As Double = nowcPoint2.DistanceTo(RevitProjectLines(nF3).NodePoint2)

                    endLinkIs = ExportEndRigidLink(RevitProjectLines(nF3), If((dist1 < dist2), linkCurves(0), linkCurves(1)))

                End If

            End If


        Catch ex As Exception
            ' Records already created for this member stay counted even though False is returned.
            AddWarning(ex.Message, familyInstance.Id.IntegerValue, "export framing member")
            Return False
        End Try

        '//-- Line emphasis.
        If NumberRevitProjectLines = 1 Or NumberRevitProjectLines Mod 5 = 0 Or NumberRevitProjectLines = MaxRevitLines Then
            ' Uses the same refresh rule and frame row as the in-place family export.
            sForm.lstActivity.Items(4) = "  Total Frames Processed...(" & Trim(Str(NumberRevitProjectLines)) & "/" & Trim(Str(MaxRevitLines)) & ")"
            sForm.lstActivity.Refresh()
        End If

        Return True
    End Function
End Module
