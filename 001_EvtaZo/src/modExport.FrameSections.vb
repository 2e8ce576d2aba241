' Turns Revit framing members into export records. An analytical model is reduced to a point list,
' and a single active arc is also handed to ExportOneArc. Comma-joined external GUIDs are read
' from extensible storage, and a rotation angle is taken from the location or from fallback
' parameters. Every type of a member's family is written into the rvtLines auto-section arrays,
' using the parameter list chosen by matching the upper-cased family name. These routines share
' module-level state: pApplication, CurrentRevitLanguage and strAngle.
Option Strict Off
Option Explicit On

Imports REX.ContentGenerator.Families
Imports REX.ContentGenerator.Families.Types
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports REX.ContentGenerator
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports REX.Framework.UI
Imports System.Text

Partial Module modExport

#Region "------- Get Analytical Curve Points -------"
    ''' <summary>
    ''' no more modification to analytic model. all the completions are integrated by autodesk during export
    ''' </summary>
    Friend Function GetFamilyInstancePoints(ByVal model As AnalyticalModel, ByRef arcNo As Integer) As List(Of XYZ)
        ' A missing model gives Nothing, and arcNo is written only in the single-arc branch, so
        ' callers must check for Nothing and pre-set arcNo.
        If model Is Nothing Then Return Nothing
        ' We will always use analytic curves for frame and column, even their analytic model have multiple
        ' curves.  The multiple-curve analytic model usually happen for foundation (comprising of isolated foundation, 
        ' wall foundation, and strip footing) and ramp.  Both of them do not have import problem.
        Dim curveList As IList(Of Curve) = model.GetCurves(AnalyticalCurveType.RawCurves)
        ' Raw curves decide the shape of the result; with none, the function returns Nothing
        ' instead of an empty list.
        If curveList Is Nothing OrElse curveList.Count = 0 Then Return Nothing
        Dim arcList As IList(Of Curve) = model.GetCurves(AnalyticalCurveType.ActiveCurves)
        ' hasArc is True only when the active curves are exactly one Arc, and then it overrides
        ' the raw curves whatever their count.
        Dim hasArc As Boolean = arcList IsNot Nothing AndAlso arcList.Count = 1 AndAlso TypeOf (arcList(0)) Is Arc
        Dim pointsList As List(Of XYZ)

        ' With several raw curves and no single arc, each curve's tessellation is appended in
        ' curve order with no de-duplication of shared endpoints.
        If curveList.Count > 1 And hasArc = False Then
            pointsList = New List(Of XYZ)
            For Each curve As Curve In curveList
                pointsList.AddRange(curve.Tessellate())
            Next
        Else
            Dim curve As Curve = curveList(0)
            ' A single straight raw curve yields exactly two points, start then end, with no
            ' intermediate points.
            If TypeOf (curve) Is Line And hasArc = False Then
                Dim p1, p2 As XYZ
                p1 = curve.GetEndPoint(0)
                p2 = curve.GetEndPoint(1)
                pointsList = New List(Of XYZ) From {p1, p2}
            ElseIf hasArc Then
                ' For example, three raw curves plus one active Arc land here: points come from
                ' the arc's tessellation and arcNo receives the number returned by ExportOneArc.
                pointsList = New List(Of XYZ)(arcList(0).Tessellate())
                Dim CircularArc1 As Arc = TryCast(arcList(0), Arc)
                arcNo = ExportOneArc(CircularArc1)
            Else
                ' Any other single non-line curve is tessellated into an approximating polyline.
                pointsList = New List(Of XYZ)(curve.Tessellate())
            End If
        End If
        Return pointsList
    End Function

    ''' <summary>
    ''' Returns the joined GUID text, first seeded from RetrieveETABSSAPorSAFEGUID, which also fills
    ''' SAP2000GUID and SAFEGUID by reference. A Nothing instance returns "" and leaves both ByRef
    ''' strings untouched.
    ''' </summary>
    Private Function RetrieveFrameMemberETABSGuids(f As FamilyInstance, ByRef SAP2000GUID As String, ByRef SAFEGUID As String) As String
        '04062013
        If f Is Nothing Then Return ""
        ' Clears the ByRef outputs so values the caller passed in are not reported when no GUID is
        ' stored.
        SAP2000GUID = ""
        SAFEGUID = ""
        RetrieveFrameMemberETABSGuids = RetrieveETABSSAPorSAFEGUID(f, SAP2000GUID, SAFEGUID)
        'end 04062013
        Try
            Dim eh_schema As Schema = RevitDBUtils.GetEvtaZoGuidSchema(False)
            ' The EvtaZo schema is preferred, and the ZenleLixXRevit 2018 schema is used only when the
            ' first one is not found.
            If eh_schema Is Nothing Then eh_schema = RevitDBUtils.GetZenleLixXRevit2018GuidSchema(False)

            ' The entity is read only when one of the two schemas exists.
            Dim eh_entity As Entity = If(eh_schema Is Nothing, Nothing, f.GetEntity(eh_schema))
            Dim etabsList As IList(Of String) = Nothing

            If eh_entity IsNot Nothing AndAlso eh_entity.Schema IsNot Nothing Then
                Dim revitUniqueId As String = eh_entity.Get(Of String)(eh_schema.GetField("RevitUniqueId"))
                ' The stored UniqueId must match the element. A mismatch means the entity came
                ' along with a copied element, and "" is returned, discarding the seeded result as
                ' well.
                If f.UniqueId = revitUniqueId Then
                    etabsList = eh_entity.Get(Of IList(Of String))(eh_schema.GetField("ETABSGuids"))
                Else
                    'is copy of original member - just ignore holding reference to original member ETABS Id
                    Return ""
                End If
            Else
                ' The 2013 schema is consulted only when the newer entity is absent, and its data
                ' is taken without a UniqueId check.
                Dim eh13_schema As Schema = RevitDBUtils.GetZenleLixXRevit2013GuidSchema()
                Dim eh13_entity As Entity = If(eh13_schema Is Nothing, Nothing, f.GetEntity(eh13_schema))
                If eh13_entity IsNot Nothing AndAlso eh13_entity.Schema IsNot Nothing Then
                    etabsList = eh13_entity.Get(Of IList(Of String))(eh13_schema.GetField("ETABSGuids"))
                End If
            End If

            ' An absent or empty list keeps the value seeded from RetrieveETABSSAPorSAFEGUID.
            If etabsList IsNot Nothing AndAlso etabsList.Count > 0 Then
                Dim sb As StringBuilder = New StringBuilder()
                Dim index As Integer = 0
                ' Joins with commas and no trailing separator; for example, {"A","B","C"} becomes
                ' "A,B,C".
                For Each etabsId As String In etabsList
                    If index > 0 Then
                        sb.Append(","c)
                    End If
                    sb.Append(etabsId)
                    index = index + 1
                Next

                RetrieveFrameMemberETABSGuids = sb.ToString()
            End If
        Catch ex As Exception
        End Try

        ' Exceptions from the storage lookup are swallowed, so the result is whatever was last
        ' assigned before the failure.
        Return RetrieveFrameMemberETABSGuids
    End Function

    ''' <summary>
    ''' Writes pt1 into x1/y1/z1 and pt2 into x2/Y2/z2 of the caller's rline.
    ''' </summary>
    Private Sub SetRvtLineEndPoints(ByRef rline As rvtLines, pt1 As XYZ, pt2 As XYZ, isStart As Boolean, isEnd As Boolean)
        rline.x1 = pt1.X
        rline.y1 = pt1.Y
        rline.z1 = pt1.Z
        rline.x2 = pt2.X
        rline.Y2 = pt2.Y
        rline.z2 = pt2.Z

    End Sub

    ''' <summary>
    ''' Resolves rotation in a fixed order. A point-located instance uses its location rotation.
    ''' Otherwise it tries INSTANCE_ROTATION_PARAM, then a parameter looked up by the localized
    ''' angle name, then STRUCTURAL_BEND_DIR_ANGLE, and returns 0 if none exist.
    ''' </summary>
    Private Function GetFramingMemberRotation(famInstance As FamilyInstance) As Double
        Dim familyParameter As Parameter
        If TypeOf (famInstance.Location) Is LocationPoint Then
            ' The assignment from Location relies on Option Strict Off for the implicit narrowing
            ' cast.
            Dim lp As LocationPoint = famInstance.Location
            GetFramingMemberRotation = lp.Rotation
        Else
            'strAngle                
            familyParameter = famInstance.Parameter(BuiltInParameter.INSTANCE_ROTATION_PARAM)
            If Not familyParameter Is Nothing Then
                GetFramingMemberRotation = familyParameter.AsDouble()
            Else
                ' The name lookup uses strAngle, replaced by the resource string when Revit runs
                ' in Simplified Chinese.
                Dim strAngle1 As String = strAngle
                If CurrentRevitLanguage = Autodesk.Revit.ApplicationServices.LanguageType.Chinese_Simplified Then
                    strAngle1 = My.Resources.strAngle
                End If
                familyParameter = famInstance.LookupParameter(strAngle1)
                If Not familyParameter Is Nothing Then
                    GetFramingMemberRotation = familyParameter.AsDouble()
                Else
                    familyParameter = famInstance.Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE)
                    If Not familyParameter Is Nothing Then
                        GetFramingMemberRotation = familyParameter.AsDouble()
                    Else
                        GetFramingMemberRotation = 0
                    End If
                End If
            End If
        End If
    End Function
