' Builds reinforcement for concrete columns and supplies the geometry helpers that locate straight
' bar curves inside a rectangular swept profile. Column geometry is read from the family's symbol
' solids, and a profile face is picked at the start of the driving line. Its corner points and
' edges are moved into model space with the instance transform. Those points and edges are then
' shared, and re-sorted in place, by the length, width, tie-loop and longitudinal-bar helpers.
' Each bar helper returns a one-curve list and passes a layout normal, and sometimes a spacing,
' back through ByRef parameters, which the caller feeds straight into Rebar.CreateFromCurves and
' the layout call.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports System.IO

Partial Module modImport
#Region "Column Reinforcement"
    ''' <summary>
    ''' Returns False when the column has no geometry, is not concrete, or yields fewer than four
    ''' profile points or edges. Otherwise it creates one tie set and four three-bar longitudinal
    ''' sets. Any exception is passed to AddWarning with the column id, and control then reaches the
    ''' final Return True.
    ''' </summary>
    Private Function PlaceColumnReinforcement_old(ByRef column As FamilyInstance) As Boolean
        Try
            ' ComputeReferences and IncludeNonVisibleObjects are both set on these options, so the
            ' geometry read below includes references and non-visible objects.
            Dim options As Autodesk.Revit.DB.Options = pApplication.Application.Create.NewGeometryOptions()
            options.ComputeReferences = True
            options.IncludeNonVisibleObjects = True
            Dim pGeometry As Autodesk.Revit.DB.GeometryElement = column.Geometry(options)
            If pGeometry Is Nothing Then
                Return False
            End If
            ' This enumerator is used twice: MoveNext first tests that the geometry has any object
            ' at all, and Reset then restarts it for the full walk.
            Dim geoIter As IEnumerator(Of Autodesk.Revit.DB.GeometryObject) = pGeometry.GetEnumerator()
            ' The material check runs after geometry is fetched but before any profile work, so a
            ' non-concrete column exits with False and nothing is created.
            If column.StructuralMaterialType <> Autodesk.Revit.DB.Structure.StructuralMaterialType.Concrete Then
                Return False
            End If
            If pGeometry IsNot Nothing AndAlso geoIter.MoveNext Then
                Dim m_drivingLine As Autodesk.Revit.DB.Line = Nothing
                Dim m_drivingVector As XYZ = Nothing
                Dim m_edges As New List(Of Autodesk.Revit.DB.Line)
                Dim m_Points As New List(Of XYZ)
                ' The driving vector is the full start-to-end difference of the driving line, not
                ' a unit vector, so its length is the column length used below. If the driving
                ' curve is not a Line, both stay Nothing.
                Dim sweptProfile As Autodesk.Revit.DB.SweptProfile = column.GetSweptProfile()
                If sweptProfile IsNot Nothing AndAlso TypeOf sweptProfile.GetDrivingCurve Is Line Then
                    Dim drivingLine As Line = sweptProfile.GetDrivingCurve()
                    m_drivingLine = drivingLine
                    m_drivingVector = SubXYZ(drivingLine.GetEndPoint(1), drivingLine.GetEndPoint(0))
                End If
                ' Rewinds past the element consumed by the MoveNext test above, so the first
                ' geometry object is not skipped.
                geoIter.Reset()
                While geoIter.MoveNext
                    ' Only GeometryInstance objects are searched. Their SymbolGeometry is in
                    ' family coordinates, so geoInst.Transform goes along to GetSweptProfile to
                    ' bring points and edges into model space.
                    Dim geoInst = TryCast(geoIter.Current, Autodesk.Revit.DB.GeometryInstance)
                    If geoInst IsNot Nothing Then
                        Dim geoElemIter As IEnumerator(Of GeometryObject) = geoInst.SymbolGeometry.GetEnumerator()
                        Do While geoElemIter.MoveNext()
                            ' Solid in the column
                            Dim solid As Solid = TryCast(geoElemIter.Current, Solid)
                            ' Each qualifying solid appends its profile points to m_Points, while
                            ' m_edges is replaced by that solid's edge list because
                            ' GetSweptProfile takes it ByRef.
                            If solid IsNot Nothing AndAlso solid.Faces.Size <> 0 AndAlso solid.Edges.Size <> 0 Then ' Get sweptProfile
                                GetSweptProfile(solid, m_edges, m_Points, geoInst.Transform, m_drivingVector, m_drivingLine)
                            End If
                        Loop
                    End If
                End While
                '==============================================================================================================================================
                '   Check Swept profile and calculate main parameters of concrete column
                '----------------------------------------------------------------------------------------------------------------------------------------------
                If m_Points.Count < 4 Then
                    ' A rectangular profile needs at least four corners. Later code reads items 0
                    ' to 3 and calls GetRelatedVectors, which throws unless a point touches
                    ' exactly two edges.
                    Return False
                End If
                If m_edges.Count < 4 Then
                    Return False
                End If
                ' Length runs along the driving line, while height and width are the two profile
                ' sides at the first sorted corner, in the order XYZHeightComparer leaves them.
                Dim m_columnLength As Double = GetLength(m_drivingVector)
                Dim m_columnHeight As Double = GetColumnLength(m_Points, m_edges)
                Dim m_columnWidth As Double = GetColumnWidth(m_Points, m_edges)
                '==============================================================================================================================================
                '   Column Reinforcement Preparation
                '----------------------------------------------------------------------------------------------------------------------------------------------
                Dim rebarCurves As New List(Of Curve)
                Dim doc As Document = pApplication.ActiveUIDocument.Document
                Dim barType As RebarBarType
                Dim startHookType As RebarHookType, endHookType As RebarHookType
                Dim startHookOrientation As RebarHookOrientation, endHookOrientation As RebarHookOrientation
                Dim rebarHostVector As XYZ, Spacing As Double, TotalRebars As Integer
                '==============================================================================================================================================
                '   Column Reinforcement - Ties
                '----------------------------------------------------------------------------------------------------------------------------------------------
                Dim cover As Double = 0.16666666666666666
                Dim rebarSpacing As Double = 6
                ' Dividing by 12 gives a spacing of 0.5 in model units, which is used both for the
                ' tie layout and in the rvtFrameRebarInfo layer.
                rebarSpacing = rebarSpacing / 12

                ' TRansverse Rebar is not migrated because this information is not currently available through the ZenleLix API
                Dim rebarColumnTransverse As New rvtFrameRebarInfo
                ' ReDim with an upper bound of 1 makes slots 0 and 1, and only slot 1 is filled.
                ' Every read below uses index 1 for both the region and the layer.
                rebarColumnTransverse.NumberOfTransverseRebarRegions = 1
                ReDim rebarColumnTransverse.TransverseRebars(1)
                rebarColumnTransverse.TransverseRebars(1).NumberOfLayers = 1
                ReDim rebarColumnTransverse.TransverseRebars(1).TransverseRebarLayers(1)
                With rebarColumnTransverse.TransverseRebars(1).TransverseRebarLayers(1)
                    .BarTypeFamilyName = "#4"
                    .StartHook.HookTypeFamilyName = "Standard - 90 deg."
                    .StartHook.HookOrientation = eReinforcementRebarHookOrientation.Left
                    .EndHook.HookTypeFamilyName = "Standard - 90 deg."
                    .EndHook.HookOrientation = eReinforcementRebarHookOrientation.Left
                    .Spacing = rebarSpacing
                    .Cover = 0.16666666666666666
                    .StartOffsetDistance_FromStartFace = 0
                    ' The layer spans from the start face (offset 0) to the full column length,
                    ' matching the tie set laid out below.
                    .EndOffsetDistance_FromStartFace = m_columnLength
                End With
                ' A curveOffset of 0 puts the single tie loop in the profile plane at the column
                ' start. The layout call later repeats it along the driving vector.
                FindFrameGeometryForTransverseRebar(m_columnLength, rebarSpacing, cover, 0, m_Points, m_edges, m_drivingVector, rebarCurves)
                barType = GetRebarBarType(rebarColumnTransverse.TransverseRebars(1).TransverseRebarLayers(1).BarTypeFamilyName)
                startHookType = GetRebarHookType(rebarColumnTransverse.TransverseRebars(1).TransverseRebarLayers(1).StartHook.HookTypeFamilyName)
                endHookType = GetRebarHookType(rebarColumnTransverse.TransverseRebars(1).TransverseRebarLayers(1).EndHook.HookTypeFamilyName)
                ' The hook orientations are converted from the layer's own enum to Revit's
                ' RebarHookOrientation by GetRebarHookOrientation.
                startHookOrientation = GetRebarHookOrientation(rebarColumnTransverse.TransverseRebars(1).TransverseRebarLayers(1).StartHook.HookOrientation)
                endHookOrientation = GetRebarHookOrientation(rebarColumnTransverse.TransverseRebars(1).TransverseRebarLayers(1).EndHook.HookOrientation)
                ' For the ties the layout normal is the driving vector, so
                ' SetLayoutAsNumberWithSpacing repeats the closed loop up the column axis.
                rebarHostVector = m_drivingVector
                Spacing = rebarSpacing
                TotalRebars = 1
                ' If any of the three types fails to resolve by name, the tie set is skipped, and
                ' the longitudinal bars below still run.
                If barType IsNot Nothing AndAlso startHookType IsNot Nothing AndAlso endHookType IsNot Nothing Then
                    Dim rebar As Autodesk.Revit.DB.Structure.Rebar = Autodesk.Revit.DB.Structure.Rebar.CreateFromCurves(doc, Autodesk.Revit.DB.Structure.RebarStyle.Standard, barType, startHookType, endHookType, column, rebarHostVector, rebarCurves, startHookOrientation, endHookOrientation, False, True)
                    ' Fix drops the fraction, so the set never runs past the column. Example: 10.3 ft
                    ' at 0.5 ft spacing gives 20.6, which becomes 20, plus 1 for 21 ties.
                    TotalRebars = Fix(m_columnLength / Spacing) + 1
                    ' The arguments are bar count, spacing, bars on the normal side, and include
                    ' first and last bar. With 21 ties at 0.5, the set spans 10.0 along the axis.
                    rebar.GetShapeDrivenAccessor().SetLayoutAsNumberWithSpacing(TotalRebars, Spacing, True, True, True)
                End If
                '==============================================================================================================================================
                '   Column Reinforcement - Longitudinals
                '----------------------------------------------------------------------------------------------------------------------------------------------
                barType = GetRebarBarType("#9")
                startHookOrientation = RebarHookOrientation.Right
                endHookOrientation = RebarHookOrientation.Right
                ' Each side gets three bars. GetVerticalRebar overwrites Spacing and
                ' rebarHostVector through ByRef, so each CreateFromCurves call uses the normal and
                ' spacing of its own side.
                TotalRebars = 3

                ' East
                rebarCurves = GetVerticalRebar(VerticalRebarLocation.East, TotalRebars, cover, m_columnLength, m_columnWidth, m_columnHeight, m_drivingVector, m_drivingLine, m_Points, m_edges, Spacing, rebarHostVector)
                Dim rebarEast As Autodesk.Revit.DB.Structure.Rebar = Autodesk.Revit.DB.Structure.Rebar.CreateFromCurves(doc, Autodesk.Revit.DB.Structure.RebarStyle.Standard, barType, startHookType, endHookType, column, rebarHostVector, rebarCurves, startHookOrientation, endHookOrientation, False, True)
                rebarEast.GetShapeDrivenAccessor().SetLayoutAsNumberWithSpacing(TotalRebars, Spacing, True, True, True)

                ' West
                rebarCurves = GetVerticalRebar(VerticalRebarLocation.West, TotalRebars, cover, m_columnLength, m_columnWidth, m_columnHeight, m_drivingVector, m_drivingLine, m_Points, m_edges, Spacing, rebarHostVector)
                Dim rebarWest As Autodesk.Revit.DB.Structure.Rebar = Autodesk.Revit.DB.Structure.Rebar.CreateFromCurves(doc, Autodesk.Revit.DB.Structure.RebarStyle.Standard, barType, startHookType, endHookType, column, rebarHostVector, rebarCurves, startHookOrientation, endHookOrientation, False, True)
                rebarWest.GetShapeDrivenAccessor().SetLayoutAsNumberWithSpacing(TotalRebars, Spacing, True, True, True)

                ' North
                rebarCurves = GetVerticalRebar(VerticalRebarLocation.North, TotalRebars, cover, m_columnLength, m_columnWidth, m_columnHeight, m_drivingVector, m_drivingLine, m_Points, m_edges, Spacing, rebarHostVector)
                Dim rebarNorth As Autodesk.Revit.DB.Structure.Rebar = Autodesk.Revit.DB.Structure.Rebar.CreateFromCurves(doc, Autodesk.Revit.DB.Structure.RebarStyle.Standard, barType, startHookType, endHookType, column, rebarHostVector, rebarCurves, startHookOrientation, endHookOrientation, False, True)
                rebarNorth.GetShapeDrivenAccessor().SetLayoutAsNumberWithSpacing(TotalRebars, Spacing, True, True, True)

                ' South
                rebarCurves = GetVerticalRebar(VerticalRebarLocation.South, TotalRebars, cover, m_columnLength, m_columnWidth, m_columnHeight, m_drivingVector, m_drivingLine, m_Points, m_edges, Spacing, rebarHostVector)
                Dim rebarSouth As Autodesk.Revit.DB.Structure.Rebar = Autodesk.Revit.DB.Structure.Rebar.CreateFromCurves(doc, Autodesk.Revit.DB.Structure.RebarStyle.Standard, barType, startHookType, endHookType, column, rebarHostVector, rebarCurves, startHookOrientation, endHookOrientation, False, True)
                rebarSouth.GetShapeDrivenAccessor().SetLayoutAsNumberWithSpacing(TotalRebars, Spacing, True, True, True)
            End If
        Catch ex As Exception
            AddWarning(ex.Message, 0, "add new column reinforcement " & column.Id.ToString)
        End Try
        Return True
    End Function
