' Reads structural data from Revit elements into the module's export records: frame justification
' turned into a cardinal point, section and footing dimensions, load values and material
' properties. Footings are appended to the shared RevitProjectFootings array under the
' NumberRevitProjectFootings counter, with progress written to sForm.lstActivity. Materials are
' read from the material's structural asset when one exists and otherwise from the material's own
' parameters, through two helpers that leave a field unchanged when a parameter is missing or
' cannot be read. Load conversion rewrites the shared load arrays in place, so it must run once,
' after the loads are collected. Elements are looked up in the document of
' pApplication.ActiveUIDocument.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.Revit.UI

Partial Module modExport

    '************************************************************************************
    'Module Level Variable	Section
    '************************************************************************************
    'NEW LISTS OF OBJECT ARAYS

    '**************************************************************************************
    ' SUPPORT MODULE FUNCTIONS
    '**************************************************************************************

    '************************************************************
    'NEW table of cardinal points.
    'Returns data with same indexing as used for ZENLELIX "slab" objects and shell constraints"
    '
    '           7-----------8-----------9
    '           !                       !
    '           !                       !
    '           !                       !
    '           !                       !
    '           !                       !
    '           4           5           6
    '           !                       !
    '           !                       !
    '           !                       !
    '           !                       !
    '           !                       !
    '           !                       !
    '           1-----------2-----------3
    '************************************************************

    Private Function GetFrameCardinalPoint(ByVal fam As FamilyInstance,
                                           ByRef startGeometryOffsetZ As Double,
                                           ByRef startGeometryOffsetY As Double,
                                           ByRef endGeometryOffsetZ As Double,
                                           ByRef endGeometryOffsetY As Double) As Integer

        'returns a figure of type XJustification
        ' 0 = Left side of the element
        ' 1 = Center side of the element
        ' 2 = Right side of the element
        '
        ' See the ZenleLix manual for beams and slabs for a discussion of how these graphics define the
        ' ... Negative and positive x and y directions

        'returns a figure of type YJustification
        ' 0 = upper edge of the element
        ' 1 = center of the element
        ' 2 = center of the element
        ' 3 = bottom edge of the element
        'If Roll = False, the analysis line goes through the middle of the element

        'Changed this function to the ZenleLix format for cardinal points

        Dim StructuralType As StructuralType = fam.StructuralType

        ' True means one set of justification parameters covers the whole member. A
        ' YZ_JUSTIFICATION value of 1 makes it False, and the START_ parameters are read instead,
        ' with END_ offsets read separately below.
        Dim ReadLocationStartAtStart As Boolean = True
        Dim p As Parameter = fam.Parameter(BuiltInParameter.YZ_JUSTIFICATION)
        If Not p Is Nothing Then
            If p.AsInteger = 1 Then ReadLocationStartAtStart = False
        End If

        ' The default is 0 for beams and 1 for every other structural type. It is used only when
        ' the element has no justification parameter, and it is cast to ZJustification further
        ' down.
        Dim ZJ As Integer = If(StructuralType = StructuralType.Beam, 0, 1)
        p = fam.Parameter(If(ReadLocationStartAtStart, BuiltInParameter.Z_JUSTIFICATION, BuiltInParameter.START_Z_JUSTIFICATION))
        If Not p Is Nothing Then ZJ = p.AsInteger

        'pick up the default y and z offsets
        p = fam.Parameter(If(ReadLocationStartAtStart, BuiltInParameter.Z_OFFSET_VALUE, BuiltInParameter.START_Z_OFFSET_VALUE))
        ' The ByRef offsets are written only when the parameter exists, so otherwise the caller's
        ' values pass through unchanged.
        If Not p Is Nothing Then startGeometryOffsetZ = p.AsDouble

        p = fam.Parameter(If(ReadLocationStartAtStart, BuiltInParameter.Y_OFFSET_VALUE, BuiltInParameter.START_Y_OFFSET_VALUE))
        If Not p Is Nothing Then startGeometryOffsetY = p.AsDouble
        ' End offsets first copy the start offsets, so a member with a single justification gets
        ' identical start and end offsets.
        endGeometryOffsetZ = startGeometryOffsetZ
        endGeometryOffsetY = startGeometryOffsetY

        'if start and end are justified independently, see if there's another Z and Y offset
        If Not ReadLocationStartAtStart Then
            ' Runs only in the independent case, and an END_ parameter that is missing keeps the
            ' copied start value.
            p = fam.Parameter(BuiltInParameter.END_Z_OFFSET_VALUE)
            If Not p Is Nothing Then endGeometryOffsetZ = p.AsDouble
            p = fam.Parameter(BuiltInParameter.END_Y_OFFSET_VALUE)
            If Not p Is Nothing Then endGeometryOffsetY = p.AsDouble
        End If
        ' The default of 1 selects the middle column of the grid when no Y justification parameter
        ' exists.
        Dim YJ As Integer = 1
        p = fam.Parameter(If(ReadLocationStartAtStart, BuiltInParameter.Y_JUSTIFICATION, BuiltInParameter.START_Y_JUSTIFICATION))
        If Not p Is Nothing Then YJ = p.AsInteger

        ' Stays 0 when ZJ or YJ falls outside the cases below, so callers can get 0 as well as 1
        ' to 9.
        Dim CardinalPoint As Integer = 0
        ' Z justification picks the row of the grid: Top gives 7 to 9, Center or Origin gives 4 to
        ' 6, and Bottom gives 1 to 3. YJ picks the column: 0 is the left column, 1 and 2 are the
        ' middle, and 3 is the right. For example, Top with YJ 3 gives 9, and Bottom with YJ 1
        ' gives 2.
        Select Case CType(ZJ, ZJustification)
            Case ZJustification.Top
                Select Case YJ
                    Case 0 : CardinalPoint = 7
                    Case 1, 2 : CardinalPoint = 8
                    Case 3 : CardinalPoint = 9
                End Select

            Case ZJustification.Center, ZJustification.Origin
                Select Case YJ
                    Case 0 : CardinalPoint = 4
                    Case 1, 2 : CardinalPoint = 5
                    Case 3 : CardinalPoint = 6
                End Select

            Case ZJustification.Bottom
                Select Case YJ
                    Case 0 : CardinalPoint = 1
                    Case 1, 2 : CardinalPoint = 2
                    Case 3 : CardinalPoint = 3
                End Select
        End Select

        Return CardinalPoint

    End Function

    '************************************************************************************

    Private Sub ExportOneSectionParameters(ByRef Section As rvtSection,
                                           ByVal parameterNames As List(Of String),
                                           ByVal famSym As FamilySymbol)
        ' When parameterNames is Nothing the section is left as it was.
        If Not parameterNames Is Nothing Then
            Section.NumberParameters = parameterNames.Count
            ' ReDim gives indices 0 to Count, and the loops use slots 1 to Count, so slot k+1
            ' holds parameterNames(k) and slot 0 stays unused.
            ReDim Section.Parameters(Section.NumberParameters)
            For nParam As Integer = 0 To parameterNames.Count - 1

                Section.Parameters(nParam + 1).Name = parameterNames(nParam)
            Next
            ' Each symbol parameter name is upper-cased and normalized before a case-sensitive
            ' IndexOf. The list entries must already be in that form to match. For a duplicated
            ' list entry only the first slot is filled, and when two symbol parameters normalize
            ' to the same name the later one wins.
            For Each pm As Parameter In famSym.Parameters
                Dim paramName As String = RevitDBUtils.ImperialFamilyOrParameterName(UCase(pm.Definition.Name))
                Dim index As Integer = parameterNames.IndexOf(paramName)
                If index > -1 Then Section.Parameters(index + 1).DValue = pm.AsDouble
            Next
        End If

    End Sub

    '************************************************************************************

    '************************************************************
    'Get the Column Section Dimensions directly out of the REVIT Family
    '************************************************************

    Friend Function GetSectionFamilySymbolDimensions(ByVal famSym As FamilySymbol) As PairDoubles
        ' Fields never matched below keep the default values of a new PairDoubles.
        Dim vBD As New PairDoubles
        Dim familyName As String = UCASEX(RevitDBUtils.ImperialFamilyOrParameterName(famSym.Family.Name))
        ' Listed round families store only one size parameter, so that value is copied into both
        ' width and depth.
        Dim isRound As Boolean = familyName = "ROUND BAR" OrElse familyName = "CONCRETE-ROUND-COLUMN" OrElse familyName = "PIPE-COLUMN" OrElse familyName = "HSS-ROUND STRUCTURAL TUBING"

        ' When several parameters match the same case, the last one iterated wins. For a round
        ' family each match overwrites both dimensions, so the value read last sets the diameter.
        For Each pm As Parameter In famSym.Parameters
            Dim paramName As String = RevitDBUtils.ImperialFamilyOrParameterName(UCase(pm.Definition.Name))
            Select Case paramName
                Case "B", "BF", "WIDTH"
                    vBD.w = pm.AsDouble
                    If isRound Then vBD.d = vBD.w
                Case "H", "D", "OD", "DEPTH", "HEIGHT"
                    vBD.d = pm.AsDouble
                    If isRound Then vBD.w = vBD.d
            End Select

        Next

        Return vBD
    End Function

    '************************************************************************************
    'Accepts a footing from the Revit Project file and inputs the 
    'data to the ZenleLix XML model data structure
    '************************************************************************************

    Private Function ExportOneFootingModel(ByVal familyInstance As FamilyInstance) As Boolean

        ' Rejects anything that is not a footing before anything is recorded.
        If familyInstance Is Nothing OrElse Not familyInstance.StructuralType = StructuralType.Footing Then Return False
        ' The XML element is added before the analytical-model check, so it exists even when the
        ' next test returns False.
        XMLMainElementAdd("Footing", "6", 0, Nothing, Nothing)

        ' Only footings with an enabled analytical model are stored, and its point supplies the
        ' coordinates.
        Dim thisModel As AnalyticalModel = familyInstance.GetAnalyticalModel()
        If thisModel Is Nothing OrElse Not thisModel.IsEnabled() Then Return False

        Dim footingSymbol As FamilySymbol = familyInstance.Symbol

        ' Dimensions missing from the symbol stay 0. "THICKNESS" and "DEPTH" both feed thickness,
        ' so the one read last wins.
        Dim width As Double
        Dim length As Double
        Dim thickness As Double
        For Each p As Parameter In footingSymbol.Parameters
            Select Case RevitDBUtils.ImperialFamilyOrParameterName(UCase(p.Definition.Name))
                Case "WIDTH"                'documented
                    width = p.AsDouble
                Case "LENGTH"               'documented
                    length = p.AsDouble
                Case "THICKNESS", "DEPTH"
                    thickness = p.AsDouble
            End Select
        Next

        '  This strip of code obtains information for the model which is gathered from
        '  the parameters found within the model. This is generally done in Imperial, US
        '  units. 

        NumberRevitProjectFootings = NumberRevitProjectFootings + 1

        ' The array grows by one each call and keeps 1-based indexing, so slot 0 is never filled.
        ' The counter is raised before the Try, so a later exception still leaves this slot
        ' counted.
        ReDim Preserve RevitProjectFootings(NumberRevitProjectFootings)

        Try
            With RevitProjectFootings(NumberRevitProjectFootings)
                .GUIDS.RevitGUID = familyInstance.UniqueId
                .ID = familyInstance.Id.IntegerValue
                .Name = familyInstance.Name
                .NumberPoints = 1
                ' The coordinate arrays are sized to NumberPoints, which is 1, so they hold
                ' indices 0 and 1, and only index 1 is filled with the analytical point.
                ReDim .X(.NumberPoints)
                ReDim .y(.NumberPoints)
                ReDim .z(.NumberPoints)
                .X(1) = thisModel.GetPoint().X
                .y(1) = thisModel.GetPoint().Y
                .z(1) = thisModel.GetPoint().Z
                .Width = width
                ' The symbol's thickness is stored in the record's Depth field.
                .Depth = thickness
                .Length = length

            End With

            ' Progress is refreshed on the first footing, on every fifth one and on every footing
            ' once the count reaches MaxRevitFootings. For example, with a maximum of 12 it
            ' updates at 1, 5, 10, 12 and later.
            If NumberRevitProjectFootings = 1 Or NumberRevitProjectFootings Mod 5 = 0 Or NumberRevitProjectFootings >= MaxRevitFootings Then
                ' Writes to item 7 of the activity list, so that list must already hold at least
                ' eight items.
                sForm.lstActivity.Items(7) = "  Total Footings Processed...(" & Trim(Str(NumberRevitProjectFootings)) & "/" & Trim(Str(MaxRevitFootings)) & ")"
                sForm.lstActivity.Refresh()
            End If
        Catch ex As Exception
            ' Any failure while filling the record or updating progress becomes a warning tagged
            ' with the element id, and the method returns False.
            AddWarning(ex.Message, familyInstance.Id.IntegerValue, " export footing")
            Return False
        End Try

        Return True
    End Function

    '************************************************************************************

    '************************************************
    'Convert the force units from kips and feet to lbs and inches
    '************************************************
    Friend Sub ConvertForceUnitsToKipAndFt()
        ' All three load arrays are 1-based and run up to their counters. Each value is divided in
        ' place by 3.28084 × 4.44822162 × 1000, which is about 14593.9, so 14593.9 becomes about
        ' 1.0. Calling this twice divides twice.
        Dim I As Integer
        For I = 1 To NumberRevitProjectPointLoads
            With RevitProjectPointLoads(I)
                .Fx = .Fx / 3.28084 / 4.44822162 / 1000
                .Fy = .Fy / 3.28084 / 4.44822162 / 1000
                .Fz = .Fz / 3.28084 / 4.44822162 / 1000
                .mx = .mx / 3.28084 / 4.44822162 / 1000
                .myy = .myy / 3.28084 / 4.44822162 / 1000
                .mz = .mz / 3.28084 / 4.44822162 / 1000
            End With
        Next I

        ' For a line load, both end sets (i and j), forces and moments, get the same divisor.
        For I = 1 To NumberRevitProjectLineLoads
            With RevitProjectLineLoads(I)
                .Fxi = .Fxi / 3.28084 / 4.44822162 / 1000
                .Fyi = .Fyi / 3.28084 / 4.44822162 / 1000
                .Fzi = .Fzi / 3.28084 / 4.44822162 / 1000
                .Mxi = .Mxi / 3.28084 / 4.44822162 / 1000
                .Myi = .Myi / 3.28084 / 4.44822162 / 1000
                .Mzi = .Mzi / 3.28084 / 4.44822162 / 1000
                .Fxj = .Fxj / 3.28084 / 4.44822162 / 1000
                .Fyj = .Fyj / 3.28084 / 4.44822162 / 1000
                .Fzj = .Fzj / 3.28084 / 4.44822162 / 1000
                .Mxj = .Mxj / 3.28084 / 4.44822162 / 1000
                .Myj = .Myj / 3.28084 / 4.44822162 / 1000
                .Mzj = .Mzj / 3.28084 / 4.44822162 / 1000
            End With
        Next I

        ' Area loads only have the three load components to scale.
        For I = 1 To NumberRevitProjectAreaLoads
            With RevitProjectAreaLoads(I)
                .LoadX = .LoadX / 3.28084 / 4.44822162 / 1000
                .LoadY = .LoadY / 3.28084 / 4.44822162 / 1000
                .LoadZ = .LoadZ / 3.28084 / 4.44822162 / 1000
            End With
        Next I
    End Sub

    '*********************************
    'Gather material properties
    '*********************************
    Private Function RetrieveMaterialStructuralAsset(ByVal inMaterial As Material, ByRef materialType As StructuralAssetClass) As StructuralAsset
        ' The class is reset first, so a material without a property set or asset reports
        ' Undefined to the caller.
        materialType = StructuralAssetClass.Undefined

        Dim psE As PropertySetElement = RetrieveMaterialPropertySetElement(inMaterial)
        If psE Is Nothing Then Return Nothing

        '//now use the GetStructuralAsset in the property set element.
        Dim sa As StructuralAsset = psE.GetStructuralAsset()

        ' When an asset exists, its StructuralAssetClass is handed back through the ByRef argument
        ' alongside the asset.
        If Not sa Is Nothing Then materialType = sa.StructuralAssetClass

        Return sa

    End Function

    '***************************************************
    'Get the propertySetElement within the material id
    '***************************************************
    Friend Function RetrieveMaterialPropertySetElement(ByVal inMaterial As Material) As PropertySetElement
        ' The structural asset id is resolved in the active document, and TryCast returns Nothing
        ' when the element is not a PropertySetElement.
        Dim structuralAssetIdValue As ElementId = inMaterial.StructuralAssetId
        Dim structuralAssetIdValueInteger As Integer = structuralAssetIdValue.IntegerValue
        Return TryCast(pApplication.ActiveUIDocument.Document.GetElement(structuralAssetIdValue), PropertySetElement)
    End Function

    ''' <summary>
    ''' Fills outMaterial from the material with the given id. Only a Material element is handled,
    ''' and for anything else outMaterial is left untouched.
    ''' </summary>
    Private Sub ExportOneMaterialFromRevitMaterial(ByVal inMaterialId As ElementId, ByRef outMaterial As rvtMaterials,
                                                   ByRef materialType As StructuralAssetClass)
        Dim inMaterial As Material = TryCast(pApplication.ActiveUIDocument.Document.GetElement(inMaterialId), Material)
        If inMaterial Is Nothing Then Exit Sub

        'Retrieve StructuralAsset  
        Dim sa As StructuralAsset = RetrieveMaterialStructuralAsset(inMaterial, materialType)
        ' Without a structural asset, values come from the material's own parameters. materialType
        ' is Undefined at that point, and the fallback may replace it.
        If sa Is Nothing Then
            ExportOneMaterialFromRevitMaterialParameters(inMaterial, outMaterial, materialType)
            Exit Sub
        End If

        outMaterial.Initialize()
        outMaterial.ID = inMaterial.Id.IntegerValue
        outMaterial.GUIDS.RevitGUID = inMaterial.UniqueId
        outMaterial.MaterialName = inMaterial.Name

        ' The export code is 2 for metal, 1 for concrete and 0 for every other class.
        Select Case materialType
            Case StructuralAssetClass.Metal
                outMaterial.MaterialType = 2
            Case StructuralAssetClass.Concrete
                outMaterial.MaterialType = 1
            Case Else
                outMaterial.MaterialType = 0
        End Select

        outMaterial.Behaviour = sa.Behavior 'enumerator

        ' Stiffness values are scaled by ToMetricStress for each of the three axes, while Poisson
        ' ratios are copied without scaling.
        outMaterial.YoungsModulus(1) = sa.YoungModulus.X * ToMetricStress
        outMaterial.YoungsModulus(2) = sa.YoungModulus.Y * ToMetricStress
        outMaterial.YoungsModulus(3) = sa.YoungModulus.Z * ToMetricStress

        outMaterial.PoissonModulus(1) = sa.PoissonRatio.X
        outMaterial.PoissonModulus(2) = sa.PoissonRatio.Y
        outMaterial.PoissonModulus(3) = sa.PoissonRatio.Z

        outMaterial.ShearModulus(1) = sa.ShearModulus.X * ToMetricStress
        outMaterial.ShearModulus(2) = sa.ShearModulus.Y * ToMetricStress
        outMaterial.ShearModulus(3) = sa.ShearModulus.Z * ToMetricStress

        ' Each thermal expansion component is scaled by 5/9.
        outMaterial.ThermalExpCoeff(1) = sa.ThermalExpansionCoefficient.X * 5 / 9
        outMaterial.ThermalExpCoeff(2) = sa.ThermalExpansionCoefficient.Y * 5 / 9
        outMaterial.ThermalExpCoeff(3) = sa.ThermalExpansionCoefficient.Z * 5 / 9

        ' Density is scaled by ToMetricUnitWeight and multiplied by GravityAcceleration to give a
        ' unit weight.
        outMaterial.UnitWeight = sa.Density * ToMetricUnitWeight * GravityAcceleration

        outMaterial.DampingRatio = 0.0       'Structural asset does not give a viscous damping ratio

        'Concrete properties
        If materialType = StructuralAssetClass.Concrete Then
            outMaterial.BendingReinforcement = sa.ConcreteBendingReinforcement * ToMetricStress
            outMaterial.ShearReinforcement = sa.ConcreteShearReinforcement * ToMetricStress
            outMaterial.ConcreteCompression = sa.ConcreteCompression * ToMetricStress
            ' The Boolean lightweight flag is stored as 1 or 0.
            outMaterial.ConcreteLightWeight = If(sa.Lightweight, 1, 0)
            outMaterial.ConcreteShearStrengthReduction = sa.ConcreteShearStrengthReduction
        ElseIf materialType = StructuralAssetClass.Metal Or materialType = StructuralAssetClass.Generic Then
            outMaterial.SteelMinimumYieldStress = sa.MinimumYieldStress * ToMetricStress
            outMaterial.SteelMinimumTensileStrength = sa.MinimumTensileStrength * ToMetricStress
            If materialType = StructuralAssetClass.Metal Then
                outMaterial.SteelReductionFactor = sa.MetalReductionFactor
                outMaterial.ResistanceCalcStrength = sa.MetalResistanceCalculationStrength
            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds the material record from built-in parameters when no structural asset exists. Any
    ''' parameter that is missing or unreadable leaves the value Initialize gave it.
    ''' </summary>
    Private Sub ExportOneMaterialFromRevitMaterialParameters(ByVal inMaterial As Material, ByRef outMaterial As rvtMaterials,
                                                                 ByRef materialType As StructuralAssetClass)

        outMaterial.Initialize()
        outMaterial.ID = inMaterial.Id.IntegerValue
        outMaterial.GUIDS.RevitGUID = inMaterial.UniqueId
        outMaterial.MaterialName = inMaterial.Name
        ' material class
        Dim param As Parameter = inMaterial.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_CLASS)
        ' A class stored on the material overrides the incoming materialType, and without one the
        ' caller's value is kept.
        If Not param Is Nothing AndAlso param.HasValue Then materialType = CType(param.AsInteger(), StructuralAssetClass)

        ' There is no Case Else here, so classes other than metal and concrete keep the
        ' MaterialType that Initialize set.
        Select Case materialType
            Case StructuralAssetClass.Metal
                outMaterial.MaterialType = 2
            Case StructuralAssetClass.Concrete
                outMaterial.MaterialType = 1
        End Select

        SetIntegerFromParameter(outMaterial.Behaviour, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_BEHAVIOR))
        ' Behaviour 0 means one value per property, which is copied to all three axes. Any other
        ' value reads the separate X, Y and Z parameters.
        If outMaterial.Behaviour = 0 Then 'homogeneous
            SetDoubleFromParameter(outMaterial.YoungsModulus(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MODULUS_OF_ELASTICITY), ToMetricStress)
            outMaterial.YoungsModulus(2) = outMaterial.YoungsModulus(1)
            outMaterial.YoungsModulus(3) = outMaterial.YoungsModulus(1)
            ' A coefficient of 1.0 stores the raw parameter value without scaling.
            SetDoubleFromParameter(outMaterial.PoissonModulus(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_POISSONS_RATIO), 1.0)
            outMaterial.PoissonModulus(2) = outMaterial.PoissonModulus(1)
            outMaterial.PoissonModulus(3) = outMaterial.PoissonModulus(1)
            SetDoubleFromParameter(outMaterial.ShearModulus(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEAR_MODULUS), ToMetricStress)
            outMaterial.ShearModulus(2) = outMaterial.ShearModulus(1)
            outMaterial.ShearModulus(3) = outMaterial.ShearModulus(1)
            SetDoubleFromParameter(outMaterial.ThermalExpCoeff(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_COEFFICIENT_OF_THERMAL_EXPANSION), 5 / 9)
            outMaterial.ThermalExpCoeff(2) = outMaterial.ThermalExpCoeff(1)
            outMaterial.ThermalExpCoeff(3) = outMaterial.ThermalExpCoeff(1)
        Else
            'orthotropic
            SetDoubleFromParameter(outMaterial.YoungsModulus(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MODULUS_OF_ELASTICITY_X), ToMetricStress)
            SetDoubleFromParameter(outMaterial.YoungsModulus(2), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MODULUS_OF_ELASTICITY_Y), ToMetricStress)
            SetDoubleFromParameter(outMaterial.YoungsModulus(3), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MODULUS_OF_ELASTICITY_Z), ToMetricStress)
            SetDoubleFromParameter(outMaterial.PoissonModulus(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_POISSONS_RATIO_X), 1.0)
            SetDoubleFromParameter(outMaterial.PoissonModulus(2), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_POISSONS_RATIO_Y), 1.0)
            SetDoubleFromParameter(outMaterial.PoissonModulus(3), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_POISSONS_RATIO_Z), 1.0)
            SetDoubleFromParameter(outMaterial.ShearModulus(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEAR_MODULUS_X), ToMetricStress)
            SetDoubleFromParameter(outMaterial.ShearModulus(2), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEAR_MODULUS_Y), ToMetricStress)
            SetDoubleFromParameter(outMaterial.ShearModulus(3), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEAR_MODULUS_Z), ToMetricStress)
            SetDoubleFromParameter(outMaterial.ThermalExpCoeff(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_COEFFICIENT_OF_THERMAL_EXPANSION_X), 5 / 9)
            SetDoubleFromParameter(outMaterial.ThermalExpCoeff(2), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_COEFFICIENT_OF_THERMAL_EXPANSION_Y), 5 / 9)
            SetDoubleFromParameter(outMaterial.ThermalExpCoeff(3), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_COEFFICIENT_OF_THERMAL_EXPANSION_Z), 5 / 9)
        End If

        ' Density is only scaled by ToMetricUnitWeight here.
        SetDoubleFromParameter(outMaterial.UnitWeight, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_DENSITY), ToMetricUnitWeight)

        ' The rebar minimum yield stress parameter feeds BendingReinforcement, and it is read only
        ' when the material exposes it.
        Dim rebarParameter As Parameter = inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MINIMUM_YIELD_STRESS_REBAR)
        If Not rebarParameter Is Nothing Then
            SetDoubleFromParameter(outMaterial.BendingReinforcement, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MINIMUM_YIELD_STRESS_REBAR), ToMetricStress)
        End If

        ' The rebar minimum tensile stress parameter feeds ShearReinforcement.
        rebarParameter = inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MINIMUM_TENSILE_STRESS_REBAR)
        If Not rebarParameter Is Nothing Then
            SetDoubleFromParameter(outMaterial.ShearReinforcement, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MINIMUM_TENSILE_STRESS_REBAR), ToMetricStress)
        End If

        rebarParameter = inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_RESISTANCE_CALC_STRENGTH)
        If Not rebarParameter Is Nothing Then
            SetDoubleFromParameter(outMaterial.ResistanceCalcStrength, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_RESISTANCE_CALC_STRENGTH), 1.0)
        End If

        ' From here on the concrete and metal fields are all read whatever the material class is,
        ' so a steel material can still carry a concrete compression value if the parameter
        ' exists.
        SetDoubleFromParameter(outMaterial.ConcreteCompression, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_CONCRETE_COMPRESSION), ToMetricStress)

        ' The lightweight value is read through a local Integer that starts at 0. When the
        ' parameter is missing, ConcreteLightWeight becomes 0 rather than keeping its earlier
        ' value.
        Dim temp As Integer = 0
        SetIntegerFromParameter(temp, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_LIGHTWEIGHT))
        outMaterial.ConcreteLightWeight = temp
        SetDoubleFromParameter(outMaterial.ConcreteShearStrengthReduction, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEAR_STRENGTH_REDUCTIION), 1.0)
        SetDoubleFromParameter(outMaterial.SteelMinimumYieldStress, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MINIMUM_YIELD_STRESS_METAL), ToMetricStress)
        SetDoubleFromParameter(outMaterial.SteelMinimumTensileStrength, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MINIMUM_TENSILE_STRESS_METAL), ToMetricStress)
        SetDoubleFromParameter(outMaterial.SteelReductionFactor, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_REDUCTION_FACTOR_METAL),
                               1.0)
    End Sub

    ''' <summary>
    ''' Stores the parameter value times coeff. For example, 30 with coeff 2 stores 60. A Nothing
    ''' parameter, or an exception from AsDouble, leaves the field unchanged, and the exception is
    ''' discarded without a warning.
    ''' </summary>
    Private Sub SetDoubleFromParameter(ByRef field As Double, ByVal param As Parameter, ByVal coeff As Double)
        If param IsNot Nothing Then
            Try
                field = param.AsDouble * coeff
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Same rule as SetDoubleFromParameter but with no scaling: the field changes only when the
    ''' parameter exists and AsInteger succeeds.
    ''' </summary>
    Private Sub SetIntegerFromParameter(ByRef field As Integer, ByVal param As Parameter)
        If param IsNot Nothing Then
            Try
                field = param.AsInteger
            Catch ex As Exception

            End Try
        End If
    End Sub
End Module
