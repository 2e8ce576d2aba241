' Creates Revit Rebar elements inside concrete beams and columns from reinforcement layers fetched
' through FindETABSReinforcementData. Each Place* routine first reads the element's solid geometry
' into a driving line, an axis vector and cross-section points and edges gathered by
' GetSweptProfile. It then walks every transverse region and layer, then every longitudinal one.
' For each layer it resolves bar and hook types, builds the bar curves from explicit 3D
' coordinates or from the section geometry, calls Rebar.CreateFromCurves, and sets a
' number-with-spacing layout. Revit only accepts these document changes inside an open
' Transaction, and any exception ends the element's processing with an AddWarning entry.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.DB.Plumbing
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection

Partial Module modImport


    ''' <summary>
    ''' Builds beam rebar from the stored layer data. The result is False only when no reinforcement
    ''' data is found for InGuid. Missing geometry, skipped layers and caught exceptions all still
    ''' return True, so True does not mean any bar was created. beam is ByRef but is only read here.
    ''' </summary>
    Private Function PlaceBeamReinforcement(ByVal AutodeskModel As S_AutoDeskModel, ByVal InGuid As String, ByRef beam As Autodesk.Revit.DB.FamilyInstance, ByVal c As Autodesk.Revit.DB.Curve) As Boolean

        Dim rebartype As RebarBarType = Nothing
        Dim uHook_type, wHook_type As RebarHookType
        Dim uHook_type_orientation, wHook_type_orientation As RebarHookOrientation
        Dim SpacingBetweenBars, rebarLength, OffsetAtStart, OffsetAtEnd As Double
        Dim inCover, inStartOffset, inEndOffset As Double
        Dim numBars As Integer
        Dim newRebar As Rebar = Nothing

        Dim TempReinfData As New rvtFrameRebarInfo

        ' TempReinfData is filled by this lookup and drives both region loops below; without it
        ' nothing else can run.
        If FindETABSReinforcementData(AutodeskModel, InGuid, TempReinfData) = False Then Return False

        Try

            Dim revitDoc As Document = pApplication.ActiveUIDocument.Document
            Dim beamLine As Autodesk.Revit.DB.Line = Nothing
            Dim centerDir As XYZ = Nothing
            Dim edges As List(Of Line) = New List(Of Line)
            Dim points As List(Of XYZ) = New List(Of XYZ)
            Dim norm As XYZ = Nothing

            ' GetBeamGeometryInformation returns False for non-concrete beams and for profiles
            ' with fewer than 4 points or edges. In that case no rebar is placed, and the function
            ' still returns True.
            If GetBeamGeometryInformation(beam, c, beamLine, centerDir, points, edges) Then

                Dim Beam_Length As Double = GetLength(centerDir)
                ' GetBeamWidth sorts the points list in place, so every later use of points in
                ' this function sees that sorted order.
                Dim Beam_Width As Double = GetBeamWidth(points, edges)

                ' Regions and layers are 1-based: the loops run from 1 to the stored counts, so a
                ' count of zero skips the loop entirely.
                For i As Integer = 1 To TempReinfData.NumberOfTransverseRebarRegions

                    For j As Integer = 1 To TempReinfData.TransverseRebars(i).NumberOfLayers

                        GetRevitTransverseReinforcementData(TempReinfData.TransverseRebars(i).TransverseRebarLayers(j), _
                                     rebartype, uHook_type, wHook_type, uHook_type_orientation, wHook_type_orientation)

                        SpacingBetweenBars = TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).Spacing
                        inCover = TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).Cover
                        inStartOffset = TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).StartOffsetDistance_FromStartFace
                        inEndOffset = TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).EndOffsetDistance_FromStartFace

                        ' The length is used only as a gate below. A layer whose end offset is not
                        ' past its start offset produces no bar.
                        rebarLength = inEndOffset - inStartOffset
                        ' The beam axis vector is passed to CreateFromCurves as the bar-plane
                        ' normal, so generated transverse curves must lie in a plane across the
                        ' beam.
                        norm = centerDir
                        numBars = TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).NumberOfBars

                        Dim ReinfCurves As List(Of Curve) = New List(Of Curve)

                        ' Without explicit curves, the shape is derived from the section points
                        ' and edges, the cover and the start offset. Otherwise the layer's own
                        ' coordinate series is joined into straight segments.
                        If Not TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).UseCurves Then
                            Call FindFrameGeometryForTransverseRebar(rebarLength, _
                                                    SpacingBetweenBars, inCover, inStartOffset, _
                                                    points, edges, norm, ReinfCurves)
                        Else
                            Call GetCurveFromSeriesOf3DCoordinates(TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).NumberOfCurvePts, _
                                                                   TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).CurveCoords, _
                                                                   TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).IsClosed, ReinfCurves)
                        End If

                        ' GetCurveFromSeriesOf3DCoordinates sets the list to Nothing when its
                        ' input fails validation, and this check then skips the layer instead of
                        ' passing Nothing to Revit.
                        If ReinfCurves IsNot Nothing Then
                            If rebarLength > 0.0 Then
                                If rebartype IsNot Nothing Then
                                    newRebar = Rebar.CreateFromCurves(revitDoc, RebarStyle.Standard, rebartype, uHook_type, wHook_type, _
                                                        beam, norm, ReinfCurves, uHook_type_orientation, wHook_type_orientation, False, True)
                                    ' The layout places numBars copies SpacingBetweenBars apart
                                    ' along the normal, starting from the first bar.
                                    newRebar.GetShapeDrivenAccessor().SetLayoutAsNumberWithSpacing(numBars, SpacingBetweenBars, True, True, True)
                                End If
                            End If

                        End If

                    Next j

                Next i

                ' Longitudinal layers reuse the same variables. Any value not reassigned for a
                ' layer, such as inCover in the UseCurves branch, keeps what the previous layer or
                ' the transverse loop left.
                For i As Integer = 1 To TempReinfData.NumberOfLongitudinalRebarRegions

                    For j As Integer = 1 To TempReinfData.LongitudinalRebars(i).NumberOfLayers

                        GetRevitLongitudinalReinforcementData(TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j), _
                                             rebartype, uHook_type, wHook_type, uHook_type_orientation, wHook_type_orientation)

                        SpacingBetweenBars = TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j).Spacing
                        OffsetAtStart = TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j).StartOffsetDistance_FromStartFace
                        OffsetAtEnd = TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j).EndOffsetDistance_FromStartFace
                        rebarLength = OffsetAtEnd - OffsetAtStart


                        Dim ReinfCurves As List(Of Curve) = New List(Of Curve)


                        If TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j).UseCurves Then
                            With TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j)

                                Call GetCurveFromSeriesOf3DCoordinates(.NumberOfCurvePts, .CurveCoords, .IsClosed, ReinfCurves)
                                ' NormalCoords is read as a 1-based triple, so indexes 1 to 3 must
                                ' exist in the stored array.
                                norm = New XYZ(.NormalCoords(1), .NormalCoords(2), .NormalCoords(3))
                                numBars = TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j).NumberOfBars
                            End With
                        Else

                            inCover = TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j).CoverFromTop
                            ' The bar count fills the beam width at the given spacing. For
                            ' example, width 1.0 and spacing 0.25 gives CInt(4.0) + 1 = 5, and
                            ' spacing 0.3 gives CInt(3.33) + 1 = 4. A zero spacing produces
                            ' infinity, CInt throws, and the Catch below records it.
                            numBars = CInt(Beam_Width / SpacingBetweenBars) + 1
                            ReinfCurves = GetBeamCurve(inCover, OffsetAtStart, OffsetAtEnd, centerDir, beamLine, points, edges, norm)

                        End If

                        If ReinfCurves IsNot Nothing Then
                            If rebarLength > 0.0 Then
                                If rebartype IsNot Nothing Then
                                    ' The first curve must be a Line. If it is an arc, DirectCast
                                    ' throws InvalidCastException, which lands in the Catch and
                                    ' stops every remaining layer of this beam.
                                    With DirectCast(ReinfCurves(0), Line)
                                        ' if the hook vectors become "ByProjection" then there is an error when Rebar.CreateFromCurves
                                        ' that is not observed when using ByDirection for their values
                                        uHook_type_orientation = ChooseHookOrientationRightOrLeft(beam, .Origin, centerDir, norm)

                                        ' Both ends get the same side, chosen from where the
                                        ' beam's bounding-box centre lies relative to the first
                                        ' curve's origin.
                                        wHook_type_orientation = uHook_type_orientation

                                        newRebar = Rebar.CreateFromCurves(revitDoc, RebarStyle.Standard, rebartype, uHook_type, wHook_type, beam, norm, ReinfCurves, uHook_type_orientation, wHook_type_orientation, False, True)
                                    End With


                                    ' With one bar, the layout call is skipped and Revit's default
                                    ' single-bar layout stays in place.
                                    If numBars > 1 Then
                                        newRebar.GetShapeDrivenAccessor().SetLayoutAsNumberWithSpacing(numBars, SpacingBetweenBars, True, True, True)
                                    End If

                                End If
                            End If

                        End If

                    Next j

                Next i

            End If

        Catch ex As Exception

            ' A single failing layer aborts all the layers and regions that follow for this beam,
            ' because the Try wraps both loops. Only one warning is recorded per beam.
            AddWarning(ex.Message, 0, "add new beam reinforcement " & beam.Id.ToString)

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Joins a 1-based flat array of x,y,z triples into straight segments. Point k uses indexes
    ''' 3k-2 to 3k, so index 0 is ignored. For example, with TotPts = 3 and coords(1..9), the
    ''' segments run from 1-3 to 4-6 and from 4-6 to 7-9, and IsClosed adds 7-9 back to 1-3. The
    ''' return value and a non-Nothing outCurves both signal success.
    ''' </summary>
    Friend Function GetCurveFromSeriesOf3DCoordinates(ByVal TotPts As Integer, ByVal inCoords() As Double, ByVal iSClosed As Boolean, ByRef outCurves As List(Of Autodesk.Revit.DB.Curve)) As Boolean

        ' The list is cleared to Nothing before validation, so callers can test outCurves alone to
        ' detect rejected input.
        outCurves = Nothing

        If inCoords Is Nothing Then Return False
        If TotPts <= 0 Then Return False
        ' The array must reach index 3 * TotPts. For 3 points, UBound must be at least 9.
        If UBound(inCoords) < (3 * TotPts) Then Return False

        outCurves = New List(Of Autodesk.Revit.DB.Curve)

        ' A series of n points yields n - 1 open segments. A single point yields an empty list,
        ' yet the function still returns True.
        For i As Integer = 1 To TotPts - 1
            Dim BegPoint As Integer = (i - 1) * 3 + 1
            Dim EndPoint As Integer = BegPoint + 3
            Dim BegXYZ As XYZ = New XYZ(inCoords(BegPoint), inCoords(BegPoint + 1), inCoords(BegPoint + 2))
            Dim EndXYZ As XYZ = New XYZ(inCoords(EndPoint), inCoords(EndPoint + 1), inCoords(EndPoint + 2))
            Dim aLine As Autodesk.Revit.DB.Curve = Line.CreateBound(BegXYZ, EndXYZ)
            outCurves.Add(aLine)
        Next i

        ' The closing segment runs from the last triple back to index 1, the first point.
        If iSClosed Then
            Dim BegPoint As Integer = (TotPts - 1) * 3 + 1
            Dim EndPoint As Integer = 1
            Dim BegXYZ As XYZ = New XYZ(inCoords(BegPoint), inCoords(BegPoint + 1), inCoords(BegPoint + 2))
            Dim EndXYZ As XYZ = New XYZ(inCoords(EndPoint), inCoords(EndPoint + 1), inCoords(EndPoint + 2))
            Dim aLine As Autodesk.Revit.DB.Curve = Line.CreateBound(BegXYZ, EndXYZ)
            outCurves.Add(aLine)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the midpoint of the element's bounding box as seen in the document's active view.
    ''' The result can change with that view, and it is False when there is no active view or no
    ''' box.
    ''' </summary>
    Private Function GetElementBoundingBoxCenter(ByVal elem As FamilyInstance, ByRef center As XYZ) As Boolean

        If elem.Document Is Nothing OrElse elem.Document.ActiveView Is Nothing Then
            Return False
        End If
        Dim bbox As BoundingBoxXYZ = elem.BoundingBox(elem.Document.ActiveView)
        If bbox Is Nothing Then
            Return False
        End If

        Dim xc As Double = (bbox.Min.X + bbox.Max.X) / 2
        Dim yc As Double = (bbox.Min.Y + bbox.Max.Y) / 2
        Dim zc As Double = (bbox.Min.Z + bbox.Max.Z) / 2

        center = New XYZ(xc, yc, zc)

        Return True

    End Function

    ''' <summary>
    ''' Picks a hook side from the horizontal quadrant of the vector, ignoring Z. X&gt;0 and Y&gt;=0
    ''' gives Right, so (1,0) is Right. X&lt;=0 and Y&gt;0 gives Left, so (0,1) is Left. X&lt;0 and
    ''' Y&lt;=0 gives Left, so (-1,0) is Left. Everything else, including (0,-1) and the zero
    ''' vector, gives Right.
    ''' </summary>
    Private Function ChooseHookOrientationRightOrLeft(ByVal DrivingVector As XYZ) As Autodesk.Revit.DB.Structure.RebarHookOrientation

        DrivingVector = UnitVector(DrivingVector)

        If DrivingVector.X > 0 AndAlso DrivingVector.Y >= 0 Then
            Return RebarHookOrientation.Right
        ElseIf DrivingVector.X <= 0 AndAlso DrivingVector.Y > 0 Then
            Return RebarHookOrientation.Left
        ElseIf DrivingVector.X < 0 AndAlso DrivingVector.Y <= 0 Then
            Return RebarHookOrientation.Left
        Else
            Return RebarHookOrientation.Right
        End If

    End Function

    ''' <summary>
    ''' Decides the hook side by testing which side of the bar plane the element's centre lies on.
    ''' For example, driving (1,0,0) and normal (0,0,1) give a right vector of (0,-1,0). An element
    ''' centre toward -Y from the insertion point gives a dot product of 1, which returns Left.
    ''' </summary>
    Private Function ChooseHookOrientationRightOrLeft(ByVal elem As FamilyInstance, ByVal InsertionPoint As XYZ, ByVal DrivingVector As XYZ, ByVal Normal As XYZ) As Autodesk.Revit.DB.Structure.RebarHookOrientation

        DrivingVector = UnitVector(DrivingVector)
        Normal = UnitVector(Normal)

        ' The cross product is perpendicular to both the bar direction and the plane normal, so it
        ' points across the bar within its plane.
        Dim rightVector As XYZ = CrossXYZ(DrivingVector, Normal)
        rightVector = UnitVector(rightVector)
        Dim elemCenter As XYZ = Nothing

        If GetElementBoundingBoxCenter(elem, elemCenter) Then

            ' The vector from the bar's insertion point to the element's centre is normalised so
            ' that only its direction matters in the dot product.
            Dim vectorToElem As XYZ = SubXYZ(elemCenter, InsertionPoint)
            vectorToElem = UnitVector(vectorToElem)

            Dim rightDotProduct As Double = DotXYZ(rightVector, vectorToElem)

            ' Only the sign of the DotXYZ result decides here. A positive value gives Left, and
            ' zero or negative gives Right.
            If rightDotProduct < 1.5707963267948966 AndAlso rightDotProduct > 0.0 Then
                Return RebarHookOrientation.Left
            Else
                Return RebarHookOrientation.Right
            End If

        Else
            ' Without a usable bounding box, Left is returned by default.
            Return RebarHookOrientation.Left
        End If

    End Function

    ''' <summary>
    ''' Fills the driving line, the axis vector, and the cross-section points and edges for a
    ''' concrete beam. Points and edges are appended to the caller's lists, so callers pass empty
    ''' lists. Afterwards the section is shifted in X and Y so that the mean of its points sits on
    ''' the driving line's origin.
    ''' </summary>
    Private Function GetBeamGeometryInformation(ByVal beam As FamilyInstance, c As Autodesk.Revit.DB.Curve, ByRef drivingLine As Line, ByRef drivingVector As XYZ, ByRef points As List(Of XYZ), ByRef edges As List(Of Line)) As Boolean

        ' Beams of any other material are rejected before any geometry work.
        If beam.StructuralMaterialType <> StructuralMaterialType.Concrete Then Return False

        Dim geomOptions As Options = pApplication.Application.Create.NewGeometryOptions()
        geomOptions.ComputeReferences = True
        geomOptions.IncludeNonVisibleObjects = True

        ' Fine detail with non-visible objects included gives the solid that rebar needs to be
        ' hosted against.
        geomOptions.DetailLevel = ViewDetailLevel.Fine

        Dim revitDoc As Document = pApplication.ActiveUIDocument.Document
        Dim beamElement As Autodesk.Revit.DB.Element = revitDoc.GetElement(beam.Id)

        ' There are three attempts in order: the instance geometry, the same element fetched again
        ' by Id, and finally the family's original geometry. References are turned off for the
        ' last one before the call.
        Dim geomElem As GeometryElement = beam.Geometry(geomOptions)

        If geomElem Is Nothing Then
            geomElem = beamElement.Geometry(geomOptions)
        End If

        If geomElem Is Nothing Then
            geomOptions.ComputeReferences = False
            geomElem = beam.GetOriginalGeometry(geomOptions)
        End If

        If geomElem Is Nothing Then Return False

        Dim geomObjItor As IEnumerator(Of GeometryObject) = geomElem.GetEnumerator()

        ' An empty geometry element ends the search here. The iterator is Reset below before the
        ' real walk.
        If geomObjItor.MoveNext() = False Then Return False

        Dim familyBeamTransform As Transform
        Dim beamProfile As SweptProfile = Nothing

        ' A swept profile whose driving curve is a Line supplies the axis. A non-line profile
        ' leaves drivingLine and drivingVector untouched, which is Nothing for the callers in this
        ' module.
        If beam.HasSweptProfile Then
            beamProfile = beam.GetSweptProfile()
        End If

        If beamProfile IsNot Nothing Then
            If TypeOf beamProfile.GetDrivingCurve() Is Line Then

                Dim profileLine As Line = DirectCast(beamProfile.GetDrivingCurve(), Line)
                drivingLine = profileLine
                drivingVector = SubXYZ(profileLine.GetEndPoint(1), profileLine.GetEndPoint(0))

            End If
        Else
            ' Without a swept profile, the passed curve c must be a Line; any other curve type
            ' makes DirectCast throw.
            Dim curveLine As Line = DirectCast(c, Line)
            drivingLine = curveLine
            drivingVector = SubXYZ(curveLine.GetEndPoint(1), curveLine.GetEndPoint(0))
        End If

        geomObjItor.Reset()

        While geomObjItor.MoveNext()
            Dim Inst As GeometryInstance = TryCast(geomObjItor.Current, GeometryInstance)

            ' Solids inside a family instance are read from the symbol geometry and placed with
            ' the instance's transform. Solids with no faces or edges are skipped.
            If Inst IsNot Nothing Then
                Dim geomObjItor2 As IEnumerator(Of GeometryObject) = Inst.SymbolGeometry.GetEnumerator()
                Do While geomObjItor2.MoveNext()
                    Dim TheSolid As Solid = TryCast(geomObjItor2.Current, Solid)

                    If TheSolid IsNot Nothing AndAlso Not (TheSolid.Faces.Size = 0 Or TheSolid.Edges.Size = 0) Then
                        familyBeamTransform = Inst.Transform

                        Call GetSweptProfile(TheSolid, edges, points, familyBeamTransform, drivingVector, drivingLine)

                    End If

                Loop

            Else

                Dim TheSolid As Solid = TryCast(geomObjItor.Current, Solid)

                If TheSolid IsNot Nothing Then
                    If TheSolid Is Nothing Then Continue While

                    If TheSolid.Faces.Size = 0 Or TheSolid.Edges.Size = 0 Then
                        Continue While
                    End If


                    ' A solid that sits directly on the element gets a frame built from the
                    ' driving line. X runs along the axis, Z points up, Y is Z cross X, and the
                    ' origin is lowered by 1.0 in Z.
                    familyBeamTransform = Transform.Identity
                    familyBeamTransform.Origin = New XYZ(drivingLine.Origin.X, drivingLine.Origin.Y, drivingLine.Origin.Z - 1.0)
                    familyBeamTransform.BasisX = drivingLine.Direction
                    familyBeamTransform.BasisZ = New XYZ(0, 0, 1)
                    familyBeamTransform.BasisY = CrossXYZ(familyBeamTransform.BasisZ, familyBeamTransform.BasisX)

                    Call GetSweptProfile(TheSolid, edges, points, familyBeamTransform, drivingVector, drivingLine)

                End If
            End If

        End While

        ' At least 4 section points and 4 edges are required; anything smaller is treated as no
        ' usable profile.
        If points.Count < 4 Or edges.Count < 4 Then Return False

        Dim lineOrigin_X As Double = drivingLine.Origin.X
        Dim lineOrigin_Y As Double = drivingLine.Origin.Y


        Dim PointsAveX As Double = 0.0
        Dim PointsAveY As Double = 0.0
        ' The plain average of the vertices, not an area centroid, stands in as the section
        ' centre.
        For W As Integer = 0 To (points.Count - 1)
            PointsAveX = (PointsAveX + points(W).X)
            PointsAveY = (PointsAveY + points(W).Y)
        Next W

        PointsAveX = PointsAveX / (points.Count)
        PointsAveY = PointsAveY / (points.Count)


        ' so the drivingLine is not necessarily at the center of the cross-section
        ' this coul happrn in case of top bottom the center of the top for example
        Dim dX As Double = lineOrigin_X - PointsAveX
        Dim dY As Double = lineOrigin_Y - PointsAveY

        Dim newTransform As Transform = Transform.Identity

        newTransform.Origin = New XYZ(dX, dY, 0.0)

        ' For example, a line origin at (10,5) and a point average at (9.5,5) give dX = 0.5. Every
        ' point and edge then moves +0.5 in X, and Z is never shifted.
        If dX <> 0.0 OrElse dY <> 0.0 Then
            For W As Integer = 0 To (points.Count - 1)
                points(W) = TransformPoint(points(W), newTransform)
            Next W

            For Wcv As Integer = 0 To (edges.Count - 1)

                edges(Wcv) = TransformEdge(edges(Wcv), newTransform)
            Next Wcv

        End If

        Return True

    End Function

    ''' <summary>
    ''' Maps the layer's stored names and orientations to Revit bar type, hook types and hook sides.
    ''' It always returns True, and callers skip the layer themselves when the bar type comes back
    ''' Nothing.
    ''' </summary>
    Private Function GetRevitTransverseReinforcementData(ByVal info As rvtFrameRebarInfoTransverseLayer, ByRef rebartype As RebarBarType, _
                                                    ByRef startHook As RebarHookType, ByRef endHook As RebarHookType, _
                                                    ByRef startOrient As RebarHookOrientation, ByRef endOrient As RebarHookOrientation) As Boolean

        rebartype = GetRebarBarType(info.BarTypeFamilyName)
        startHook = GetRebarHookType(info.StartHook.HookTypeFamilyName)
        endHook = GetRebarHookType(info.EndHook.HookTypeFamilyName)
        startOrient = GetRebarHookOrientation(info.StartHook.HookOrientation)
        endOrient = GetRebarHookOrientation(info.EndHook.HookOrientation)

        Return True

    End Function

    ''' <summary>
    ''' Does the same mapping for longitudinal layers. The hook sides set here are overwritten later
    ''' for beams and for columns without explicit curves.
    ''' </summary>
    Private Function GetRevitLongitudinalReinforcementData(ByVal info As rvtFrameRebarInfoLongitudinalLayer, ByRef rebartype As RebarBarType, _
                                                 ByRef startHook As RebarHookType, ByRef endHook As RebarHookType, _
                                                 ByRef startOrient As RebarHookOrientation, ByRef endOrient As RebarHookOrientation) As Boolean

        rebartype = GetRebarBarType(info.BarTypeFamilyName)
        startHook = GetRebarHookType(info.StartHook.HookTypeFamilyName)
        endHook = GetRebarHookType(info.EndHook.HookTypeFamilyName)
        startOrient = GetRebarHookOrientation(info.StartHook.HookOrientation)
        endOrient = GetRebarHookOrientation(info.EndHook.HookOrientation)

        Return True

    End Function

    ''' <summary>
    ''' Sorts the caller's points list in place with XYZHeightComparer. It collects the edge vectors
    ''' tied to the first point, sorts them the same way, and returns the length of the first one.
    ''' The list must be non-empty, because index 0 is read directly.
    ''' </summary>
    Private Function GetBeamWidth(ByVal m_points As List(Of XYZ), ByVal m_edges As List(Of Line)) As Double

        Dim heightComparer As XYZHeightComparer = New XYZHeightComparer()

        m_points.Sort(heightComparer)

        Dim relatedVectors As List(Of XYZ) = GetRelatedVectors(m_points(0), m_edges)

        relatedVectors.Sort(heightComparer)

        Return GetLength(relatedVectors(0))

    End Function

    ''' <summary>
    ''' Uses the same sort as GetBeamWidth but returns the second vector's length, so at least two
    ''' related vectors must exist.
    ''' </summary>
    Private Function GetBeamHeight(ByVal m_points As List(Of XYZ), ByVal m_edges As List(Of Line)) As Double

        Dim heightComparer As XYZHeightComparer = New XYZHeightComparer()
        m_points.Sort(heightComparer)
        Dim relatedVectors As List(Of XYZ) = GetRelatedVectors(m_points(0), m_edges)
        relatedVectors.Sort(heightComparer)
        Return GetLength(relatedVectors(1))

    End Function

    ''' <summary>
    ''' Builds column rebar much as the beam routine does. It returns False only when no
    ''' reinforcement data is found, and True otherwise, even after a caught exception.
    ''' </summary>
    Private Function PlaceColumnReinforcement(ByVal AutoDeskModel As S_AutoDeskModel, ByVal InGuid As String, ByVal column As FamilyInstance) As Boolean

        Dim c As Line = Nothing
        Dim centerLn As XYZ = Nothing
        Dim edges As List(Of Line) = New List(Of Line)
        Dim points As List(Of XYZ) = New List(Of XYZ)
        Dim rebartype As RebarBarType = Nothing
        Dim uHook_type, wHook_type As RebarHookType
        Dim uHook_type_orientation, wHook_type_orientation As RebarHookOrientation
        Dim SpacingBetweenBars, rebarLength As Double
        Dim inCover, inStartOffset, inEndOffset As Double
        Dim numBars As Integer
        Dim newRebar As Rebar = Nothing
        ' centerLn is still Nothing at this point, so norm starts as Nothing. Each layer assigns
        ' it before use.
        Dim norm As XYZ = centerLn

        Dim TempReinfData As New rvtFrameRebarInfo ' a structure that holds all reinforcement data for our frame object (all levels)

        If FindETABSReinforcementData(AutoDeskModel, InGuid, TempReinfData) = False Then Return False

        Try

            Dim revitDoc As Document = pApplication.ActiveUIDocument.Document

            ' Non-concrete columns and profiles with fewer than 4 points or edges produce no
            ' rebar.
            If GetColumnGeometryInformation(column, c, centerLn, points, edges) Then

                Dim Axis_Length As Double = GetLength(centerLn)
                Dim Column_Length As Double = GetColumnLength(points, edges)
                Dim Column_Width As Double = GetColumnWidth(points, edges)


                ' Transverse layers follow exactly the same path as in PlaceBeamReinforcement,
                ' with the column axis as the bar-plane normal.
                For i As Integer = 1 To TempReinfData.NumberOfTransverseRebarRegions


                    For j As Integer = 1 To TempReinfData.TransverseRebars(i).NumberOfLayers

                        GetRevitTransverseReinforcementData(TempReinfData.TransverseRebars(i).TransverseRebarLayers(j), _
                                                       rebartype, uHook_type, wHook_type, uHook_type_orientation, wHook_type_orientation)

                        SpacingBetweenBars = TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).Spacing
                        inCover = TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).Cover
                        inStartOffset = TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).StartOffsetDistance_FromStartFace
                        inEndOffset = TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).EndOffsetDistance_FromStartFace
                        rebarLength = inEndOffset - inStartOffset
                        norm = centerLn
                        numBars = TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).NumberOfBars


                        Dim ReinfCurves As List(Of Curve) = New List(Of Curve)

                        If Not TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).UseCurves Then
                            Call FindFrameGeometryForTransverseRebar(rebarLength, _
                                                    SpacingBetweenBars, inCover, inStartOffset, _
                                                    points, edges, norm, ReinfCurves)
                        Else
                            Call GetCurveFromSeriesOf3DCoordinates(TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).NumberOfCurvePts, _
                                                                   TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).CurveCoords, _
                                                                   TempReinfData.TransverseRebars(i).TransverseRebarLayers(j).IsClosed, ReinfCurves)
                        End If

                        If ReinfCurves IsNot Nothing Then

                            If rebarLength > 0.0 Then
                                If rebartype IsNot Nothing Then
                                    newRebar = Rebar.CreateFromCurves(revitDoc, RebarStyle.Standard, rebartype, uHook_type, wHook_type, _
                                                        column, norm, ReinfCurves, uHook_type_orientation, wHook_type_orientation, False, True)
                                    newRebar.GetShapeDrivenAccessor().SetLayoutAsNumberWithSpacing(numBars, SpacingBetweenBars, True, True, True)
                                End If
                            End If


                        End If

                    Next j

                Next i

                ' This part of the reinforecment handling is NOT tested so far

                For i As Integer = 1 To TempReinfData.NumberOfLongitudinalRebarRegions

                    For j As Integer = 1 To TempReinfData.LongitudinalRebars(i).NumberOfLayers

                        GetRevitLongitudinalReinforcementData(TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j), _
                                                     rebartype, uHook_type, wHook_type, uHook_type_orientation, wHook_type_orientation)

                        Dim ReinfCurves As List(Of Curve) = New List(Of Curve)


                        ' With explicit curves, the count, spacing and normal all come from the
                        ' layer data.
                        If TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j).UseCurves Then

                            With TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j)
                                Call GetCurveFromSeriesOf3DCoordinates(.NumberOfCurvePts, .CurveCoords, .IsClosed, ReinfCurves)
                                norm = New XYZ(.NormalCoords(1), .NormalCoords(2), .NormalCoords(3))
                                numBars = TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j).NumberOfBars
                                SpacingBetweenBars = TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j).Spacing
                            End With


                        Else

                            inCover = TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j).CoverFromTop
                            inStartOffset = TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j).StartOffsetDistance_FromStartFace
                            inEndOffset = TempReinfData.LongitudinalRebars(i).LongitudinalRebarLayers(j).EndOffsetDistance_FromStartFace
                            ' Without explicit curves, one bar set is generated at the East
                            ' location from cover, offsets, width and length. The bar type, both
                            ' hook sides and the count are then fixed rather than read from the
                            ' layer.
                            ReinfCurves = GetColumnCurve(VerticalRebarLocation.East, inCover, inStartOffset, inEndOffset, Column_Width, Column_Length, centerLn, c, points, edges, norm)
                            rebartype = GetRebarBarType("#9")

                            wHook_type_orientation = RebarHookOrientation.Left
                            uHook_type_orientation = RebarHookOrientation.Left
                            numBars = 3
                            ' The three bars are spread evenly between the covers. For example,
                            ' width 2.0 and cover 0.25 give (2.0 - 0.5) / 2 = 0.75.
                            SpacingBetweenBars = (Column_Width - 2 * inCover) / (numBars - 1)

                        End If


                        ' Here the curves, bar type and length are not checked before the call.
                        ' Nothing or an empty list raises inside Revit and ends up in the Catch.
                        newRebar = Rebar.CreateFromCurves(revitDoc, RebarStyle.Standard, rebartype, uHook_type, wHook_type, _
                                                        column, norm, ReinfCurves, uHook_type_orientation, wHook_type_orientation, False, True)

                        ' The layout is applied only for more than one bar and a positive spacing,
                        ' so a zero or negative spacing keeps the single bar.
                        If numBars > 1 And SpacingBetweenBars > 0.0 Then
                            Call newRebar.GetShapeDrivenAccessor().SetLayoutAsNumberWithSpacing(numBars, SpacingBetweenBars, True, True, True)
                        End If

                    Next j

                Next i


            End If


        Catch ex As Exception

            ' As with beams, one failing layer stops all later layers and regions for this column.
            AddWarning(ex.Message, 0, "add new column reinforcement " & column.Id.ToString)

        End Try

        Return True

    End Function


    ''' <summary>
    ''' Collects a column's driving line, axis vector, and section points and edges. Unlike the beam
    ''' version it has no geometry fallbacks, no detail-level setting and no centring shift, and it
    ''' reads only solids nested in geometry instances.
    ''' </summary>
    Private Function GetColumnGeometryInformation(ByVal column As FamilyInstance, ByRef drivingLine As Line, ByRef drivingVector As XYZ, ByRef points As List(Of XYZ), ByRef edges As List(Of Line)) As Boolean

        Dim geomOptions As Options = pApplication.Application.Create.NewGeometryOptions()
        geomOptions.ComputeReferences = True
        geomOptions.IncludeNonVisibleObjects = True
        Dim geomElem As GeometryElement = column.Geometry(geomOptions)

        If geomElem Is Nothing Then Return False

        Dim geomObjItor As IEnumerator(Of GeometryObject) = geomElem.GetEnumerator()

        ' The material check comes after geometry has been fetched, and non-concrete columns
        ' return False.
        If column.StructuralMaterialType <> StructuralMaterialType.Concrete Then Return False

        If geomElem IsNot Nothing AndAlso geomObjItor.MoveNext() Then

            Dim familyColumnTransform As Transform
            ' The swept profile is read without a HasSweptProfile test. A non-line driving curve
            ' leaves drivingLine and drivingVector as Nothing.
            Dim columnProfile As SweptProfile = column.GetSweptProfile()

            If columnProfile IsNot Nothing Then
                If TypeOf columnProfile.GetDrivingCurve() Is Line Then

                    Dim profileLine As Line = DirectCast(columnProfile.GetDrivingCurve(), Line)
                    drivingLine = profileLine
                    drivingVector = SubXYZ(profileLine.GetEndPoint(1), profileLine.GetEndPoint(0))

                End If
            End If

            geomObjItor.Reset()

            ' Each non-empty solid from the symbol geometry goes to GetSweptProfile with the
            ' instance transform, appending to the caller's lists.
            While geomObjItor.MoveNext()
                Dim Inst As GeometryInstance = TryCast(geomObjItor.Current, GeometryInstance)

                If Inst IsNot Nothing Then
                    Dim geomObjItor2 As IEnumerator(Of GeometryObject) = Inst.SymbolGeometry.GetEnumerator()
                    While geomObjItor2.MoveNext()
                        Dim TheSolid As Solid = TryCast(geomObjItor2.Current, Solid)

                        If TheSolid IsNot Nothing AndAlso TheSolid.Faces.Size <> 0 AndAlso TheSolid.Edges.Size <> 0 Then
                            familyColumnTransform = Inst.Transform

                            Call GetSweptProfile(TheSolid, edges, points, familyColumnTransform, drivingVector, drivingLine)

                        End If
                    End While
                End If
            End While

            ' The same minimum as for beams applies: at least 4 points and 4 edges.
            If points.Count < 4 Then Return False
            If edges.Count < 4 Then Return False

            Return True

        End If


        ' This line is reached only when the geometry element has no objects to enumerate.
        Return False

    End Function

End Module