#End Region

#Region "Beam Reinforcement"
    ''' <summary>
    ''' Builds one straight top bar for a beam segment and returns through ByRef the spacing and the
    ''' layout normal for the set. The bar starts at the last offset profile point and runs along
    ''' the driving vector.
    ''' </summary>
    Public Function GetTopRebar(ByVal location As TopRebarLocation, ByVal TotalRebars As Integer, ByVal TopEndOffset As Double, ByVal TopCenterOffset As Double,
                                ByVal m_BeamHeight As Double, ByVal m_BeamWidth As Double, ByVal m_BeamLength As Double,
                                ByVal m_drivingVector As XYZ, ByVal m_drivingLine As Autodesk.Revit.DB.Line,
                                ByVal m_points As List(Of XYZ), ByVal m_edges As List(Of Autodesk.Revit.DB.Line),
                                ByRef Spacing As Double, ByRef normal As XYZ) As List(Of Curve)
        ' Re-Order the points by the XYZHeightComparer
        ' This will make sure the first 4 points are on the same face.
        Dim BeamTopRebarCurves As New List(Of Curve)
        Dim heightComparer As New XYZHeightComparer()
        m_points.Sort(heightComparer)
        ' Item 3 of the sorted points supplies the edge directions. After sorting them, the second
        ' one becomes the normal along which the bar set is spread.
        Dim relatedVectors As List(Of XYZ) = GetRelatedVectors(m_points.Item(3), m_edges)
        relatedVectors.Sort(heightComparer)
        normal = relatedVectors.Item(1)
        ' Set Offset
        Dim drivingOffset As Double = 0
        Dim offsetFromBegin As Double = 0
        ' With beam length L, the segments are: Start, 0 to L/3; Center, L/3-0.5 to 2L/3+0.5,
        ' reaching 0.5 into each end third; End, 2L/3 to L; Full, 0 to L. With L = 12, the Center
        ' bar runs from 3.5 to 8.5.
        Dim length As Double = m_BeamLength / 3
        Select Case location
            Case TopRebarLocation.Start
                drivingOffset = TopEndOffset
            Case TopRebarLocation.Center
                drivingOffset = TopCenterOffset
                offsetFromBegin = (m_BeamLength / 3) - 0.5
                length = (m_BeamLength / 3) + 1
            Case TopRebarLocation.End
                drivingOffset = TopEndOffset
                offsetFromBegin = m_BeamLength * 2 / 3
            Case TopRebarLocation.Full
                drivingOffset = TopEndOffset
                length = m_BeamLength
        End Select
        ' Calculation
        Dim sweptOffsetPoints As List(Of XYZ) = OffsetPoints(drivingOffset, m_points, m_edges)
        ' Get the first and last points along normal direction with the offset distance
        ' Origin startPoint will be moved to StartPoint with the offset from the beam start face.
        Dim startPoint As XYZ = sweptOffsetPoints.Item(sweptOffsetPoints.Count - 1)
        startPoint = OffsetPoint(startPoint, m_drivingVector, offsetFromBegin)
        Dim endPoint As XYZ = OffsetPoint(startPoint, m_drivingVector, length)
        Dim rebarCurve As Curve = Line.CreateBound(startPoint, endPoint)
        BeamTopRebarCurves.Add(rebarCurve)
        ' Bars are spread edge to edge across the inset width, so n bars leave n-1 gaps. With
        ' width 1.5, offset 0.25 and 4 bars, the spacing is 1.0/3 ≈ 0.333.
        Spacing = (m_BeamWidth - 2 * drivingOffset) / (TotalRebars - 1)
        Return BeamTopRebarCurves
    End Function
    ''' <summary>
    ''' Like GetTopRebar, but the segment comes from explicit distances along the driving vector,
    ''' and no spacing is computed. With start 1 and end 9, the bar is 8 long and begins 1 from the
    ''' start face at the inset corner.
    ''' </summary>
    Public Function GetBeamCurve(ByVal TopOffset As Double, ByVal m_StartDistance As Double, ByVal m_EndDistance As Double, ByVal m_drivingVector As XYZ,
                                ByVal m_drivingLine As Line, ByVal m_points As List(Of XYZ), ByVal m_edges As List(Of Line),
                                ByRef normal As XYZ) As List(Of Curve)
        ' Re-Order the points by the XYZHeightComparer
        ' This will make sure the first 4 points are on the same face.
        Dim heightComparer As New XYZHeightComparer()
        m_points.Sort(heightComparer)
        ' The normal is chosen as in GetTopRebar: the second sorted edge direction at the fourth
        ' sorted point.
        Dim relatedVectors As List(Of XYZ) = GetRelatedVectors(m_points.Item(3), m_edges)
        relatedVectors.Sort(heightComparer)
        normal = relatedVectors.Item(1)
        Dim offsetFromBegin As Double = m_StartDistance
        Dim length As Double = m_EndDistance - m_StartDistance
        ' Calculation 
        ' Get the top 4 rectangle points 
        Dim sweptOffsetPoints As List(Of XYZ) = OffsetPoints(TopOffset, m_points, m_edges)
        ' Get the first and last points along normal direction with the offset distance
        Dim startPoint As XYZ = sweptOffsetPoints.Item(sweptOffsetPoints.Count - 1)
        ' Origin startPoint will be moved to startPoint with the offset from the beam start face.
        startPoint = OffsetPoint(startPoint, m_drivingVector, offsetFromBegin)
        Dim endPoint As XYZ = OffsetPoint(startPoint, m_drivingVector, length)
        Dim barCurve As Curve = Line.CreateBound(startPoint, endPoint)
        Dim BeamTopRebarCurves As New List(Of Curve)
        BeamTopRebarCurves.Add(barCurve)
        Return BeamTopRebarCurves
    End Function
    ' Return rebar curve and spacing between two nearer bars.
    Friend Function GetVerticalRebar(ByVal location As VerticalRebarLocation, ByVal TotalRebars As Integer, ByVal VerticalOffset As Double,
                                     ByVal m_columnHeight As Double, ByVal m_columnWidth As Double, ByVal m_columnLength As Double,
                                     ByVal m_drivingVector As XYZ, ByVal m_drivingLine As Autodesk.Revit.DB.Line,
                                     ByVal m_points As List(Of XYZ), ByVal m_edges As List(Of Autodesk.Revit.DB.Line),
                                     ByRef Spacing As Double, ByRef normal As XYZ) As List(Of Curve)
        ' Re-Order the points by the XYZHeightComparer
        ' This will make sure the first 4 points are on the same face.
        Dim heightComparer As New XYZHeightComparer()
        m_points.Sort(heightComparer)
        Dim offsetFromBegin As Double = VerticalOffset
        ' The bar is the first length argument plus 3, so it is longer than that length, and with
        ' the column caller it extends beyond the column end.
        Dim length As Double = m_columnHeight + 3
        ' Calculation 
        Dim startPoint As XYZ = m_drivingLine.GetEndPoint(0)
        ' Get the top 4 rectangle points 
        Dim sweptOffsetPoints As List(Of XYZ) = OffsetPoints(offsetFromBegin, m_points, m_edges)
        ' The offset points are re-sorted by the same comparer, so items 0 to 3 are fixed corners
        ' that the cases below map to the four sides.
        sweptOffsetPoints.Sort(heightComparer)
        normal = New XYZ
        Dim sectionLength As Double = 0
        ' The normals are fixed world axes (+Y, -X, -Y, +X), not derived from the profile edges.
        ' The set spreads along them whatever the column's rotation in plan.
        Select Case location
            Case VerticalRebarLocation.East
                normal = New XYZ(0, 1, 0)
                ' East and West subtract cover twice from m_columnWidth, while North and South use
                ' the m_columnLength parameter. The caller's argument order decides which real
                ' dimension each gets.
                sectionLength = m_columnWidth - 2 * offsetFromBegin
                startPoint = sweptOffsetPoints.Item(1)
            Case VerticalRebarLocation.North
                normal = New XYZ(-1, 0, 0)
                sectionLength = m_columnLength - 2 * offsetFromBegin
                startPoint = sweptOffsetPoints.Item(3)
            Case VerticalRebarLocation.West
                normal = New XYZ(0, -1, 0)
                sectionLength = m_columnWidth - 2 * offsetFromBegin
                startPoint = sweptOffsetPoints.Item(2)
            Case VerticalRebarLocation.South
                normal = New XYZ(1, 0, 0)
                sectionLength = m_columnLength - 2 * offsetFromBegin
                startPoint = sweptOffsetPoints.Item(0)
        End Select
        ' Bar Qty and spacing
        Spacing = sectionLength / TotalRebars
        ' Origin startPoint will be moved to startPoint with the offset from the beam start face.
        Dim barEnd As XYZ = OffsetPoint(startPoint, m_drivingVector, length)
        Dim rebarCurve As Curve = Line.CreateBound(startPoint, barEnd)
        Dim ColumnLongitudinalCurves As New List(Of Curve)
        ColumnLongitudinalCurves.Add(rebarCurve)
        Return ColumnLongitudinalCurves
    End Function
    ''' <summary>
    ''' Returns one longitudinal bar from a chosen inset corner, with length m_EndDistance minus
    ''' m_StartDistance, plus the world-axis layout normal for that side. No spacing is computed.
    ''' </summary>
    Friend Function GetColumnCurve(location As VerticalRebarLocation, ByVal offset As Double, ByVal m_StartDistance As Double, ByVal m_EndDistance As Double,
                                      ByVal m_columnWidth As Double, ByVal m_columnLength As Double,
                                      ByVal m_drivingVector As XYZ, ByVal m_drivingLine As Autodesk.Revit.DB.Line,
                                      ByVal m_points As List(Of XYZ), ByVal m_edges As List(Of Autodesk.Revit.DB.Line),
                                      ByRef normal As XYZ) As List(Of Curve)
        ' Re-Order the points by the XYZHeightComparer
        ' This will make sure the first 4 points are on the same face.
        Dim heightComparer As New XYZHeightComparer()
        m_points.Sort(heightComparer)
        Dim length As Double = m_EndDistance - m_StartDistance
        ' Calculation 
        Dim startPoint As XYZ = m_drivingLine.GetEndPoint(0)
        Dim offsetFromBegin As Double = m_StartDistance
        ' For the four listed locations this shifted driving-line point is replaced by a profile
        ' corner, so m_StartDistance then affects only the bar length.
        startPoint = OffsetPoint(startPoint, m_drivingVector, offsetFromBegin)
        ' Get the top 4 rectangle points 
        Dim sweptOffsetPoints As List(Of XYZ) = OffsetPoints(offset, m_points, m_edges)
        sweptOffsetPoints.Sort(heightComparer)
        normal = New XYZ
        Select Case location
            Case VerticalRebarLocation.East
                normal = New XYZ(0, 1, 0)
                startPoint = sweptOffsetPoints.Item(1)
            Case VerticalRebarLocation.North
                normal = New XYZ(-1, 0, 0)
                startPoint = sweptOffsetPoints.Item(3)
            Case VerticalRebarLocation.West
                normal = New XYZ(0, -1, 0)
                startPoint = sweptOffsetPoints.Item(2)
            Case VerticalRebarLocation.South
                normal = New XYZ(1, 0, 0)
                startPoint = sweptOffsetPoints.Item(0)
        End Select
        ' Origin startPoint will be moved to startPoint with the offset from the beam start face.
        Dim barEnd As XYZ = OffsetPoint(startPoint, m_drivingVector, length)
        Dim rebarCurve As Curve = Line.CreateBound(startPoint, barEnd)
        Dim ColumnLongitudinalCurves As New List(Of Curve)
        ColumnLongitudinalCurves.Add(rebarCurve)
        Return ColumnLongitudinalCurves
    End Function