#End Region

    ''' <summary>
    ''' Maps an upper-cased family name to the parameter names read per type. There are three
    ''' outcomes: a populated list, an empty list for recognised steel families, or Nothing for
    ''' anything unrecognised.
    ''' </summary>
    Private Function IsKnownRevitSectionFamily(sectiontype As String) As List(Of String)

        Select Case sectiontype
            'Steel
            Case "C-CHANNEL-COLUMN", "DOUBLE C-CHANNEL-COLUMN", "HP-BEARING PILE-COLUMN", "HSS-HOLLOW STRUCTURAL SECTION-COLUMN", "HSS-ROUND HOLLOW STRUCTURAL SECTION-COLUMN", "L-ANGLE-COLUMN", "M-MISCELLANEOUS WIDE FLANGE-COLUMN", "PIPE-COLUMN", "WRF-WELDED REDUCED FLANGE-COLUMN", "WWF-WELDED WIDE FLANGE-COLUMN", "W-WIDE FLANGE-COLUMN"
                ' An empty list rather than Nothing marks the family as known. The caller tests
                ' only for Nothing, so ExportOneSectionParameters still runs, with no names.
                Return New List(Of String)     'steel cannot import rect column as sect

            Case "CONCRETE-RECTANGULAR-COLUMN"
                Return RectangularSectionParameters
            Case "CONCRETE-ROUND-COLUMN", "CONCRETE-SQUARE-COLUMN", "PRECAST-SQUARE COLUMN"
                Return SquareOrRoundSectionParameters
            Case "PRECAST-RECTANGULAR COLUMN", "PRECAST-RECTANGULAR COLUMN WITH BEARING", "PRECAST-RECTANGULAR COLUMN WITH CONE-SHAPED FORK BEARING", "PRECAST-RECTANGULAR COLUMN WITH CORBELS", "PRECAST-RECTANGULAR COLUMN WITH MULTI LAYER CORBELS", "PRECAST-RECTANGULAR COLUMN WITH RECTANGULAR FORK BEARING"
                Return PrecastRectangularSectionParameters
            Case "ROUND BAR"
                Return RoundBarSectionParameters
            Case "PLATE"
                Return PlateSectionParameters

            ' Concrete rectangular beams and pan joists reuse the same list as rectangular
            ' concrete columns.
            Case "CONCRETE-RECTANGULAR BEAM", "PAN JOIST"
                Return RectangularSectionParameters

            Case "PRECAST-RECTANGULAR BEAM"
                Return PrecastRectangularSectionParameters
            Case "PRECAST-RECTANGULAR BEAM WITH CUT END"
                Return PrecastRectangularCutEndSectionParameters
            Case "PRECAST-SINGLE TEE"
                Return PrecastSingleTeeParameters
            Case "PRECAST-INVERTED TEE", "PRECAST-L SHAPED BEAM"
                Return PrecastLShapedTeeOrInvertedTeeParameters
            Case "PRECAST-DOUBLE TEE"
                Return PrecastDoubleTeeParameters
            Case "PRECAST-CONCRETE DOUBLE TEES"
                Return PrecastDoubleTeesParameters
            Case "PRECAST-SOLID FLAT SLAB"
                Return PrecastSlabParameters

            ' Timber and lumber columns reuse the plate parameter list, not the rectangular wood
            ' one.
            Case "DIMENSION LUMBER-COLUMN", "GLULAM-SOUTHERN PINE-COLUMN", "GLULAM-WESTERN SPECIES-COLUMN", "PSL-PARALLEL STRAND LUMBER-COLUMN", "TIMBER-COLUMN"
                Return PlateSectionParameters

            Case "DIMENSION LUMBER", "GLULAM-SOUTHERN PINE", "GLULAM-WESTERN SPECIES", "LVL-LAMINATED VENEER LUMBER", "TIMBER", "PLYWOOD WEB JOIST"
                Return RectangularWoodSectionParameters
            Case "OPEN WEB JOIST", "TJL WOOD OPEN WEB JOIST", "TJS WOOD OPEN WEB JOIST"
                Return WoodOpenJoistSectionParameters

            Case "BG JOIST GIRDER", "CASTELLATED BEAM", "C-CHANNEL", "CELLULAR BEAM", "DOUBLE C-CHANNEL", "G JOIST GIRDER", "HSS-HOLLOW STRUCTURAL SECTION", "HSS-ROUND STRUCTURAL TUBING", "K-SERIES BAR JOIST-ANGLE WEB", "K-SERIES BAR JOIST-ROD WEB", "L-ANGLE", "LH-SERIES BAR JOIST", "LL-DOUBLE ANGLE", "MC-MISCELLANEOUS CHANNEL", "M-MISCELLANEOUS WIDE FLANGE", "S-AMERICAN STANDARD", "MT-STRUCTURAL TEE", "ST-STRUCTURAL TEE", "VG JOIST GIRDER", "WT-STRUCTURAL TEE", "W-WIDE FLANGE"
                Return New List(Of String)     'steel cannot import beam and joist as sect

            ' Matching is an exact string comparison, so names must arrive already upper-cased, as
            ' the exporter supplies them.
            Case Else
                Return Nothing
        End Select

    End Function

    Private Function IsExportableREXSectionShape(rexsectionType As ESectionType) As Boolean
        ' The Static set is built once, on the first call, and reused afterwards.
        Static KnownRexSectionTypes As SortedSet(Of ESectionType) = New SortedSet(Of ESectionType) From {
        ESectionType.SECTION_TYPE_ROUND_BAR_SECTION,
        ESectionType.SECTION_TYPE_SQUARE_SOLID_SECTION,
        ESectionType.SECTION_TYPE_RECTANGULAR_SECTION,
        ESectionType.SECTION_TYPE_PLATE_SECTION,
        ESectionType.SECTION_TYPE_DOUBLE_TEE_SECTION,
        ESectionType.SECTION_TYPE_DOUBLE_TEES_SECTION,
        ESectionType.SECTION_TYPE_L_SHAPED_TEE_SECTION,
        ESectionType.SECTION_TYPE_SINGLE_TEE_SECTION,
        ESectionType.SECTION_TYPE_PRECAST_RECTANGULAR_SECTION,
        ESectionType.SECTION_TYPE_PRECAST_RECTANGULAR_CUT_END_SECTION,
        ESectionType.SECTION_TYPE_SOLID_FLAT_SLAB_SECTION
    }
        Return KnownRexSectionTypes.Contains(rexsectionType)
    End Function

#Region "------Export Framing Member-----------"
    'family symbol, which may be from different family that this instance belonged
    Private Sub ExportKnownFamilyTypesAsSectionAndAutoSections(famSymbol As FamilySymbol, ByRef rLine As rvtLines)
        ' Fills the auto-section arrays with every type of famSymbol's family and points
        ' rLine.Section at the entry whose name matches famSymbol. A missing document or family
        ' leaves rLine unchanged.
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        Dim fam As Family = famSymbol.Family
        If doc Is Nothing Or fam Is Nothing Then Exit Sub
        Dim ids As ICollection(Of ElementId) = fam.GetFamilySymbolIds()
        Dim x As Integer = ids.Count
        ' The upper bound is x, so the arrays hold x+1 slots. For example, a family with three
        ' types gives length 4, with the family name in slot 0 and the types in slots 1–3, while
        ' NumberAutoSections is 3.
        rLine.AutoSectionNames = New String(x) {} 'Keep this to 0 based for labels etc... 
        rLine.AutoSections = New rvtSection(x) {} 'Keep this to 0 based for labels etc... 
        rLine.NumberAutoSections = x
        rLine.AutoSectionNames(0) = RevitDBUtils.ImperialFamilyOrParameterName(fam.Name)
        Dim sectionType As String = RevitDBUtils.ImperialFamilyOrParameterName(UCASEX(fam.Name))
        Dim knownSectionParams As List(Of String) = IsKnownRevitSectionFamily(sectionType)
        ' x now serves as a 1-based slot index and advances only for ids that resolve to a
        ' FamilySymbol.
        x = 1
        For Each famSymbolId As ElementId In ids
            Dim fSymbol As FamilySymbol = TryCast(doc.GetElement(famSymbolId), FamilySymbol)
            If fSymbol IsNot Nothing Then
                rLine.AutoSectionNames(x) = Trim(fSymbol.Name)
                rLine.AutoSections(x).Name = Trim(fSymbol.Name)
                ' Every auto section gets the same Type, the upper-cased family name that also
                ' drove the parameter lookup.
                rLine.AutoSections(x).Type = sectionType
                'affects straight beams with revit sections exported as revit sections for different workplanes
                rLine.AutoSections(x).ID = fSymbol.Id.IntegerValue
                If Not knownSectionParams Is Nothing Then
                    ExportOneSectionParameters(rLine.AutoSections(x), knownSectionParams, fSymbol)
                End If
                ' The stored name is trimmed but famSymbol.Name is not. If no type matches,
                ' rLine.Section keeps its previous value.
                If Trim(fSymbol.Name) = famSymbol.Name Then
                    rLine.Section = rLine.AutoSections(x)
                End If

                x = x + 1
            End If
        Next
    End Sub

#End Region
End Module
