' Converts Revit structural data into fields of an rvtLines record: section names and parameter
' lists, rigid-link end offsets, and release flags. Section data comes from one of three places: a
' family's names kept as an unconverted section, a copy from another line, or a REX section
' description mapped onto a named section type with converted dimensions. The rigid-link functions
' move a member end from its node to the far end of the link curve and record that link. The
' release readers turn Revit release-type parameters into six integers, and the Get...Releases
' subs add them into one IR array, start values once and end values doubled.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports REX.ContentGenerator.Families

Partial Friend Module modExport


    ''' <summary>
    ''' Records a family symbol whose section is not converted. Only the family name is kept, as the
    ''' single auto-section name, and the section is identified by symbol name and element id. The
    ''' section type and parameters are left as they were.
    ''' </summary>
    Private Sub ExportUnKnownFamilyTypeAsSection(ByVal famSymbol As FamilySymbol, ByRef rLine As rvtLines)

        ' ReDim with upper bound 0 leaves one slot in each array and discards any earlier auto
        ' sections. Slot 0 is filled while the count is set to 0, the same layout the REX
        ' converter writes below.
        ReDim rLine.AutoSectionNames(0)
        ReDim rLine.AutoSections(0)
        rLine.NumberAutoSections = 0
        ' The family name goes through RevitDBUtils.ImperialFamilyOrParameterName before it is
        ' stored, as the REX path does for its section type name.
        rLine.AutoSectionNames(0) = RevitDBUtils.ImperialFamilyOrParameterName(famSymbol.FamilyName)
        rLine.Section.Name = Trim(famSymbol.Name)
        rLine.Section.ID = famSymbol.Id.IntegerValue

    End Sub


    ''' <summary>
    ''' Copies section data from one line to another. The target arrays are reallocated to the
    ''' source's count, so anything the target held before is lost. The source arrays must hold at
    ''' least NumberAutoSections + 1 entries, or the loop indexes past their end.
    ''' </summary>
    Private Sub DuplicateSectionAndAutoSections(ByVal rlineSource As rvtLines, ByRef rlineTarget As rvtLines)

        Dim i As Integer
        Dim n As Integer

        n = rlineSource.NumberAutoSections

        rlineTarget.NumberAutoSections = rlineSource.NumberAutoSections

        ' ReDim to upper bound n gives n + 1 slots, indices 0 to n, so n = 2 copies three entries.
        ' With n = 0, the layout the export routines here write, slot 0 is still copied.
        ReDim rlineTarget.AutoSectionNames(n)
        ReDim rlineTarget.AutoSections(n)

        For i = 0 To n
            rlineTarget.AutoSectionNames(i) = rlineSource.AutoSectionNames(i)
            rlineTarget.AutoSections(i) = rlineSource.AutoSections(i)
        Next

        rlineTarget.Section = rlineSource.Section


    End Sub

    ''' <summary>
    ''' Maps a REX section description onto a section type name and an ordered list of values. Each
    ''' Case fills rexparams in the order of its parameter-name list, because names and values are
    ''' later paired by index. Members whose StructuralType is Column get a "-COLUMN" name where the
    ''' Case has one. rLine is changed only when the check after the Select passes; otherwise the
    ''' sub returns and leaves it as it was.
    ''' </summary>
    Private Sub ExportFamilySectionParametersWithRexConverter(ByVal rexparameters As REXSectionParamDescription, _
                                                        ByVal famName As String, _
                                                        ByVal symbolName As String, _
                                                        ByVal strtype As StructuralType, _
                                                        ByRef rLine As rvtLines)

        ' Every REX dimension is multiplied by OneMeterInFeet before export. For example, a b of 1.0
        ' becomes about 3.2808.


        Dim sectype As ESectionType = rexparameters.SectionType
        Dim dimensions As REXSectionParamDimensions = rexparameters.Dimensions
        Dim rexparams As New List(Of Double)()
        Dim zenleLixParameters As List(Of String) = Nothing
        Dim zenleLixSectionName As String = ""

        Select Case sectype

            Case ESectionType.Channel
                rexparams.Add(dimensions.b * OneMeterInFeet)
                rexparams.Add((dimensions.h + 2 * dimensions.tf) * OneMeterInFeet)
                rexparams.Add(dimensions.tf * OneMeterInFeet)
                rexparams.Add(dimensions.tw * OneMeterInFeet)
                zenleLixParameters = SteelISectionParameters
                If strtype = StructuralType.Column Then
                    zenleLixSectionName = "C-CHANNEL-COLUMN"
                Else
                    zenleLixSectionName = "C-CHANNEL"
                End If

            Case ESectionType.DiameterCircular
                ' Taking the larger of b and d picks whichever of the two the description fills
                ' in. For example, b = 0 and d = 0.4 yield 0.4 m, about 1.3123.
                rexparams.Add(Math.Max(dimensions.b * OneMeterInFeet, dimensions.d * OneMeterInFeet))
                zenleLixParameters = RoundBarSectionParameters
                zenleLixSectionName = "ROUND BAR"

            ' Takes the same single value as DiameterCircular but uses a different parameter list
            ' and section name, and has no column variant.
            Case ESectionType.Circular
                rexparams.Add(Math.Max(dimensions.b * OneMeterInFeet, dimensions.d * OneMeterInFeet))
                zenleLixParameters = SquareOrRoundSectionParameters
                zenleLixSectionName = "CONCRETE-ROUND-COLUMN"

            Case ESectionType.BuiltUpBoxGirder, ESectionType.BuiltUpBoxGirder1C
                rexparams.Add(dimensions.b * OneMeterInFeet)
                rexparams.Add((dimensions.h + 2 * dimensions.tf) * OneMeterInFeet)
                rexparams.Add(dimensions.tf * OneMeterInFeet)
                rexparams.Add(dimensions.tw * OneMeterInFeet)
                zenleLixParameters = SteelISectionParameters
                zenleLixSectionName = "BUILT-UP-BOX"

                'http://rex.autodesk.com/Generic/REXSectionParams.html#isectionunsymmetrictype
            Case ESectionType.ISectionUnsymmetricType
                rexparams.Add(dimensions.b * OneMeterInFeet)
                rexparams.Add((dimensions.h + 2 * dimensions.tf) * OneMeterInFeet)
                rexparams.Add(dimensions.tf * OneMeterInFeet)
                rexparams.Add(dimensions.tw * OneMeterInFeet)
                zenleLixParameters = SteelISectionParameters
                If strtype = StructuralType.Column Then
                    zenleLixSectionName = "W-WIDE FLANGE-COLUMN"
                Else
                    zenleLixSectionName = "W-WIDE FLANGE"
                End If

            Case ESectionType.AsymmetricISection
                rexparams.Add(dimensions.b1 * OneMeterInFeet)
                rexparams.Add(dimensions.b2 * OneMeterInFeet)
                rexparams.Add((dimensions.h + dimensions.tf1 + dimensions.tf2) * OneMeterInFeet)
                rexparams.Add(dimensions.tf1 * OneMeterInFeet)
                rexparams.Add(dimensions.tf2 * OneMeterInFeet)
                rexparams.Add(dimensions.tw * OneMeterInFeet)

            Case ESectionType.VoidedTee
                rexparams.Add(dimensions.b * OneMeterInFeet)
                rexparams.Add(dimensions.h * OneMeterInFeet)
                ' The third and fourth values are the differences b - tw and h - tf, not the
                ' thicknesses themselves. For example, b = 0.6 and tw = 0.2 give 0.4 m, about
                ' 1.3123.
                rexparams.Add((dimensions.b - dimensions.tw) * OneMeterInFeet)
                rexparams.Add((dimensions.h - dimensions.tf) * OneMeterInFeet)
                zenleLixParameters = PrecastLShapedTeeOrInvertedTeeParameters
                zenleLixSectionName = "PRECAST-L SHAPED BEAM"

            Case ESectionType.Rectangular
                rexparams.Add(dimensions.b * OneMeterInFeet)
                rexparams.Add(dimensions.h * OneMeterInFeet)
                zenleLixParameters = RectangularSectionParameters
                If strtype = StructuralType.Column Then
                    zenleLixSectionName = "CONCRETE-RECTANGULAR-COLUMN"
                Else
                    zenleLixSectionName = "CONCRETE-RECTANGULAR BEAM"
                End If

            Case ESectionType.RectangularHSS
                rexparams.Add(dimensions.b * OneMeterInFeet)
                rexparams.Add(dimensions.h * OneMeterInFeet)
                rexparams.Add(dimensions.t * OneMeterInFeet)
                zenleLixParameters = RectangularTubeSectionParameters
                If strtype = StructuralType.Column Then
                    zenleLixSectionName = "HSS-HOLLOW STRUCTURAL SECTION-COLUMN"
                Else
                    zenleLixSectionName = "HSS-HOLLOW STRUCTURAL SECTION"
                End If

            Case ESectionType.PrecastSingleTee
                rexparams.Add(dimensions.b * OneMeterInFeet)
                ' Depth here adds one flange thickness to h, whereas the I-type cases above add
                ' two.
                rexparams.Add((dimensions.h + dimensions.tf) * OneMeterInFeet)
                rexparams.Add(dimensions.tw * OneMeterInFeet)
                rexparams.Add(dimensions.tf * OneMeterInFeet)
                rexparams.Add(dimensions.tw * OneMeterInFeet)
                zenleLixParameters = RexPrecastSingleTeeParameters
                zenleLixSectionName = "PRECAST-Single TEE"

            Case ESectionType.RoundHssTube
                'default is round tube
                rexparams.Add(dimensions.d * OneMeterInFeet)
                rexparams.Add(dimensions.t * OneMeterInFeet)
                zenleLixParameters = RoundTubeSectionParameters
                If strtype = StructuralType.Column Then
                    zenleLixSectionName = "HSS-ROUND HOLLOW STRUCTURAL SECTION-COLUMN"
                Else
                    zenleLixSectionName = "HSS-ROUND STRUCTURAL TUBING"
                End If

                'Not handled
                '    http://rex.autodesk.com/Generic/REXSectionParams.html#58
            Case ESectionType.PrecastInvertedTee, _
                 ESectionType.AReinforcement, _
                 ESectionType.ChannelTypeI, ESectionType.ChannelTypeIOutOfPlane, _
                 ESectionType.UPnCPtype, ESectionType.UEType, ESectionType.UNPlusCWebType, _
                 ESectionType.EType, ESectionType.EZType, ESectionType.HPShape

                'ignore all others
                Return

            ' Any section type not listed also returns without touching rLine, the same as the
            ' explicitly ignored types above.
            Case Else
                Return

        End Select

        'Both should be non-null and have the same number of items
        If Not zenleLixParameters Is Nothing AndAlso
           rexparams.Count = zenleLixParameters.Count AndAlso
           Not String.IsNullOrEmpty(zenleLixSectionName) Then

            ' Resets the auto sections to the same one-slot, zero-count layout that
            ' ExportUnKnownFamilyTypeAsSection writes.
            ReDim rLine.AutoSectionNames(0)
            ReDim rLine.AutoSections(0)

            rLine.NumberAutoSections = 0
            rLine.AutoSectionNames(0) = famName

            With rLine.Section
                .Name = symbolName
                ' The section type comes from the REX-derived name chosen in the Select. The
                ' family name only goes into the auto-section slot.
                .Type = RevitDBUtils.ImperialFamilyOrParameterName(zenleLixSectionName)

                'Allocate parameters and load into zenlelix
                .NumberParameters = zenleLixParameters.Count
                ' Parameters is used 1-based. ReDim to NumberParameters creates NumberParameters +
                ' 1 slots, index 0 stays unused, and that is why the loop writes to i + 1. For
                ' example, a rectangle with b = 0.3 and h = 0.5 gets Parameters(1) ≈ 0.984 and
                ' Parameters(2) ≈ 1.640.
                ReDim .Parameters(.NumberParameters)
                For i As Integer = 0 To zenleLixParameters.Count - 1
                    .Parameters(i + 1).Name = zenleLixParameters(i)
                    .Parameters(i + 1).DValue = rexparams(i)
                Next
            End With

        End If

    End Sub


    ''' <summary>
    ''' Compares both link endpoints with NodePoint1. The endpoint farther from the node becomes the
    ''' member's new start x1, y1, z1, and RigidLinkI runs from that point back to the node. Returns
    ''' True only when rLine was changed. It returns False with nothing changed when the curve is
    ''' Nothing or both endpoints lie within TOL of the node.
    ''' </summary>
    Private Function ExportStartRigidLink(ByRef revitLine As rvtLines, ByVal rigidLink As Curve) As Boolean

        ' TOL is 1/120, about 0.00833 — a tenth of an inch when lengths are in feet, the Revit
        ' API's internal length unit.
        Dim TOL As Double = 1 / (12.0 * 10)

        If rigidLink Is Nothing Then
            Return False
        End If

        Dim pt0, pt1 As XYZ
        Dim pt2 As XYZ

        pt0 = rigidLink.GetEndPoint(0)
        pt1 = rigidLink.GetEndPoint(1)

        Dim d0, d1 As Double
        d0 = revitLine.NodePoint1.DistanceTo(pt0)
        d1 = revitLine.NodePoint1.DistanceTo(pt1)

        ' A link whose two ends both sit within TOL of the node is treated as no link. For
        ' example, both ends 0.005 away return False.
        If d0 < TOL And d1 < TOL Then
            Return False
        End If

        revitLine.RigidLinkI.alive = True
        ' pt2 holds the node position. NodePoint1 itself is not changed; only the member's start
        ' coordinates move.
        pt2 = revitLine.NodePoint1
        ' Example: NodePoint1 at (0,0,0) and a link from (0,0,0) to (0,0,1) give d0 = 0 < d1 = 1.
        ' The start moves to (0,0,1), and RigidLinkI spans (0,0,1) to (0,0,0). A curve drawn the
        ' other way reaches the same result through the Else branch. Equal distances also go to
        ' the Else branch and use pt0.
        If d0 < d1 Then
            revitLine.x1 = pt1.X
            revitLine.y1 = pt1.Y
            revitLine.z1 = pt1.Z

            revitLine.RigidLinkI.x1 = pt1.X
            revitLine.RigidLinkI.y1 = pt1.Y
            revitLine.RigidLinkI.z1 = pt1.Z
            revitLine.RigidLinkI.x2 = pt2.X
            revitLine.RigidLinkI.y2 = pt2.Y
            revitLine.RigidLinkI.z2 = pt2.Z

        Else
            revitLine.x1 = pt0.X
            revitLine.y1 = pt0.Y
            revitLine.z1 = pt0.Z

            revitLine.RigidLinkI.x1 = pt0.X
            revitLine.RigidLinkI.y1 = pt0.Y
            revitLine.RigidLinkI.z1 = pt0.Z
            revitLine.RigidLinkI.x2 = pt2.X
            revitLine.RigidLinkI.y2 = pt2.Y
            revitLine.RigidLinkI.z2 = pt2.Z

        End If

        Return True

    End Function

    ''' <summary>
    ''' Mirrors ExportStartRigidLink for NodePoint2, writing x2, Y2, z2 and RigidLinkJ. RigidLinkJ
    ''' likewise stores the far endpoint as its x1..z1 and the node as its x2..z2, so both links
    ''' list the offset point first.
    ''' </summary>
    Private Function ExportEndRigidLink(ByRef revitLine As rvtLines, ByVal rigidLink As Curve) As Boolean

        Dim TOL As Double = 1 / (12.0 * 10)

        If rigidLink Is Nothing Then
            Return False
        End If

        Dim pt0, pt1 As XYZ
        Dim pt2 As XYZ

        pt0 = rigidLink.GetEndPoint(0)
        pt1 = rigidLink.GetEndPoint(1)

        Dim d0, d1 As Double
        d0 = revitLine.NodePoint2.DistanceTo(pt0)
        d1 = revitLine.NodePoint2.DistanceTo(pt1)

        If d0 < TOL And d1 < TOL Then
            Return False
        End If


        ' alive is set only after the degenerate-link check, so a link that is effectively a point
        ' leaves RigidLinkJ as it was.
        revitLine.RigidLinkJ.alive = True
        pt2 = revitLine.NodePoint2
        If d0 < d1 Then
            revitLine.x2 = pt1.X
            revitLine.Y2 = pt1.Y
            revitLine.z2 = pt1.Z

            revitLine.RigidLinkJ.x1 = pt1.X
            revitLine.RigidLinkJ.y1 = pt1.Y
            revitLine.RigidLinkJ.z1 = pt1.Z
            revitLine.RigidLinkJ.x2 = pt2.X
            revitLine.RigidLinkJ.y2 = pt2.Y
            revitLine.RigidLinkJ.z2 = pt2.Z
        Else
            revitLine.x2 = pt0.X
            revitLine.Y2 = pt0.Y
            revitLine.z2 = pt0.Z

            revitLine.RigidLinkJ.x1 = pt0.X
            revitLine.RigidLinkJ.y1 = pt0.Y
            revitLine.RigidLinkJ.z1 = pt0.Z
            revitLine.RigidLinkJ.x2 = pt2.X
            revitLine.RigidLinkJ.y2 = pt2.Y
            revitLine.RigidLinkJ.z2 = pt2.Z

        End If

        Return True

    End Function

    ''' <summary>
    ''' Reads the column's bottom release type and returns six integers in the order FX, FY, FZ, MX,
    ''' MY, MZ. Codes 0 to 2 map to fixed patterns, and code 3 reads each component parameter. Any
    ''' other code, or any exception while reading, logs a warning with the element id and returns
    ''' Nothing, so callers must test for Nothing.
    ''' </summary>
    Friend Function GetColumnBottomReleasesList(ByVal elem As Element) As List(Of Integer)

        ' These Static lists are built once and shared across calls. Code 0 releases nothing, code
        ' 1 releases the three moments, and code 2 releases MY and MZ only. Callers must not
        ' modify a returned list, because every later element with the same code would see the
        ' change.
        Static CachedIdListOne As New List(Of Integer)(New Integer() {0, 0, 0, 0, 0, 0})
        Static CachedIdListTwo As New List(Of Integer)(New Integer() {0, 0, 0, 1, 1, 1})
        Static CachedIdListThree As New List(Of Integer)(New Integer() {0, 0, 0, 0, 1, 1})

        Try

            Dim nBottom As Integer = elem.Parameter(BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_TYPE).AsInteger
            Select Case nBottom
                Case 0
                    Return CachedIdListOne
                Case 1
                    Return CachedIdListTwo
                Case 2
                    Return CachedIdListThree
                Case 3
                    ' Custom releases get a fresh list on each call, so each element's own
                    ' parameter values are returned.
                    Return New List(Of Integer)(6) From
                            {
                            elem.Parameter(BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_FX).AsInteger,
                            elem.Parameter(BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_FY).AsInteger,
                            elem.Parameter(BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_FZ).AsInteger,
                            elem.Parameter(BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_MX).AsInteger,
                            elem.Parameter(BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_MY).AsInteger,
                            elem.Parameter(BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_MZ).AsInteger
                            }
                Case Else
                    modLogFile.AddWarning("release code out of range", elem.Id.IntegerValue, "retrieve Revit column releases")
                    Return Nothing
            End Select
        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, elem.Id.IntegerValue, "retrieve Revit column releases")
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Adds the bottom values unchanged into IR(1) to IR(6); IR(0) is not touched, and IR needs an
    ''' upper bound of at least 6. When the list is Nothing, IR is left as it was, so a failed read
    ''' counts as no release at the bottom.
    ''' </summary>
    Private Sub GetColumnBottomReleases(ByVal elem As Element, ByRef IR As Integer())

        Dim bottomRelease As List(Of Integer) = GetColumnBottomReleasesList(elem)

        If bottomRelease IsNot Nothing Then
            For i As Integer = 1 To 6
                IR(i) += bottomRelease(i - 1)
            Next
        End If

    End Sub


    ''' <summary>
    ''' Same scheme as the bottom reader but with the top release parameters, and with its own
    ''' separate static lists.
    ''' </summary>
    Friend Function GetColumnTopReleasesList(ByVal elem As Element) As List(Of Integer)

        Static CachedIdListFour As New List(Of Integer)(New Integer() {0, 0, 0, 0, 0, 0})
        Static CachedIdListFive As New List(Of Integer)(New Integer() {0, 0, 0, 1, 1, 1})
        Static CachedIdListSix As New List(Of Integer)(New Integer() {0, 0, 0, 0, 1, 1})

        Try

            Dim nTop As Integer = elem.Parameter(BuiltInParameter.STRUCTURAL_TOP_RELEASE_TYPE).AsInteger
            Select Case nTop
                Case 0
                    Return CachedIdListFour
                Case 1
                    Return CachedIdListFive
                Case 2
                    Return CachedIdListSix
                Case 3  'custom
                    Return New List(Of Integer)(6) From
                            {
                            elem.Parameter(BuiltInParameter.STRUCTURAL_TOP_RELEASE_FX).AsInteger,
                            elem.Parameter(BuiltInParameter.STRUCTURAL_TOP_RELEASE_FY).AsInteger,
                            elem.Parameter(BuiltInParameter.STRUCTURAL_TOP_RELEASE_FZ).AsInteger,
                            elem.Parameter(BuiltInParameter.STRUCTURAL_TOP_RELEASE_MX).AsInteger,
                            elem.Parameter(BuiltInParameter.STRUCTURAL_TOP_RELEASE_MY).AsInteger,
                            elem.Parameter(BuiltInParameter.STRUCTURAL_TOP_RELEASE_MZ).AsInteger
                            }
                Case Else
                    modLogFile.AddWarning("release code out of range", elem.Id.IntegerValue, "retrieve Revit column releases")
                    Return Nothing
            End Select
        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, elem.Id.IntegerValue, "retrieve Revit column releases")
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Together with GetColumnBottomReleases, each IR slot ends up as bottom + 2 × top. For
    ''' example, bottom code 1 and top code 2 on a zeroed IR give 0,0,0,1,3,3 in slots 1 to 6, where
    ''' 3 means released at both ends.
    ''' </summary>
    Private Sub GetColumnTopReleases(ByVal elem As Element, ByRef IR As Integer())


        Dim topRelease As List(Of Integer) = GetColumnTopReleasesList(elem)

        If topRelease IsNot Nothing Then
            For i As Integer = 1 To 6
                'code in modExport expects if start is fixed then end is fixed so mult by 2
                IR(i) += topRelease(i - 1) * 2
            Next
        End If

    End Sub


    ''' <summary>
    ''' Framing-member counterpart of the column readers. It uses the START release parameters, has
    ''' its own static lists, and logs its warnings as framing-member failures.
    ''' </summary>
    Friend Function GetStartFrameReleasesList(ByVal elem As Element) As List(Of Integer)

        Static CachedIdListSeven As New List(Of Integer)(New Integer() {0, 0, 0, 0, 0, 0})
        Static CachedIdListEight As New List(Of Integer)(New Integer() {0, 0, 0, 1, 1, 1})
        Static CachedIdListNine As New List(Of Integer)(New Integer() {0, 0, 0, 0, 1, 1})

        Try
            ' The release type is read inside the Try, so a failure on this first read also ends
            ' in the Catch and returns Nothing.
            Select Case elem.Parameter(BuiltInParameter.STRUCTURAL_START_RELEASE_TYPE).AsInteger
                Case 0
                    Return CachedIdListSeven
                Case 1
                    Return CachedIdListEight
                Case 2
                    Return CachedIdListNine
                Case 3
                    Return New List(Of Integer)(6) From
                           {
                           elem.Parameter(BuiltInParameter.STRUCTURAL_START_RELEASE_FX).AsInteger,
                           elem.Parameter(BuiltInParameter.STRUCTURAL_START_RELEASE_FY).AsInteger,
                           elem.Parameter(BuiltInParameter.STRUCTURAL_START_RELEASE_FZ).AsInteger,
                           elem.Parameter(BuiltInParameter.STRUCTURAL_START_RELEASE_MX).AsInteger,
                           elem.Parameter(BuiltInParameter.STRUCTURAL_START_RELEASE_MY).AsInteger,
                           elem.Parameter(BuiltInParameter.STRUCTURAL_START_RELEASE_MZ).AsInteger
                           }
                Case Else
                    modLogFile.AddWarning("release code out of range", elem.Id.IntegerValue, "retrieve Revit framing member releases")
                    Return Nothing
            End Select
        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, elem.Id.IntegerValue, "retrieve Revit framing member releases")
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Start values are added once, giving the start half of the encoding that GetEndFrameReleases
    ''' completes.
    ''' </summary>
    Private Sub GetStartFrameReleases(ByVal elem As Element, ByRef IR As Integer())

        Dim startRelease As List(Of Integer) = GetStartFrameReleasesList(elem)
        If startRelease IsNot Nothing Then
            For i As Integer = 1 To 6
                IR(i) += startRelease(i - 1)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Same as GetStartFrameReleasesList but reads the END release parameters.
    ''' </summary>
    Friend Function GetEndFrameReleaseslist(ByVal elem As Element) As List(Of Integer)


        Static CachedIdListTen As New List(Of Integer)(New Integer() {0, 0, 0, 0, 0, 0})
        Static CachedIdListEleven As New List(Of Integer)(New Integer() {0, 0, 0, 1, 1, 1})
        Static CachedIdListTwelve As New List(Of Integer)(New Integer() {0, 0, 0, 0, 1, 1})

        Try
            Select Case elem.Parameter(BuiltInParameter.STRUCTURAL_END_RELEASE_TYPE).AsInteger
                Case 0
                    Return CachedIdListTen
                Case 1
                    Return CachedIdListEleven
                Case 2
                    Return CachedIdListTwelve
                Case 3
                    Return New List(Of Integer)(6) From
                           {
                           elem.Parameter(BuiltInParameter.STRUCTURAL_END_RELEASE_FX).AsInteger,
                           elem.Parameter(BuiltInParameter.STRUCTURAL_END_RELEASE_FY).AsInteger,
                           elem.Parameter(BuiltInParameter.STRUCTURAL_END_RELEASE_FZ).AsInteger,
                           elem.Parameter(BuiltInParameter.STRUCTURAL_END_RELEASE_MX).AsInteger,
                           elem.Parameter(BuiltInParameter.STRUCTURAL_END_RELEASE_MY).AsInteger,
                           elem.Parameter(BuiltInParameter.STRUCTURAL_END_RELEASE_MZ).AsInteger
                           }
                Case Else
                    modLogFile.AddWarning("release code out of range", elem.Id.IntegerValue, "retrieve Revit framing member releases")
                    Return Nothing
            End Select
        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, elem.Id.IntegerValue, "retrieve Revit framing member releases")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Because IR is accumulated with +=, the caller must reset it before each member. For example,
    ''' start code 0 and end code 1 on a zeroed IR leave slots 1 to 3 at 0 and set slots 4 to 6 to
    ''' 2, meaning released at the end only.
    ''' </summary>
    Private Sub GetEndFrameReleases(ByVal elem As Element, ByRef IR As Integer())

        Dim endRelease As List(Of Integer) = GetEndFrameReleaseslist(elem)
        If endRelease IsNot Nothing Then

            For i As Integer = 1 To 6
                ' ZenleLix expects releases to be the same at the ends of a frame so multiply by two to end up
                ' with the start and end have fixed or pinned conditions on the same degrees of freedom
                IR(i) += endRelease(i - 1) * 2
            Next i
        End If

    End Sub


End Module