#End Region

#Region "Swept Profile"
    ''' <summary>
    ''' Appends one closed four-segment tie loop to curves, drawn through the first four cover-inset
    ''' profile points after each is moved curveOffset along the driving vector.
    ''' </summary>
    Private Function FindFrameGeometryForTransverseRebar(ByVal rebarLength As Double, ByVal spacing As Double, ByVal Offset As Double, ByVal curveOffset As Double, ByVal m_points As List(Of XYZ), ByVal m_edges As List(Of Line), ByVal m_drivingVector As XYZ, ByRef curves As List(Of Curve)) As Boolean
        ' total is worked out but not read below. The count used for the tie layout is taken by
        ' the caller.
        Dim total As Integer = CInt(rebarLength / spacing + 1) ' Spacing
        Dim rebarPoints As List(Of XYZ) = OffsetPoints(Offset, m_points, m_edges)
        Dim offsetRebarPoints As New List(Of XYZ)
        For Each p As XYZ In rebarPoints
            offsetRebarPoints.Add(OffsetPoint(p, m_drivingVector, curveOffset))
        Next
        Dim p1 As XYZ = offsetRebarPoints.Item(0)
        Dim p2 As XYZ = offsetRebarPoints.Item(1)
        Dim p3 As XYZ = offsetRebarPoints.Item(2)
        Dim p4 As XYZ = offsetRebarPoints.Item(3)
        ' The segments join points 1, 2, 4, 3 and back to 1, so each end meets the next and the
        ' loop closes. Which points are adjacent comes from the order of m_points, which the
        ' caller has sorted.
        curves.Add(Line.CreateBound(p1, p2))
        curves.Add(Line.CreateBound(p2, p4))
        curves.Add(Line.CreateBound(p4, p3))
        curves.Add(Line.CreateBound(p3, p1))
        Return True
    End Function

    ''' <summary>
    ''' Moves each profile corner by offset along both of its edge directions, keeping the input
    ''' order. Corner (0,0,0) with edges toward (2,0,0) and (0,1,0) and offset 0.1 becomes
    ''' (0.1,0.1,0). A negative offset moves it outward.
    ''' </summary>
    Friend Function OffsetPoints(ByVal offset As Double, ByVal m_points As List(Of XYZ), ByVal m_Edges As List(Of Line)) As List(Of XYZ)
        Dim offsetPointList As New List(Of XYZ)
        For Each point As XYZ In m_points
            ' GetRelatedVectors throws unless the point touches exactly two edges, so an
            ' ill-formed profile aborts the whole call.
            Dim relatedVectors As List(Of XYZ) = GetRelatedVectors(point, m_Edges)
            Dim p1 As XYZ = relatedVectors.Item(0)
            Dim p2 As XYZ = relatedVectors.Item(1)
            Dim shiftedPoint As XYZ = OffsetPoint(point, p1, offset)
            shiftedPoint = OffsetPoint(shiftedPoint, p2, offset)
            offsetPointList.Add(shiftedPoint)
        Next
        Return offsetPointList
    End Function
    ''' <summary>
    ''' Scales each component by rate. OffsetPoint applies it to a unit vector, so the result has
    ''' length equal to the offset.
    ''' </summary>
    Friend Function MultiplyVector(ByVal vector As XYZ, ByVal rate As Double) As XYZ
        Dim x As Double = vector.X * rate
        Dim y As Double = vector.Y * rate
        Dim z As Double = vector.Z * rate
        Return New XYZ(x, y, z)
    End Function
    ''' <summary>
    ''' The direction is normalised first, so only its heading matters. Edge vectors and the full
    ''' driving vector of any length give the same offset distance.
    ''' </summary>
    Friend Function OffsetPoint(ByVal point As XYZ, ByVal direction As XYZ, ByVal offset As Double) As XYZ
        Dim offsetVector As XYZ = MultiplyVector(UnitVector(direction), offset)
        Return AddXYZ(point, offsetVector)
    End Function
    ''' <summary>
    ''' Component-wise sum, used as point plus displacement.
    ''' </summary>
    Friend Function AddXYZ(ByVal p1 As XYZ, ByVal p2 As XYZ) As XYZ
        Dim x As Double = p1.X + p2.X
        Dim y As Double = p1.Y + p2.Y
        Dim z As Double = p1.Z + p2.Z
        Return New XYZ(x, y, z)
    End Function

    ''' <summary>
    ''' Sorts the shared list in place, then returns the length of the first of the two sorted edge
    ''' directions at the first point. GetColumnWidth repeats this and takes the second.
    ''' </summary>
    Private Function GetColumnLength(ByVal m_points As List(Of XYZ), ByVal m_edges As List(Of Line)) As Double
        ' Re-Order the points by the XYZHeightComparer
        ' This will make sure the first 4 points are on the same face.
        Dim heightComparer As New XYZHeightComparer()
        m_points.Sort(heightComparer)
        Dim relatedVectors As List(Of XYZ) = GetRelatedVectors(m_points.Item(0), m_edges)
        relatedVectors.Sort(heightComparer)
        Return GetLength(relatedVectors.Item(0))
    End Function

    ''' <summary>
    ''' Same lookup as GetColumnLength, but it returns the other edge at that corner, so together
    ''' they give both sides of the rectangle.
    ''' </summary>
    Private Function GetColumnWidth(ByVal m_points As List(Of XYZ), ByVal m_edges As List(Of Line)) As Double
        ' Re-Order the points by the XYZHeightComparer
        ' This will make sure the first 4 points are on the same face.
        Dim heightComparer As New XYZHeightComparer()
        m_points.Sort(heightComparer)
        Dim relatedVectors As List(Of XYZ) = GetRelatedVectors(m_points.Item(0), m_edges)
        relatedVectors.Sort(heightComparer)
        Return GetLength(relatedVectors.Item(1))
    End Function
    ''' <summary>
    ''' For each edge touching the point, adds the vector from the point to the edge's other end, so
    ''' both results point away from the corner along the profile sides.
    ''' </summary>
    Friend Function GetRelatedVectors(ByVal point As XYZ, ByVal m_edges As List(Of Line)) As List(Of XYZ)
        Dim vectors As New List(Of XYZ)
        Dim vector As XYZ
        For Each edgeLine As Line In m_edges
            ' Both ends are tested, so a zero-length edge at the point would add two vectors.
            ' Point matching depends on the tolerance in the scalar IsEqual.
            If IsEqual(point, edgeLine.GetEndPoint(0)) Then
                vector = SubXYZ(edgeLine.GetEndPoint(1), edgeLine.GetEndPoint(0))
                vectors.Add(vector)
            End If
            If IsEqual(point, edgeLine.GetEndPoint(1)) Then
                vector = SubXYZ(edgeLine.GetEndPoint(0), edgeLine.GetEndPoint(1))
                vectors.Add(vector)
            End If
        Next
        If 2 <> vectors.Count Then
            Throw New Exception("a point on swept profile should have only two direction.")
        End If
        Return vectors
    End Function
    ''' <summary>
    ''' Finds the profile face of one solid, appends its triangulated vertices to m_Points and
    ''' replaces m_edges with its single edge loop. Faces with more than one loop, such as those
    ''' with holes, are rejected.
    ''' </summary>
    Private Function GetSweptProfile(solid As Solid,
                                    ByRef m_edges As List(Of Line), ByRef m_Points As List(Of XYZ),
                                    m_transform As Autodesk.Revit.DB.Transform, m_drivingvector As XYZ, m_drivingline As Line) As Boolean
        Dim pface As Face = GetSweptProfileFace(solid, m_transform, m_drivingvector, m_transform, m_drivingline)
        If pface Is Nothing OrElse 1 <> pface.EdgeLoops.Size Then
            Return False
        End If
        ' Triangulation vertices are in the solid's coordinate space, so each goes through the
        ' instance transform before it joins the shared list.
        For Each p As XYZ In pface.Triangulate.Vertices
            m_Points.Add(TransformPoint(p, m_transform))
        Next
        m_edges = ChangeEdgeToLine(pface.EdgeLoops.Item(0), m_transform)
        If m_edges Is Nothing Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Computes Origin + x·BasisX + y·BasisY + z·BasisZ, which is the point mapped through the
    ''' transform.
    ''' </summary>
    Private Function TransformPoint(point As XYZ, transform As Autodesk.Revit.DB.Transform) As XYZ
        Dim x As Double = point.X
        Dim y As Double = point.Y
        Dim z As Double = point.Z
        Dim bx As XYZ = transform.BasisX()
        Dim bY As XYZ = transform.BasisY()
        Dim bZ As XYZ = transform.BasisZ()
        Dim Origin As XYZ = transform.Origin()
        Dim x1 As Double = x * bx.X + y * bY.X + z * bZ.X + Origin.X
        Dim y1 As Double = x * bx.Y + y * bY.Y + z * bZ.Y + Origin.Y
        Dim z1 As Double = x * bx.Z + y * bY.Z + z * bZ.Z + Origin.Z
        Return New XYZ(x1, y1, z1)
    End Function
    ''' <summary>
    ''' Each edge becomes a straight Line from its first two tessellation points. For a straight
    ''' edge those are its endpoints, and a curved edge is reduced to its first chord.
    ''' </summary>
    Private Function ChangeEdgeToLine(edges As EdgeArray, transform As Autodesk.Revit.DB.Transform) As List(Of Line)
        Dim lines As New List(Of Line)
        For Each e As Edge In edges
            Dim edgePoints = CType(e.Tessellate(), List(Of XYZ))
            Dim start As XYZ = TransformPoint(edgePoints(0), transform)
            Dim [end] As XYZ = TransformPoint(edgePoints(1), transform)
            lines.Add(Line.CreateBound(start, [end]))
        Next
        Return lines
    End Function
    ''' <summary>
    ''' Rebuilds a line through the transform from its first two tessellated points.
    ''' </summary>
    Private Function TransformEdge(inLine As Line, transform As Autodesk.Revit.DB.Transform) As Line
        Dim edgePoints = CType(inLine.Tessellate(), List(Of XYZ))
        Dim start As XYZ = TransformPoint(edgePoints(0), transform)
        Dim [end] As XYZ = TransformPoint(edgePoints(1), transform)
        Return Line.CreateBound(start, [end])
    End Function

    ''' <summary>
    ''' The first edge that is parallel or antiparallel to the driving vector gives the point where
    ''' that edge starts in the driving direction. The result is the first face passing IsVertical
    ''' that has a triangulation vertex at that point, or Nothing if no face matches.
    ''' </summary>
    Private Function GetSweptProfileFace(solid As Solid, transform As Autodesk.Revit.DB.Transform, m_drivingVector As XYZ,
                                         m_transform As Autodesk.Revit.DB.Transform, m_drivingLine As Line) As Face
        ' If no edge runs along the driving vector, the anchor stays at (0,0,0), so a match then
        ' needs a face vertex at the model origin.
        Dim pStartPoint As New XYZ
        For Each tempEdge As Edge In solid.Edges
            Dim edgePoints = CType(tempEdge.Tessellate(), List(Of XYZ))
            If 2 > edgePoints.Count Then
                Throw New Exception("All edge should be line.")
            End If
            Dim start As XYZ = TransformPoint(edgePoints(0), transform)
            Dim [end] As XYZ = TransformPoint(edgePoints(edgePoints.Count - 1), transform)
            Dim edgeVector As XYZ = SubXYZ([end], start)
            If IsSameDirection(edgeVector, m_drivingVector) Then
                pStartPoint = start
                Exit For
            End If
            If IsOppositeDirection(edgeVector, m_drivingVector) Then
                ' For an edge running against the driving vector, its end is the point nearer the
                ' driving start, so it is taken as the anchor.
                pStartPoint = [end]
                Exit For
            End If
        Next
        Dim pSweptProfile As Face = Nothing
        For Each tempFace As Face In solid.Faces
            If pSweptProfile IsNot Nothing Then
                Exit For
            End If
            If Not IsVertical(tempFace, m_drivingLine, m_transform, Nothing) Then
                Continue For
            End If
            For Each point As XYZ In tempFace.Triangulate.Vertices
                Dim testPoint As XYZ = TransformPoint(point, m_transform)
                If IsEqual(pStartPoint, testPoint) Then
                    pSweptProfile = tempFace
                    Exit For
                End If
            Next
        Next
        Return pSweptProfile
    End Function
    ''' <summary>
    ''' Compares the three coordinates through the scalar IsEqual overload. The non-short-circuit
    ''' And evaluates all three, and the result is True only when every axis matches.
    ''' </summary>
    Friend Function IsEqual(first As XYZ, second As XYZ) As Boolean
        Dim result As Boolean = True
        result = result And IsEqual(first.X, second.X)
        result = result And IsEqual(first.Y, second.Y)
        result = result And IsEqual(first.Z, second.Z)
        Return result
    End Function
#End Region

End Module
