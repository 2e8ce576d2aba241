' Converts Revit openings, shaft heights, deck-layer profile values and frame rebar into records
' in module-level arrays. These arrays are 1-based and grow through counters that the functions
' advance themselves. ExportOneOpening fills one floor record per accepted opening. It reads shaft
' elevations through ExportOneShaftParameters and turns the boundary into points and areas with
' SetFloorAreaFromBoundaryRect or SetFloorOpenArea. ExportOneFrameReinforcement reads the host's
' analytical line and the bar's centreline curves, then appends a longitudinal or transverse
' region to the host's rebar info slot, which the FindIfPreviously... lookups locate by UniqueId.
' Failures become AddWarning calls and a False return, and progress text goes into fixed rows of
' sForm.lstActivity.
Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB.Analysis
Imports Autodesk.REX.Framework
Imports System.Math
Imports REX.ContentGenerator

Partial Module modExport

#Region "Floor Export Functions"
    ''' <summary>
    ''' Fills the floor's point arrays and area list from a boundary point list, using 1-based
    ''' indexes and leaving slot 0 unused. A two-item list is read as two opposite corners of a box.
    ''' Any other count is walked as a point sequence that can split into several closed loops.
    ''' aFloor is ByRef, so the caller's array element is changed in place.
    ''' </summary>
    Private Sub SetFloorAreaFromBoundaryRect(ByRef aFloor As rvtFloors, _
                                             ByVal br As IList(Of XYZ))
        Dim StartZ, EndZ As Double
        Dim i, j, k, ptNo, n As Integer
        Dim PosNow As XYZ
        Dim PosLast As XYZ
        Dim XVec, YVec, ZVec, VecNow As XYZ
        Dim X1, Y1, Z1, X2, Y2, Z2 As Double
        Dim PosX1, PosY1, PosZ1, PosX2, PosY2, PosZ2 As Double
        Dim Pt1, Pt2, Pt3, Pt4, Pt5 As XYZ
        Dim vl As CurveLoop
        Dim cv As Curve
        Dim cv1 As Curve
        Dim LineTest As Line
        Dim PosXNow As Double
        Dim PosYNow As Double
        Dim PosZNow As Double

        ' Two points are treated as diagonal corners. Example: (0,0,0) and (5,0,3) yield corners
        ' (0,0,0), (0,0,3), (5,0,3), (5,0,0), a vertical rectangle through both XY positions.
        If br.Count = 2 Then
            'just a rectangle by definition has 2 points
            aFloor.NumberPoints = 4
            ' ReDim to NumberPoints gives indexes 0..4, and the corners use 1..4.
            ReDim aFloor.X(aFloor.NumberPoints)
            ReDim aFloor.Y(aFloor.NumberPoints)
            ReDim aFloor.Z(aFloor.NumberPoints)

            ' Forces floor area
            i = 1 ' area no
            j = 4 ' number of points
            ' ReDim Preserve keeps any earlier Areas entries, but only area 1 is filled here, and
            ' NumberAreas is fixed at 1.
            ReDim Preserve aFloor.Areas(i)
            aFloor.NumberAreas = i
            aFloor.Areas(i).NumberPoints = 4
            ReDim Preserve aFloor.Areas(i).Ptx(j)
            ReDim Preserve aFloor.Areas(i).Pty(j)
            ReDim Preserve aFloor.Areas(i).Ptz(j)
            ReDim Preserve aFloor.Areas(i).arcNo(j)

            ' rectangle is a flat slab
            ' have to vectarize the rectangle into four points for ETABS
            ' make sure it isn't just an edge line ... having some z part
            If br.Item(0).Z <> br.Item(1).Z Then ' works
                ' The rectangle is built only when the corners differ in Z. The lower Z goes to
                ' points 1 and 4 and the higher to points 2 and 3, so the loop runs bottom, top,
                ' top, bottom whichever corner is listed first.
                StartZ = Min(br.Item(0).Z, br.Item(1).Z)  ' works
                EndZ = Max(br.Item(0).Z, br.Item(1).Z)
                ' create the four corner points (XYZ)
                aFloor.X(1) = br.Item(0).X
                aFloor.Y(1) = br.Item(0).Y
                aFloor.Z(1) = StartZ

                aFloor.X(2) = br.Item(0).X
                aFloor.Y(2) = br.Item(0).Y
                aFloor.Z(2) = EndZ

                aFloor.X(3) = br.Item(1).X
                aFloor.Y(3) = br.Item(1).Y
                aFloor.Z(3) = EndZ

                aFloor.X(4) = br.Item(1).X
                aFloor.Y(4) = br.Item(1).Y
                aFloor.Z(4) = StartZ

                'transfer four points into a new rect area
                For ptNo = 1 To 4
                    ' Area 1 gets its own copy of the four corners, so both the floor arrays and
                    ' the area arrays describe the same rectangle.
                    aFloor.Areas(i).Ptx(ptNo) = aFloor.X(ptNo)
                    aFloor.Areas(i).Pty(ptNo) = aFloor.Y(ptNo)
                    aFloor.Areas(i).Ptz(ptNo) = aFloor.Z(ptNo)
                    aFloor.Areas(i).arcNo(ptNo) = 0
                Next ptNo

                ' default tjhickness information
                aFloor.Section.NumberLayers = -1 ' thickness given below
            Else
                'still need area definitions in case there are openings into the slab
                aFloor.NumberPoints = 0
                ' When both corners share a Z, no rectangle is formed. The floor gets zero points,
                ' but area 1 still exists with point arrays sized 0, so NumberAreas stays 1.
                ReDim aFloor.X(aFloor.NumberPoints)
                ReDim aFloor.Y(aFloor.NumberPoints)
                ReDim aFloor.Z(aFloor.NumberPoints)
                i = 1 ' area no
                j = 0 ' number of points
                ReDim Preserve aFloor.Areas(i)
                aFloor.NumberAreas = i

                ReDim Preserve aFloor.Areas(i).Ptx(j)
                ReDim Preserve aFloor.Areas(i).Pty(j)
                ReDim Preserve aFloor.Areas(i).Ptz(j)
                ReDim Preserve aFloor.Areas(i).arcNo(j)

                'floor and loads default minimum thickness information
                aFloor.Section.NumberLayers = 0
                ' NumberLayers is 0 here with layer arrays sized 0..1, while the rectangle branch
                ' leaves NumberLayers at -1.
                ReDim aFloor.Section.LayerMaterialID(1)
                ReDim aFloor.Section.LayerThickness(1)

            End If  ' rectangular slab has only boundary rect slice

        Else        ' is not a rectangle floor, sketch line of some thickness and not a rectangle

            ' ********************************************
            '  here need to handle non-rectangular cases
            ' ********************************************

            'loop around all points

            PosNow = New XYZ(0, 0, 0)
            ' Any count other than 2, including 0 or 1, lands here. Each point is copied to floor
            ' slot n and also appended to the current area.
            aFloor.NumberPoints = br.Count
            ReDim aFloor.X(aFloor.NumberPoints)
            ReDim aFloor.Y(aFloor.NumberPoints)
            ReDim aFloor.Z(aFloor.NumberPoints)

            ' i counts areas and j counts points in the current area. j = 0 means the next point
            ' opens a new area and becomes its first point (PosNow).
            i = 0 ' area number
            j = 0 ' point number

            '	Loop through all Rectangle boundary points
            For n = 1 To br.Count

                'extract a point
                VecNow = br.Item(n - 1)

                'give point to a Revit Floor
                aFloor.X(n) = VecNow.X
                aFloor.Y(n) = VecNow.Y
                aFloor.Z(n) = VecNow.Z

                'handle areas and points
                If j = 0 Then
                    'create a new area
                    i = i + 1

                    'allocate another area
                    ReDim Preserve aFloor.Areas(i)
                    ' NumberAreas tracks i, so it always equals the highest area allocated so far.
                    aFloor.NumberAreas = i

                    ' clear out the start geom
                    PosNow = VecNow
                End If
                ' The area's arrays are re-dimensioned to j on every point, so each area ends
                ' sized exactly to its point count with slot 0 unused.
                j = j + 1

                'allocate another point for this area
                aFloor.Areas(i).NumberPoints = j
                ReDim Preserve aFloor.Areas(i).Ptx(j)
                ReDim Preserve aFloor.Areas(i).Pty(j)
                ReDim Preserve aFloor.Areas(i).Ptz(j)
                ReDim Preserve aFloor.Areas(i).arcNo(j)

                aFloor.Areas(i).Ptx(j) = aFloor.X(n)
                aFloor.Areas(i).Pty(j) = aFloor.Y(n)
                aFloor.Areas(i).Ptz(j) = aFloor.Z(n)
                aFloor.Areas(i).arcNo(j) = 0

                ' PosLast is the point after n. On the last pass it wraps to the first point of
                ' the whole list.
                If n = br.Count Then
                    PosLast = br.Item(0)
                Else
                    PosLast = br.Item(n)
                End If

                ' SameDBXYZs is called with tolerance 0.01 on the area's first point and the next
                ' point. When it returns True, the area is closed and j resets, so the next point
                ' opens a new area. Example: A,B,C,D with no repeats matches only at n=4, where
                ' the next point wraps to A, giving one four-point area. If a point equal to the
                ' area's start appears later, the point before it closes the area and the repeated
                ' point opens the next one.
                If ZenleLixXRevitGeom.SameDBXYZs(PosNow, PosLast, 0.01) Then ' relies upon DB.XYZ for efficiency here
                    '  new area geom needed
                    j = 0
                End If

            Next  'n = 1 To br.Count

        End If

    End Sub

    ''' <summary>
    ''' Writes deck-profile dimensions for one compound-structure layer into Section.Parameters. It
    ''' returns False only when the layer has no deck profile; every other path ends with True,
    ''' whether or not the six parameters were written.
    ''' </summary>
    Private Function ExportOneFloorLayerParameters(ByVal layerNumber As Integer, m_slabLayer As CompoundStructureLayer, ByRef Section As rvtSection) As Boolean
        Dim bThicknessOK As Boolean = False
        Dim bHROK As Boolean = False
        Dim bWROK As Boolean = False
        Dim bRROK As Boolean = False
        Dim bSROK As Boolean = False
        Dim ThicknessValue As Double = 0
        Dim HRValue As Double = 0
        Dim WRValue As Double = 0
        Dim RRValue As Double = 0
        Dim SRValue As Double = 0

        ' ElementId integer value -1 is Revit's invalid id, meaning the layer has no deck profile
        ' to read.
        If m_slabLayer.DeckProfileId.IntegerValue = -1 Then
            ExportOneFloorLayerParameters = False
            Exit Function
        End If

        ' The profile type is looked up in the active document. Its parameters are scanned only
        ' for Merge or Subtract embedding; any other embedding leaves all five flags False, so
        ' nothing is written.
        Dim pProfileType As FamilySymbol = TryCast(pApplication.ActiveUIDocument.Document.GetElement(m_slabLayer.DeckProfileId), FamilySymbol)
        Dim deckEmbedding As StructDeckEmbeddingType = m_slabLayer.DeckEmbeddingType
        Select Case deckEmbedding
            Case StructDeckEmbeddingType.Merge, StructDeckEmbeddingType.Subtract
                For Each p As Parameter In pProfileType.Parameters
                    ' Parameter names must match these strings exactly as written ("Sr" differs in
                    ' capitalisation from the rest). A later parameter with the same name
                    ' overwrites the earlier value.
                    Select Case p.Definition.Name
                        Case "hr"
                            bHROK = True
                            HRValue = p.AsDouble
                        Case "rr"
                            bRROK = True
                            RRValue = p.AsDouble
                        Case "wr"
                            bWROK = True
                            WRValue = p.AsDouble
                        Case "Sr"
                            bSROK = True
                            SRValue = p.AsDouble
                        Case "Thickness"
                            bThicknessOK = True
                            ThicknessValue = p.AsDouble
                    End Select

                Next
        End Select

        ' All five values must be found. Parameters is then re-dimensioned to 0..6 without
        ' Preserve, so older entries are dropped. Slots 1..6 are filled in order, with the layer
        ' number stored as a Double in slot 1.
        If bThicknessOK And bHROK And bRROK And bWROK And bSROK Then
            Section.NumberParameters = 6
            ReDim Section.Parameters(Section.NumberParameters)

            Section.Parameters(1).Name = "Layer Number"
            Section.Parameters(1).DValue = layerNumber

            Section.Parameters(2).Name = "HR"
            Section.Parameters(2).DValue = HRValue

            Section.Parameters(3).Name = "WR"
            Section.Parameters(3).DValue = WRValue

            Section.Parameters(4).Name = "RR"
            Section.Parameters(4).DValue = RRValue

            Section.Parameters(5).Name = "SR"
            Section.Parameters(5).DValue = SRValue

            Section.Parameters(6).Name = "THICKNESS"
            Section.Parameters(6).DValue = ThicknessValue

        End If

        ExportOneFloorLayerParameters = True

    End Function
    ''' <summary>
    ''' Turns one Revit opening into a floor record flagged IsOpening at the next index of
    ''' RevitProjectFloors. It returns False for the listed category ids, for an opening with
    ''' neither boundary curves nor a boundary rectangle, or when filling the record throws. It
    ''' returns True once the record is kept. A Nothing argument leaves the default result, False.
    ''' </summary>
    Private Function ExportOneOpening(ByVal Open As Opening) As Boolean

        Dim ViewBlock As Autodesk.Revit.DB.View
        Dim aViewPort As Autodesk.Revit.DB.Element
        Dim pdef As Autodesk.Revit.DB.ParameterDefinition
        Dim r As Autodesk.Revit.DB.Reference
        Dim ArcCenter As Autodesk.Revit.DB.XYZ
        Dim XMLGUID, UniqueID As String
        Dim OpenCenter As XYZ
        Dim Section As rvtSection
        Dim ZenleLixSecNo As Integer
        Dim NumberLayers As Integer
        Dim i As Integer
        Dim iLayer As Integer
        Dim iMat As Integer
        Dim iStart As Integer
        Dim TotalThickness As Double
        Dim m_aModelID As Integer
        Dim m_MaterialId As ElementId
        Dim etp As Parameter
        Dim m_slabLayer As CompoundStructureLayer
        Dim m_CompoundStructure As CompoundStructure
        Dim m_isRectangular As Boolean = True

        Dim lineTest As Line
        Dim lineParallelZ As Boolean
        Dim XDir As XYZ
        Dim BeamLine, lineTestArray As Line()
        Dim lineParallelXY As Boolean
        Dim lineHypot As Double
        Dim cY As XYZ
        Dim cY1, CurveLocation As XYZ
        Dim BeamLineLength, CurveLength As Double
        Dim BeamLineLength0AxisDot, BeamLineLength0ZAxisDot, BeamLineLength0XAxisDot As Double
        Dim BeamLineDot, BeamLineLength0XDot1, BeamLineLength0XDot2 As Double
        Dim StartOffsetDistance, EndOffsetDistance As Double
        Dim bottomLevelElevation, topLevelElevation As Double

        If Open Is Nothing Then Exit Function

        ' This XML element is added before the category filter, so it is written for every
        ' non-Nothing opening, including those rejected below.
        modXMLWriter.XMLMainElementAdd("Opening", "8", 0, Nothing, Nothing)

        Dim openCategory As Category = Open.Category
        ' A missing category maps to -1. That value matches none of the listed ids, so the opening
        ' falls through to Case Else.
        Dim openCategoryId As Integer = If(openCategory IsNot Nothing, openCategory.Id.IntegerValue, -1)

        ' Openings in these category ids are rejected before any record or counter change.
        Select Case openCategoryId
            Case -2000995, -2000994
                Return False
            Case -2003417, -2000899, -2000897, -2000810
                Return False
            Case Else ' some opening for an IOS model group or some wall opening
                ' Boundary curves are preferred. The rectangle is needed, and checked, only when
                ' BoundaryCurves is Nothing.
                Dim pLoopBoundary1 As CurveArray = Open.BoundaryCurves
                If pLoopBoundary1 Is Nothing Then
                    If Open.BoundaryRect Is Nothing Then
                        Return False
                    End If
                End If

                modXMLWriter.XMLMainElementAdd("Opening", "8", 0, Nothing, Nothing)

                ' The counter is advanced before the record is filled, and taken back if an
                ' exception follows. RevitProjectFloors must already be sized to hold this
                ' index; nothing here grows it.
                NumberRevitProjectFloors = NumberRevitProjectFloors + 1
                'try export the floor here from boundary rect data
                Try

                    ' The With block writes straight into the array element. The boundary helpers
                    ' below receive the same element ByRef, so their changes land in this record.
                    With RevitProjectFloors(NumberRevitProjectFloors)

                        Dim sap2000GUID As String = ""
                        Dim safeGUID As String = ""
                        .GUIDS.RevitGUID = Open.UniqueId
                        ' Both id strings start empty before the call and are then copied into the
                        ' record as they stand afterward.
                        .GUIDS.ETABSGUID = RetrieveETABSSAPorSAFEGUID(Open, sap2000GUID, safeGUID)
                        .GUIDS.SAP2000GUID = sap2000GUID
                        .GUIDS.SAFEGUID = safeGUID
                        .ID = Open.Id.IntegerValue
                        .Name = Open.Name
                        .IsOpening = True

                        .Depth = 0.0
                        .Width = 0.0
                        ' For shafts, Depth holds the bottom elevation and Width the height (top
                        ' minus bottom); other openings keep 0 for both. Example: bottom 10 and
                        ' top 22 give Depth 10 and Width 12. The elevation locals start at 0, so a
                        ' shaft without a level is built from 0 plus its offsets.
                        If openCategoryId = BuiltInCategory.OST_ShaftOpening Then
                            ExportOneShaftParameters(Open, bottomLevelElevation, topLevelElevation)
                            .Depth = bottomLevelElevation
                            .Width = topLevelElevation - bottomLevelElevation
                        End If

                        ' default tjhickness information
                        .Section.NumberLayers = 0
                        ' Openings start with no layers: NumberLayers is 0 and the layer arrays
                        ' are sized 0..1. The rectangle helper can later set NumberLayers to -1
                        ' when it builds a four-corner box.
                        ReDim .Section.LayerMaterialID(1)
                        ReDim .Section.LayerThickness(1)

                        If pLoopBoundary1 Is Nothing Then
                            ' BoundaryRect gives two corner points, which
                            ' SetFloorAreaFromBoundaryRect expands into a rectangle.
                            SetFloorAreaFromBoundaryRect(RevitProjectFloors(NumberRevitProjectFloors), Open.BoundaryRect)
                        Else
                            SetFloorOpenArea(RevitProjectFloors(NumberRevitProjectFloors), pLoopBoundary1)
                        End If

                    End With

                Catch ex As Exception
                    ' The warning names the opening's id. The counter step-back means the next
                    ' opening overwrites this partly filled slot.
                    AddWarning(ex.Message, Open.Id.IntegerValue, "export floor opening")
                    NumberRevitProjectFloors = NumberRevitProjectFloors - 1
                    Return False
                End Try

                ' Progress row 6 is redrawn on the first floor, on every fifth floor and at
                ' MaxRevitFloors, not on every call. Example: counts 1, 5, 10 and the final count
                ' update the row; 2, 3 and 4 do not.
                If NumberRevitProjectFloors = 1 Or _
                    NumberRevitProjectFloors Mod 5 = 0 Or _
                        NumberRevitProjectFloors = MaxRevitFloors Then
                    sForm.lstActivity.Items.Item(6) = "  Total Floor Processed...(" & Trim(Str(NumberRevitProjectFloors)) & "/" & Trim(Str(MaxRevitFloors)) & ")"
                    sForm.lstActivity.Refresh()
                End If

                Return True

        End Select
    End Function

    ''' <summary>
    ''' Derives a shaft's bottom and top elevations. The bottom starts at the project elevation of
    ''' the opening's level plus "Base Offset"; the top is the bottom plus "Unconnected Height".
    ''' Example: a level at 10, base offset 2 and unconnected height 12 give bottom 12 and top 24.
    ''' If any step throws, it warns and returns False, and the ByRef arguments keep whatever was
    ''' already assigned.
    ''' </summary>
    Private Function ExportOneShaftParameters(Open As Opening, ByRef bottomElev As Double, ByRef topElev As Double) As Boolean
        Dim base_offset As Double
        Dim unconnected_height As Double

        Try
            Dim base_constraint_id As Integer = 0

            Dim levelId As ElementId = Open.LevelId
            Dim pLevel As Level = TryCast(pApplication.ActiveUIDocument.Document.GetElement(levelId), Level)
            Dim val As Double = 0.0
            If pLevel IsNot Nothing Then
                ' When the level is not found, bottomElev keeps its incoming value and only the
                ' base offset is added to it.
                bottomElev = pLevel.ProjectElevation
                topElev = pLevel.ProjectElevation
            End If
            For Each p As Parameter In Open.Parameters
                base_constraint_id = p.AsElementId.IntegerValue
                Dim str As String = p.Definition.Name
                If str = "Base Constraint" Then
                    If (base_constraint_id > 0) Then
                        val = p.AsDouble
                    End If
                End If
                If str = "Top Constraint" Then
                    If (base_constraint_id > 0) Then
                        val = p.AsDouble
                    End If
                End If

                If str = "Top Offset" Then
                    val = p.AsDouble
                End If
                ' base_offset and unconnected_height default to 0 when the parameter is absent,
                ' because nothing else assigns them.
                If str = "Base Offset" Then
                    base_offset = p.AsDouble
                End If
                If str = "Unconnected Height" Then
                    unconnected_height = p.AsDouble
                End If
            Next
            bottomElev += base_offset
            topElev = bottomElev + unconnected_height
        Catch ex As Exception
            AddWarning(ex.Message, Open.Id.IntegerValue, "export shaft opening")
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Records one rebar set against its host beam or column in RevitProjectFrameRebarInfo. The
    ''' host must be a FamilyInstance with an enabled analytical model whose first active curve is a
    ''' Line, and its only extra curve must not be a single Arc; other structural types return
    ''' False. One centreline curve becomes a longitudinal region and several curves become a
    ''' transverse region. Both kinds span from 0 to the analytical line's length. All rebars on one
    ''' host share one info slot found by the host's UniqueId.
    ''' </summary>
    Private Function ExportOneFrameReinforcement(ByVal rein As Rebar) As Boolean
        Dim DirX, DirY, DirZ As Double
        Dim LineDir As XYZ = Nothing ' displacement vector initialized
        Dim pLine As Line
        Dim i As Integer
        Dim pJointFrame As Integer
        Dim pJointFrames() As Integer
        Dim BeamLocation As XYZ
        Dim StartBeamPoint, EndBeamPoint, BeamCenter As XYZ
        Dim XDir, YDir, ZDir As XYZ
        Dim BeamLine As Curve
        Dim BeamParallelXY As Boolean
        Dim BeamLineDot, BeamHypot, BeamHypot2, BeamY0Angle, BeamZDotX As Double
        Dim m_LineCoords() As Double
        Dim ReinforcementCoordsHost() As Double
        Dim ReinforcementCoords() As Double
        Dim DotY0Product As Double
        Dim DotY2Product As Double
        Dim HostParallelY As Boolean
        Dim BeamDirection As XYZ
        Dim cencijk, cij, cj As XYZ
        Dim RelativeDir As Double
        Dim RelativeRoll As Double
        Dim XVec, YVec, YVec2 As XYZ
        Dim getPoints As New List(Of XYZ)
        Dim AddLine As Boolean
        Dim BeamDir As XYZ
        Dim BeamWidth0, BeamHeight0 As Double
        Dim ReinforcementCoordsN() As Double
        Dim ReinforcementCoordsX() As Double
        Dim ReinforcementCoordsY() As Double
        Dim ReinforcementCoordsZ() As Double
        Dim SeriesReinforcementCoordsN() As Double
        Dim SeriesReinforcementCoordsX() As Double
        Dim SeriesReinforcementCoordsY() As Double
        Dim SeriesReinforcementCoordsZ() As Double
        Dim TieReinforcementCoordsN() As Double
        Dim TieReinforcementCoordsX() As Double
        Dim TieReinforcementCoordsY() As Double
        Dim TieReinforcementCoordsZ() As Double
        Dim jd As Integer
        Dim PosReinX(2), PosReinY(2), PosReinZ(2) As Double
        Dim PosServeX(2), PosServeY(2), PosServeZ(2) As Double
        Dim PosReinX1(2), PosReinY1(2), PosReinZ1(2) As Double
        Dim PosServeX1(2), PosServeY1(2), PosServeZ1(2) As Double
        Dim PosReinXH(2), PosReinYH(2), PosReinZH(2) As Double
        Dim PosServeXH(2), PosServeYH(2), PosServeZH(2) As Double
        Dim PosReinX2(2), PosReinY2(2), PosReinZ2(2) As Double
        Dim PosServeX2(2), PosServeY2(2), PosServeZ2(2) As Double
        Dim Y0Product As Double
        Dim AddEntity As Boolean
        Dim cencij, cenk, ExVec As XYZ
        Dim RotAboutY() As Double
        Dim RotAboutZ As Double
        Dim HostLine As Curve
        Dim BarDiameter As Double
        Dim NumberBars As Integer
        Dim Offset As Double

        Try

            If rein Is Nothing Then

                Exit Function

            End If

            Dim hostID As ElementId = rein.GetHostId()
            Dim pHost As Element = pApplication.ActiveUIDocument.Document.GetElement(hostID)
            Dim hostA As AnalyticalModel
            Dim BeamParallelXZ As Boolean = False
            Dim BeamParallelY As Boolean = False
            Dim BeamParallelZ As Boolean = False
            Dim ShearHost As Boolean = False

            ' A rebar without a resolvable host ends here with the default result, False.
            If pHost Is Nothing Then
                Exit Function

            End If

            ' Only FamilyInstance hosts continue; any other host type returns the default False.
            If Not (TypeOf pHost Is FamilyInstance) Then

                Exit Function

            End If

            Dim pbeam As FamilyInstance = CType(pHost, FamilyInstance)

            Dim cenHost As XYZ = Nothing ' initializes the bcf center point of Element

            hostA = pHost.GetAnalyticalModel()
            If (hostA Is Nothing) OrElse (Not hostA.IsEnabled()) Then
                Return False
            End If

            ' ActiveCurves supplies the host axis used below. A missing or empty list leaves no
            ' line to measure along, so the rebar is skipped.
            Dim curvesA = hostA.GetCurves(AnalyticalCurveType.ActiveCurves)
            If curvesA Is Nothing OrElse curvesA.Count() = 0 Then
                Return False
            End If

            Dim extraCurvesA = hostA.GetCurves(AnalyticalCurveType.AllExtra)
            ' A host whose extra curves consist of exactly one Arc is skipped as curved.
            If (extraCurvesA IsNot Nothing) AndAlso (extraCurvesA.Count() = 1) Then
                If TypeOf extraCurvesA(0) Is Arc Then
                    Return False
                End If
            End If

            Dim XHostLineDirection As XYZ = Nothing
            Dim beamStart, beamEnd As XYZ
            ' Only a straight first curve is accepted. Its direction and end points define the
            ' host axis. Example: origin (0,0,0), direction (1,0,0) and length 20 give beamEnd
            ' (20,0,0).
            If TypeOf curvesA(0) Is Line Then
                Dim l As Line = TryCast(curvesA(0), Line)
                If l Is Nothing Then
                    Return False
                End If
                XHostLineDirection = l.Direction
                beamStart = l.Origin
                beamEnd = l.Origin + l.Direction * l.Length

            Else
                Return False

            End If

            ' Beams set BeamParallelZ and columns set BeamParallelXZ. That flag decides which
            ' normal vector is written below; braces and other types stop here.
            Select Case pbeam.StructuralType
                Case StructuralType.Beam
                    BeamParallelZ = True
                Case StructuralType.Column
                    BeamParallelXZ = True
                Case Else
                    Return False
            End Select

            Dim barDia As Double = 0.0
            Dim barNum As Integer = 0
            Dim barType As String = ""

            '	Deal with parameters of the "Structural Rebar Bar Diameter" type
            Dim par1 = rein.Parameter(BuiltInParameter.REBAR_BAR_DIAMETER)
            ' Diameter and bar count stay 0 when their built-in parameters are missing.
            If par1 IsNot Nothing Then
                barDia = par1.AsDouble
            End If

            '	Deal with parameters of the "Structural Rebar Bar Number" type
            Dim par2 = rein.Parameter(BuiltInParameter.REBAR_ELEM_QUANTITY_OF_BARS)
            If par2 IsNot Nothing Then
                barNum = par2.AsInteger
            End If

            For Each pMyParameter As Autodesk.Revit.DB.Parameter In rein.Parameters
                Dim dd As ElementId = pMyParameter.AsElementId()
                Dim value As Double = 0.0
                Select Case pMyParameter.Definition.Name
                    Case "Bar_Type"
                    Case "Bar Diameter"
                    Case "Rebar Offset"
                End Select
            Next
            'deal with the bar type (actually has a curve length in it not diameter of bar)
            barType = rein.Name

            ' The arguments suppress hooks and bend radii and take the bar at position 0. Only one
            ' bar of the set supplies the curves, and barNum carries the count.
            Dim curves As IList(Of Curve) = rein.GetCenterlineCurves(False, True, True, MultiplanarOption.IncludeAllMultiplanarCurves, 0)
            If curves Is Nothing Then
                Return False
            End If
            If curves.Count() <= 0 Then
                Return False
            End If

            Dim d = curves(0)

            Dim curveCount As Integer = 0
            ReDim RotAboutY(3)

            ' The curve count chooses the kind of bar. One curve is taken as a straight
            ' longitudinal bar, and more than one as a multi-segment transverse shape (ShearHost).
            If curves.Count() > 1 Then
                BeamParallelXY = False
                ShearHost = True
            Else
                BeamParallelXY = True
                ShearHost = False
            End If

            If curveCount = 0 Then

                ' For a single straight bar, the normal is (0,0,1) under a beam host and the
                ' host's line direction under a column. With several curves, RotAboutY stays
                ' (0,0,0). Slot 0 of RotAboutY is unused.
                If BeamParallelZ Then
                    If Not ShearHost Then
                        If BeamParallelXY Then
                            RotAboutY(1) = 0
                            RotAboutY(2) = 0
                            RotAboutY(3) = 1
                        End If
                    End If

                Else
                    If Not ShearHost Then
                        If BeamParallelXY Then
                            RotAboutY(1) = XHostLineDirection.X
                            RotAboutY(2) = XHostLineDirection.Y
                            RotAboutY(3) = XHostLineDirection.Z
                        End If
                    End If
                End If

                Dim BarPosStart0 As Double = 0.0

                ' The region bounds come from the host's analytical line, not from the bar curves.
                ' Example: a 20-long line gives a region from 0 to 20.
                Dim BarPosEnd0 As Double = hostA.GetCurves(AnalyticalCurveType.ActiveCurves)(0).Length

                Select Case curves.Count()
                    Case 0
                        Return False
                    Case Else
                        ' This counter counts every rebar accepted this far and feeds progress row
                        ' 13 below.
                        NumberRevitProjectFrameReinforcements = NumberRevitProjectFrameReinforcements + 1

                        ' Rebars on the same host reuse one info slot matched by UniqueId. A
                        ' result of 0 means none was found, so a new slot is taken at
                        ' NumberRevitProjectFrameInfos + 1; the array must already reach that
                        ' index.
                        Dim rebarInfoNo As Integer = FindIfPreviouslyReinforcementAddedFrameElement(pHost.UniqueId)
                        If rebarInfoNo = 0 Then
                            NumberRevitProjectFrameInfos = NumberRevitProjectFrameInfos + 1
                            rebarInfoNo = NumberRevitProjectFrameInfos
                        End If

                        With RevitProjectFrameRebarInfo(rebarInfoNo)

                            .GUIDS.RevitGUID = pHost.UniqueId

                            If BeamParallelXY = True Then

                                ' Each single-curve bar appends one longitudinal region. ReDim
                                ' Preserve keeps the host's earlier regions, and this bar's data
                                ' goes into layer 1 of the new region.
                                .NumberOfLongitudinalRebarRegions += 1
                                ReDim Preserve .LongitudinalRebars(.NumberOfLongitudinalRebarRegions)
                                With .LongitudinalRebars(.NumberOfLongitudinalRebarRegions)

                                    .NumberOfLayers += 1
                                    ReDim .LongitudinalRebarLayers(1)
                                    With .LongitudinalRebarLayers(1)

                                        .StartOffsetDistance_FromStartFace = BarPosStart0
                                        .EndOffsetDistance_FromStartFace = BarPosEnd0

                                        .BarTypeFamilyName = barType
                                        .NumberOfBars = barNum

                                        .Spacing = barDia
                                        ' The normal occupies slots 1..3 of a 0..3 array.
                                        ReDim .NormalCoords(3)
                                        .NormalCoords(1) = RotAboutY(1)
                                        .NormalCoords(2) = RotAboutY(2)
                                        .NormalCoords(3) = RotAboutY(3)

                                        ' CurveCoords stores x, y, z of each Line curve's origin
                                        ' at 3k+1..3k+3 for curve index k; curves that are not
                                        ' Lines leave zeros there. Example: two curves fill slots
                                        ' 1..6.
                                        .NumberOfCurvePts = curves.Count()
                                        ReDim .CurveCoords(3 * .NumberOfCurvePts)

                                        If curves.Count() > 1 Then
                                            .IsClosed = True
                                        Else
                                            .IsClosed = False
                                        End If

                                        Dim curveXdim As Integer
                                        For curveXdim = 0 To curves.Count - 1
                                            If curveCount = 0 Then
                                                pLine = TryCast(curves(curveXdim), Line)
                                                If Not pLine Is Nothing Then
                                                    .CurveCoords(curveXdim * 3 + 1) = pLine.Origin.X
                                                    .CurveCoords(curveXdim * 3 + 2) = pLine.Origin.Y
                                                    .CurveCoords(curveXdim * 3 + 3) = pLine.Origin.Z

                                                End If
                                            End If
                                        Next
                                    End With

                                End With

                            ElseIf ShearHost = True Then

                                ' Multi-curve bars append one transverse region with exactly one
                                ' layer. Because this branch needs more than one curve, IsClosed
                                ' is set True here.
                                .NumberOfTransverseRebarRegions += 1
                                ReDim Preserve .TransverseRebars(.NumberOfTransverseRebarRegions)
                                With .TransverseRebars(.NumberOfTransverseRebarRegions)

                                    .NumberOfLayers = 1
                                    ReDim .TransverseRebarLayers(1)
                                    With .TransverseRebarLayers(1)

                                        .StartOffsetDistance_FromStartFace = BarPosStart0
                                        .EndOffsetDistance_FromStartFace = BarPosEnd0

                                        .BarTypeFamilyName = barType
                                        .NumberOfBars = barNum

                                        .Spacing = barDia

                                        .NumberOfCurvePts = curves.Count()
                                        ReDim .CurveCoords(3 * .NumberOfCurvePts)

                                        If curves.Count() > 1 Then
                                            .IsClosed = True
                                        Else
                                            .IsClosed = False
                                        End If

                                        Dim curveXdim As Integer
                                        For curveXdim = 0 To curves.Count - 1
                                            If curveCount = 0 Then
                                                pLine = TryCast(curves(curveXdim), Line)
                                                If Not pLine Is Nothing Then
                                                    .CurveCoords(curveXdim * 3 + 1) = pLine.Origin.X
                                                    .CurveCoords(curveXdim * 3 + 2) = pLine.Origin.Y
                                                    .CurveCoords(curveXdim * 3 + 3) = pLine.Origin.Z
                                                End If
                                            End If
                                        Next
                                    End With
                                End With

                            Else
                                Return False

                            End If
                        End With

                End Select
            End If

        Catch ex As Exception
            ' Any exception in the block is reported against the rebar's own id, and the rebar
            ' returns False.
            AddWarning(ex.Message, rein.Id.IntegerValue, "export frame reinforcement")
            Return False
        End Try

        ' Progress row 13 is refreshed on each successful rebar while the count stays within
        ' MaxRevitFrameReinforcements.
        If NumberRevitProjectFrameReinforcements <= MaxRevitFrameReinforcements Then
            sForm.lstActivity.Items.Item(13) = "  Total Frame Reinforcements Processed...(" & Trim(Str(NumberRevitProjectFrameReinforcements)) & "/" & Trim(Str(MaxRevitFrameReinforcements)) & ")"
            sForm.lstActivity.Refresh()
        End If

        Return True

    End Function
    ''' <summary>
    ''' Linear search over slots 1..NumberRevitProjectFrameInfos for the host UniqueId. It returns
    ''' the first matching slot, or 0 when there is none; callers read 0 as a request to create a
    ''' new slot. With an empty table, the loop body never runs and the result is 0.
    ''' </summary>
    Private Function FindIfPreviouslyReinforcementAddedFrameElement(ElemUniqueId As String) As Integer

        Dim iHostID As Integer

        For iHostID = 1 To NumberRevitProjectFrameInfos
            ' find revit family frame element leading to an analysis beam, brace, column object
            If ElemUniqueId = RevitProjectFrameRebarInfo(iHostID).GUIDS.RevitGUID Then
                FindIfPreviouslyReinforcementAddedFrameElement = iHostID
                Exit Function
            End If

        Next iHostID

        FindIfPreviouslyReinforcementAddedFrameElement = 0
        Exit Function

    End Function
    ''' <summary>
    ''' Same search as the frame lookup, but over the floor rebar info table, bounded by
    ''' NumberRevitProjectFloorInfos; 0 means no floor slot holds that UniqueId yet.
    ''' </summary>
    Private Function FindIfPreviouslyReinforcementAddedFloorElement(ElemUniqueId As String) As Integer

        Dim iHostID As Integer

        For iHostID = 1 To NumberRevitProjectFloorInfos
            ' find revit floor element leading to an area slab
            If ElemUniqueId = RevitProjectFloorRebarInfo(iHostID).GUIDS.RevitGUID Then
                FindIfPreviouslyReinforcementAddedFloorElement = iHostID
                Exit Function
            End If

        Next iHostID

        FindIfPreviouslyReinforcementAddedFloorElement = 0
        Exit Function

    End Function
    ''' <summary>
    ''' Same search over the wall rebar info table, bounded by NumberRevitProjectWallInfos; the
    ''' first matching slot wins, and 0 means not found.
    ''' </summary>
    Private Function FindIfPreviouslyReinforcementAddedWallElement(ElemUniqueId As String) As Integer

        Dim iHostID As Integer

        For iHostID = 1 To NumberRevitProjectWallInfos
            ' find revit wall element
            If ElemUniqueId = RevitProjectWallRebarInfo(iHostID).GUIDS.RevitGUID Then
                FindIfPreviouslyReinforcementAddedWallElement = iHostID
                Exit Function
            End If

        Next iHostID

        FindIfPreviouslyReinforcementAddedWallElement = 0
        Exit Function

    End Function


#End Region

End Module
