Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Partial Module modImportNew

#Region "Import set up and wrap up"

    ''' <summary>
    ''' Sets the import state from the model read and from the active project. Reads only, so it
    ''' may run outside a transaction. Returns False when the model cannot be imported.
    ''' </summary>
    Friend Function ImportInitialize(ByRef AutoDeskModel As modVer3.S_AutoDeskModel) As Boolean
        ' Files are written as version 3 (legacy) up to 8; no other version can be read.
        If AutoDeskModel.VersionNo < 3 Or AutoDeskModel.VersionNo > 8 Then
            MsgBox("Unable to import EXR file version " & AutoDeskModel.VersionNo & ".")
            Return False
        End If
        Try
            EXRFileVersionNumber = AutoDeskModel.VersionNo
            OriginatingProgramEnum = GetOriginatingProgram(AutoDeskModel)
            ZENLELIXFloorSectionXReference = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ZENLELIXWallSectionXReference = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            SAP2000levelCutoffs = New SortedDictionary(Of Double, Double)
            Dim doc As Document = pApplication.ActiveUIDocument.Document

            levelsDictionary = New SortedDictionary(Of Double, Level)
            For Each id As ElementId In RevitDBUtils.GetElementsOfClass(GetType(Level))
                Dim lvl As Level = TryCast(doc.GetElement(id), Level)
                If lvl IsNot Nothing Then levelsDictionary(lvl.Elevation) = lvl
            Next

            ' Concrete materials must be known before GetProjectFloorTypes picks the default slab.
            m_materialsMap = New Dictionary(Of String, Material)(StringComparer.OrdinalIgnoreCase)
            m_concreteMaterialsByIdMap = New Dictionary(Of Integer, Material)
            For Each id As ElementId In RevitDBUtils.GetElementsOfClass(GetType(Material))
                Dim mat As Material = TryCast(doc.GetElement(id), Material)
                If mat Is Nothing Then Continue For
                m_materialsMap(mat.Name) = mat
                If GetMaterialType(mat) = StructuralAssetClass.Concrete Then m_concreteMaterialsByIdMap(id.IntegerValue) = mat
            Next

            ' Load cases, natures and load case subcategories already in the project are reused.
            m_LoadCaseIds = GetProjectNamedIds(GetType(LoadCase))
            m_loadNatureIds = GetProjectNamedIds(GetType(LoadNature))
            m_LoadCaseCategoryByNames = New Dictionary(Of String, ElementId)
            Dim loadCasesCategory As Category = doc.Settings.Categories.Item(BuiltInCategory.OST_LoadCases)
            If loadCasesCategory IsNot Nothing Then
                For Each subCat As Category In loadCasesCategory.SubCategories
                    m_LoadCaseCategoryByNames(subCat.Name) = subCat.Id
                Next
            End If

            ProjectColumnFamilyTypesByFamily = GetProjectFamilyTypes(BuiltInCategory.OST_StructuralColumns, defaultColumnType)
            ProjectFramingFamilyTypesByFamily = GetProjectFamilyTypes(BuiltInCategory.OST_StructuralFraming, defaultFramingType)
            ProjectRebarBarTypes = New Dictionary(Of String, RebarBarType)
            For Each id As ElementId In RevitDBUtils.GetElementsOfClass(GetType(RebarBarType))
                Dim barType As RebarBarType = TryCast(doc.GetElement(id), RebarBarType)
                If barType IsNot Nothing Then ProjectRebarBarTypes(barType.Name) = barType
            Next
            ProjectRebarHookTypes = New Dictionary(Of String, RebarHookType)
            For Each id As ElementId In RevitDBUtils.GetElementsOfClass(GetType(RebarHookType))
                Dim hookType As RebarHookType = TryCast(doc.GetElement(id), RebarHookType)
                If hookType IsNot Nothing Then ProjectRebarHookTypes(hookType.Name) = hookType
            Next

            RevitDBUtils.GetProjectFloorTypes()
            RevitDBUtils.GetProjectWallTypes()

            RevitDBUtils.ImportSetLibraryPath(pApplication.Application)
            RevitDBUtils.GetColumnFamilyNamesInLibrary()
            RevitDBUtils.GetFramingFamilyNamesInLibrary()
        Catch ex As Exception
            AddWarning(ex.Message, 0, "initialize the import")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The program whose GUID the model's records carry as their originating GUID.
    ''' </summary>
    Private Function GetOriginatingProgram(ByVal AutoDeskModel As modVer3.S_AutoDeskModel) As eOriginatingProgram
        Dim guids As New List(Of modVer3.StrGUIDS)
        For i As Integer = 1 To AutoDeskModel.NumberRevitLevels : guids.Add(AutoDeskModel.RevitLevels(i).GUIDS) : Next
        For i As Integer = 1 To AutoDeskModel.NumberRevitLines : guids.Add(AutoDeskModel.RevitLines(i).GUIDS) : Next
        For i As Integer = 1 To AutoDeskModel.NumberRevitWalls : guids.Add(AutoDeskModel.RevitWalls(i).GUIDS) : Next
        For i As Integer = 1 To AutoDeskModel.NumberRevitFloors : guids.Add(AutoDeskModel.RevitFloors(i).GUIDS) : Next
        For Each g As modVer3.StrGUIDS In guids
            If String.IsNullOrEmpty(g.OriginatingGUID) Then Continue For
            If g.OriginatingGUID = g.ETABSGUID Then Return eOriginatingProgram.eFromETABS
            If g.OriginatingGUID = g.SAP2000GUID Then Return eOriginatingProgram.eFromSAP2000
            If g.OriginatingGUID = g.SAFEGUID Then Return eOriginatingProgram.eFromSAFE
        Next
        Return eOriginatingProgram.eUnknown
    End Function

    ''' <summary>
    ''' Ids of the project elements of one class, keyed by element name.
    ''' </summary>
    Private Function GetProjectNamedIds(ByVal elementClass As Type) As Dictionary(Of String, ElementId)
        Dim namedIds As New Dictionary(Of String, ElementId)
        For Each id As ElementId In RevitDBUtils.GetElementsOfClass(elementClass)
            namedIds(pApplication.ActiveUIDocument.Document.GetElement(id).Name) = id
        Next
        Return namedIds
    End Function

    ''' <summary>
    ''' Family types of one category keyed by (imperial family name, type name), as LoadFamilyNameForBeam
    ''' registers them. defaultType gets the first type found, or Nothing.
    ''' </summary>
    Private Function GetProjectFamilyTypes(ByVal cat As BuiltInCategory, ByRef defaultType As FamilySymbol) As Dictionary(Of PairStrings, FamilySymbol)
        Dim types As New Dictionary(Of PairStrings, FamilySymbol)
        defaultType = Nothing
        For Each fam As Family In RevitDBUtils.GetFamiliesOfCat(cat)
            For Each id As ElementId In fam.GetFamilySymbolIds()
                Dim sym As FamilySymbol = TryCast(pApplication.ActiveUIDocument.Document.GetElement(id), FamilySymbol)
                If sym Is Nothing Then Continue For
                If defaultType Is Nothing Then defaultType = sym
                types(New PairStrings(RevitDBUtils.ImperialFamilyOrParameterName(sym.FamilyName), sym.Name)) = sym
            Next
        Next
        Return types
    End Function

    ''' <summary>
    ''' The import's single exit once the log and report are open: closes the status window, the
    ''' log and the report and releases the licence. A second call finds them closed already.
    ''' </summary>
    Friend Sub WrapUpEXRImport()
        If StatusForm IsNot Nothing AndAlso Not StatusForm.IsDisposed Then
            StatusForm.Close()
            StatusForm.Dispose()
        End If
        StatusForm = Nothing
        CloseLogFile()
        WriteXMLElements()
        CloseXMLFile()
        ReleaseLicense()
    End Sub

    ''' <summary>
    ''' Shows the current step on the new-model status window while it is open.
    ''' </summary>
    Private Sub ShowImportStep(ByVal stepText As String)
        If StatusForm Is Nothing OrElse StatusForm.IsDisposed Then Return
        StatusForm.lbl.Text = stepText
        StatusForm.Refresh()
    End Sub

#End Region

#Region "Materials and sections"

    ''' <summary>
    ''' Finds or creates a project material for every model material and records it in
    ''' m_materialsMap. For a new model the model's properties are also written to a project
    ''' material of the same name; an update leaves existing materials as they are.
    ''' </summary>
    Friend Sub ImportAddZENLELIXMaterial(ByVal AutoDeskModel As modVer3.S_AutoDeskModel, ByVal newModel As Boolean)
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        For i As Integer = 1 To AutoDeskModel.NumberRevitMaterials
            Dim zMat As modVer3.rvtMaterials = AutoDeskModel.RevitMaterials(i)
            If String.IsNullOrEmpty(zMat.MaterialName) Then Continue For
            Try
                Dim mat As Material = Nothing
                If m_materialsMap.ContainsKey(zMat.MaterialName) Then
                    mat = m_materialsMap(zMat.MaterialName)
                    If Not newModel Then Continue For
                Else
                    mat = TryCast(doc.GetElement(Material.Create(doc, zMat.MaterialName)), Material)
                    m_materialsMap(zMat.MaterialName) = mat
                    LogChange("Added Material", mat.Id, zMat.MaterialName)
                End If
                SetOneMaterialProperties(mat, zMat)
                If zMat.MaterialType = 1 Then m_concreteMaterialsByIdMap(mat.Id.IntegerValue) = mat
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add material '" & zMat.MaterialName & "'")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Gives the material a structural asset with the model values, undoing the unit factors of
    ''' the export (ExportOneMaterialFromRevitMaterial); an asset it already has is replaced.
    ''' </summary>
    Private Sub SetOneMaterialProperties(ByVal mat As Material, ByVal zMat As modVer3.rvtMaterials)
        Dim matClass As StructuralAssetClass = If(zMat.MaterialType = 2, StructuralAssetClass.Metal, If(zMat.MaterialType = 1, StructuralAssetClass.Concrete, StructuralAssetClass.Generic))
        Dim sa As New StructuralAsset(zMat.MaterialName, matClass)
        sa.Behavior = CType(zMat.Behaviour, StructuralBehavior)
        sa.YoungModulus = New XYZ(zMat.YoungsModulus(1), zMat.YoungsModulus(2), zMat.YoungsModulus(3)) * (1 / ToMetricStress)
        sa.PoissonRatio = New XYZ(zMat.PoissonModulus(1), zMat.PoissonModulus(2), zMat.PoissonModulus(3))
        sa.ShearModulus = New XYZ(zMat.ShearModulus(1), zMat.ShearModulus(2), zMat.ShearModulus(3)) * (1 / ToMetricStress)
        sa.ThermalExpansionCoefficient = New XYZ(zMat.ThermalExpCoeff(1), zMat.ThermalExpCoeff(2), zMat.ThermalExpCoeff(3)) * (9 / 5)
        sa.Density = zMat.UnitWeight / (ToMetricUnitWeight * GravityAcceleration)
        If matClass = StructuralAssetClass.Concrete Then
            sa.ConcreteBendingReinforcement = zMat.BendingReinforcement / ToMetricStress
            sa.ConcreteShearReinforcement = zMat.ShearReinforcement / ToMetricStress
            sa.ConcreteCompression = zMat.ConcreteCompression / ToMetricStress
            sa.Lightweight = zMat.ConcreteLightWeight <> 0
            sa.ConcreteShearStrengthReduction = zMat.ConcreteShearStrengthReduction
        Else
            sa.MinimumYieldStress = zMat.SteelMinimumYieldStress / ToMetricStress
            sa.MinimumTensileStrength = zMat.SteelMinimumTensileStrength / ToMetricStress
            If matClass = StructuralAssetClass.Metal Then
                sa.MetalReductionFactor = zMat.SteelReductionFactor
                sa.MetalResistanceCalculationStrength = zMat.ResistanceCalcStrength
            End If
        End If
        Dim psE As PropertySetElement = RetrieveMaterialPropertySetElement(mat)
        If psE Is Nothing Then
            mat.StructuralAssetId = PropertySetElement.Create(pApplication.ActiveUIDocument.Document, sa).Id
        Else
            psE.SetStructuralAsset(sa)
        End If
    End Sub

    ''' <summary>
    ''' Floor types for the model's composite deck sections, made from the default deck type.
    ''' Existing types are left as they are, as in an update.
    ''' </summary>
    Friend Sub ImportGetZENLELIXFloorCompositeDecks(ByVal AutoDeskModel As modVer3.S_AutoDeskModel)
        AddFloorSectionTypes(AutoDeskModel, True, True)
    End Sub

    ''' <summary>
    ''' Floor types for the model's slab sections, made from the default slab type.
    ''' </summary>
    Friend Sub ImportGetZENLELIXFloorSections(ByVal AutoDeskModel As modVer3.S_AutoDeskModel, ByVal updating As Boolean)
        AddFloorSectionTypes(AutoDeskModel, False, updating)
    End Sub

    ''' <summary>
    ''' Maps each section name of the model's floors (decks or slabs only) to a project floor type
    ''' of the same construction in ZENLELIXFloorSectionXReference, making the type when needed.
    ''' </summary>
    Private Sub AddFloorSectionTypes(ByVal AutoDeskModel As modVer3.S_AutoDeskModel, ByVal decks As Boolean, ByVal updating As Boolean)
        ' Only version 3 names sections the ETABS way, as in UpdateFloorDirectionThicknessAndSection.
        Dim isETABS As Boolean = EXRFileVersionNumber = 3
        For i As Integer = 1 To AutoDeskModel.NumberRevitFloors
            Dim zFloor As modVer3.rvtFloors = AutoDeskModel.RevitFloors(i)
            If zFloor.IsOpening Or zFloor.isDeck <> decks Or zFloor.Thickness <= 0 Then Continue For
            Dim sectionName As String = zFloor.Section.Name(isETABS)
            If ZENLELIXFloorSectionXReference.ContainsKey(sectionName) Then Continue For
            Try
                Dim baseType As FloorType = If(decks, DefaultDeckFloorType, DefaultSlabFloorType)
                If baseType Is Nothing Then baseType = If(decks, DefaultSlabFloorType, DefaultDeckFloorType)
                Dim typeName As String = sectionName
                Dim floorType As FloorType = Nothing
                Dim revitMatId As String = ""
                GetRevitMaterialIdFromMatNo(AutoDeskModel, Math.Max(zFloor.Section.MatNo, zFloor.MatNo), revitMatId)
                ' A project type of another construction is reused and rebuilt only in a new project.
                ' An update keeps it and looks for, or makes, a "name-1", "name-2"... of its own.
                For k As Integer = 1 To Integer.MaxValue
                    If Not AvailableFloorTypes.ContainsKey(typeName) Then Exit For
                    floorType = AvailableFloorTypes(typeName)
                    If IsIdenticalFloorTypeConstruction(AutoDeskModel, floorType, zFloor) Then Exit For
                    If Not updating Then
                        UpdateOneFloorSection(floorType, zFloor.Section, revitMatId, zFloor.Thickness, True)
                        Exit For
                    End If
                    floorType = Nothing
                    typeName = sectionName & "-" & k
                Next
                If floorType Is Nothing Then
                    If baseType Is Nothing Then
                        AddWarning("No floor type available to copy", 0, "add floor section '" & sectionName & "'")
                        Continue For
                    End If
                    floorType = CType(baseType.Duplicate(typeName), FloorType)
                    UpdateOneFloorSection(floorType, zFloor.Section, revitMatId, zFloor.Thickness, False)
                    AvailableFloorTypes(typeName) = floorType
                    LogChange("Added Floor Type", floorType.Id, typeName)
                End If
                ZENLELIXFloorSectionXReference(sectionName) = typeName
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add floor section '" & sectionName & "'")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' As the floor sections: maps each wall section name to a project wall type of the same
    ''' construction in ZENLELIXWallSectionXReference, copying a basic wall type when needed.
    ''' </summary>
    Friend Sub ImportGetZENLELIXWallSections(ByVal AutoDeskModel As modVer3.S_AutoDeskModel, ByVal updating As Boolean)
        ' Curtain and stacked walls have no compound structure and cannot take the section's layers.
        Dim baseType As WallType = AvailableWallTypes.Values.FirstOrDefault(Function(wt) wt.GetCompoundStructure() IsNot Nothing)
        For i As Integer = 1 To AutoDeskModel.NumberRevitWalls
            Dim zWall As modVer3.rvtWalls = AutoDeskModel.RevitWalls(i)
            If zWall.isOpeningProp Or zWall.Thickness = 0 Then Continue For
            Dim sectionName As String = zWall.Section.Name(True)
            If ZENLELIXWallSectionXReference.ContainsKey(sectionName) Then Continue For
            Try
                Dim typeName As String = sectionName
                Dim wallType As WallType = Nothing
                Dim revitMatId As String = ""
                GetRevitMaterialIdFromMatNo(AutoDeskModel, Math.Max(zWall.MatNo, zWall.Section.MatNo), revitMatId)
                For k As Integer = 1 To Integer.MaxValue
                    If Not AvailableWallTypes.ContainsKey(typeName) Then Exit For
                    wallType = AvailableWallTypes(typeName)
                    If IsIdenticalWallTypeConstruction(AutoDeskModel, wallType, zWall) Then Exit For
                    If Not updating AndAlso wallType.GetCompoundStructure() IsNot Nothing Then
                        UpdateCompoundStructureLayers(wallType, zWall.Thickness, revitMatId, False, Nothing, False)
                        LogChange("Changed Wall Type", wallType.Id, typeName)
                        Exit For
                    End If
                    wallType = Nothing
                    typeName = sectionName & "-" & k
                Next
                If wallType Is Nothing Then
                    If baseType Is Nothing Then
                        AddWarning("No wall type available to copy", 0, "add wall section '" & sectionName & "'")
                        Continue For
                    End If
                    wallType = CType(baseType.Duplicate(typeName), WallType)
                    UpdateCompoundStructureLayers(wallType, zWall.Thickness, revitMatId, False, Nothing, False)
                    AvailableWallTypes(typeName) = wallType
                    LogChange("Added Wall Type", wallType.Id, typeName)
                End If
                ZENLELIXWallSectionXReference(sectionName) = typeName
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add wall section '" & sectionName & "'")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sorts the model's frame sections by member type, keyed by section name; the first member
    ''' of a name gives its section. Precast slab sections are the floor sections whose type
    ''' names a precast family; precast may be Nothing.
    ''' </summary>
    Friend Sub ImportGetZENLELIXSections(ByVal AutoDeskModel As modVer3.S_AutoDeskModel,
                                         ByVal columns As SortedDictionary(Of String, modVer3.rvtSection),
                                         ByVal beams As SortedDictionary(Of String, modVer3.rvtSection),
                                         ByVal braces As SortedDictionary(Of String, modVer3.rvtSection),
                                         ByVal precast As SortedDictionary(Of String, modVer3.rvtSection))
        For i As Integer = 1 To AutoDeskModel.NumberRevitLines
            Dim zSection As modVer3.rvtSection = AutoDeskModel.RevitLines(i).Section
            If String.IsNullOrEmpty(zSection.Name) Then Continue For
            Select Case AutoDeskModel.RevitLines(i).LineType
                Case ColumnLineType.Column
                    If Not columns.ContainsKey(zSection.Name) Then columns(zSection.Name) = zSection
                Case ColumnLineType.Beam
                    If Not beams.ContainsKey(zSection.Name) Then beams(zSection.Name) = zSection
                Case ColumnLineType.Brace
                    If Not braces.ContainsKey(zSection.Name) Then braces(zSection.Name) = zSection
            End Select
        Next
        If precast Is Nothing Then Return
        For i As Integer = 1 To AutoDeskModel.NumberRevitFloors
            Dim zSection As modVer3.rvtSection = AutoDeskModel.RevitFloors(i).Section
            If String.IsNullOrEmpty(zSection.Name) OrElse String.IsNullOrEmpty(zSection.Type) Then Continue For
            If UCASEX(zSection.Type).StartsWith("PRECAST") AndAlso Not precast.ContainsKey(zSection.Name) Then precast(zSection.Name) = zSection
        Next
    End Sub

    ''' <summary>
    ''' Makes the family type chosen in the mapping dialog for every section available in the
    ''' project: found among the project's types or loaded from the library, then activated so
    ''' members can be placed with it.
    ''' </summary>
    Friend Sub ImportAddZENLELIXSections(ByVal columns As SortedDictionary(Of String, modVer3.rvtSection),
                                         ByVal beams As SortedDictionary(Of String, modVer3.rvtSection),
                                         ByVal braces As SortedDictionary(Of String, modVer3.rvtSection),
                                         ByVal precast As SortedDictionary(Of String, modVer3.rvtSection))
        AddFrameSectionTypes(columns, SelectedColumnTypes, ProjectColumnFamilyTypesByFamily, modVer3.eRevitFrameType.COLUMN)
        AddFrameSectionTypes(beams, SelectedBeamTypes, ProjectFramingFamilyTypesByFamily, modVer3.eRevitFrameType.BEAM)
        AddFrameSectionTypes(braces, SelectedBraceTypes, ProjectFramingFamilyTypesByFamily, modVer3.eRevitFrameType.BRACE)
        AddFrameSectionTypes(precast, SelectedPrecastSlabBeamTypes, ProjectFramingFamilyTypesByFamily, modVer3.eRevitFrameType.BEAM)
        For Each defaultType As FamilySymbol In {defaultColumnType, defaultFramingType}
            If defaultType IsNot Nothing AndAlso Not defaultType.IsActive Then defaultType.Activate()
        Next
    End Sub

    Private Sub AddFrameSectionTypes(ByVal sections As SortedDictionary(Of String, modVer3.rvtSection),
                                     ByVal selectedTypes As SortedDictionary(Of String, PairStrings),
                                     ByVal projectTypes As Dictionary(Of PairStrings, FamilySymbol), ByVal frameType As Integer)
        If sections Is Nothing Then Return
        For Each sectionName As String In sections.Keys
            If Not selectedTypes.ContainsKey(sectionName) Then Continue For
            Dim pair As PairStrings = selectedTypes(sectionName)
            If String.IsNullOrEmpty(pair.fName) OrElse String.IsNullOrEmpty(pair.tName) Then Continue For
            Try
                Dim sym As FamilySymbol = Nothing
                If projectTypes.ContainsKey(pair) Then sym = projectTypes(pair)
                If sym Is Nothing AndAlso LoadFamilyNameForMember(frameType, pair.fName, pair.tName) Then
                    sym = FindIfSectionExistsInProject(pair.fName, pair.tName, frameType)
                End If
                If sym Is Nothing Then
                    AddWarning("'" & Trim(pair.tName) & "' unavailable in the Revit database.", 0, "add section '" & sectionName & "'")
                    Continue For
                End If
                projectTypes(pair) = sym
                If Not sym.IsActive Then sym.Activate()
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add section '" & sectionName & "'")
            End Try
        Next
    End Sub

#End Region

#Region "Levels, grids and members"

    ''' <summary>
    ''' A project level at the same elevation (within 0.01) takes the model level's name; any other
    ''' model level is created. Every level ends up in levelsDictionary.
    ''' </summary>
    Friend Sub ImportAddZENLELIXLevel(ByVal n As Integer, ByVal levels() As modVer3.rvtLevels)
        ShowImportStep("Adding levels...")
        XMLMainElementAdd("Add-New-Level", "12", 0, Nothing, Nothing)
        For i As Integer = 1 To n
            Try
                Dim elevation As Double = levels(i).Elevation
                Dim projectLevel As Level = levelsDictionary.Where(Function(kvp) Math.Abs(kvp.Key - elevation) < 0.01).Select(Function(kvp) kvp.Value).FirstOrDefault()
                If projectLevel Is Nothing Then
                    projectLevel = Level.Create(pApplication.ActiveUIDocument.Document, elevation)
                    levelsDictionary(projectLevel.Elevation) = projectLevel
                    LogChange("Added Level", projectLevel.Id, levels(i).Name)
                End If
                If Not String.IsNullOrEmpty(levels(i).Name) AndAlso projectLevel.Name <> levels(i).Name Then projectLevel.Name = levels(i).Name
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add level '" & levels(i).Name & "'")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Creates the model's grids, straight or along their arc, and returns the new grid ids.
    ''' </summary>
    Friend Function ImportAddZENLELIXGrid(ByVal n As Integer, ByVal grids() As modVer3.rvtGrids, ByVal arcs() As modVer3.rvtArcs) As List(Of ElementId)
        ShowImportStep("Adding grids...")
        Dim gridIds As New List(Of ElementId)
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        For i As Integer = 1 To n
            Try
                Dim newGrid As Grid
                If grids(i).IsCurved <> 0 AndAlso grids(i).arcNo > 0 Then
                    Dim reversed As Boolean
                    newGrid = Grid.Create(doc, CreateRevitArc(arcs(grids(i).arcNo), reversed))
                Else
                    newGrid = Grid.Create(doc, Line.CreateBound(New XYZ(grids(i).StartPointX, grids(i).StartPointY, grids(i).StartPointZ),
                                                                New XYZ(grids(i).EndPointX, grids(i).EndPointY, grids(i).EndPointZ)))
                End If
                gridIds.Add(newGrid.Id)
                LogChange("Added Grid", newGrid.Id, grids(i).Name)
                If Not String.IsNullOrEmpty(grids(i).GUIDS.OriginatingGUID) Then AssignETABSSAP2000orSAFEGUID(newGrid, grids(i).GUIDS, True)
                ' A name already used by another grid is refused; the grid keeps Revit's name.
                If Not String.IsNullOrEmpty(grids(i).Name) Then newGrid.Name = grids(i).Name
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add grid '" & grids(i).Name & "'")
            End Try
        Next
        Return gridIds
    End Function

    ''' <summary>
    ''' Stretches the new grids through all levels.
    ''' </summary>
    Friend Sub MaximizeNewGrids3DExtents(ByVal ids As List(Of ElementId))
        For Each id As ElementId In ids
            Try
                Dim aGrid As Grid = TryCast(pApplication.ActiveUIDocument.Document.GetElement(id), Grid)
                If aGrid IsNot Nothing Then aGrid.Maximize3DExtents()
            Catch ex As Exception
                AddWarning(ex.Message, id.IntegerValue, "maximize grid 3D extents")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Adds every line object as AddNewLines does: a column from the bottom line of its physical
    ''' column with all its lines, beams and braces one line each. Lines lying inside another line
    ''' object are left out. Returns the new element ids keyed by (first) line number.
    ''' </summary>
    Friend Function ImportAddZENLELIXLines(ByVal AutoDeskModel As modVer3.S_AutoDeskModel) As SortedDictionary(Of Integer, ElementId)
        ShowImportStep("Adding columns, beams and braces...")
        Dim lineIds As New SortedDictionary(Of Integer, ElementId)
        If AutoDeskModel.NumberRevitLines > 0 Then XMLMainElementAdd("Add-New-Frame", "13", 0, Nothing, Nothing)
        For i As Integer = 1 To AutoDeskModel.NumberRevitLines
            Try
                Dim nameOfEncloser As String = GetEnclosingLineObjectName(i, AutoDeskModel)
                If Not String.IsNullOrEmpty(nameOfEncloser) Then
                    AddOmittedMemberWarning(AutoDeskModel.RevitLines(i).Name, " because it is entirely within line object " & nameOfEncloser)
                    Continue For
                End If
                Dim lineType As Integer = AutoDeskModel.RevitLines(i).LineType
                Dim lineNos As List(Of Integer) = New List(Of Integer) From {i}
                Dim bottomSpliceHeight As Double = 0
                Dim topSpliceHeight As Double = 0
                If lineType = ColumnLineType.Column Then
                    ' Nothing unless line i is the bottom of its column stack.
                    lineNos = AutoDeskModel.GetPhysicalColumn(i, bottomSpliceHeight, topSpliceHeight)
                    If lineNos Is Nothing Then Continue For
                ElseIf lineType <> ColumnLineType.Beam And lineType <> ColumnLineType.Brace Then
                    Continue For
                End If
                Dim newId As ElementId = AddOneZENLELIXFrameObject(AutoDeskModel, lineNos, bottomSpliceHeight, topSpliceHeight)
                If newId = ElementId.InvalidElementId Then
                    AddWarning("", 0, "add line object '" & AutoDeskModel.RevitLines(i).Name & "'")
                    Continue For
                End If
                lineIds(i) = newId
                LogChange(If(lineType = ColumnLineType.Column, "Added Column", If(lineType = ColumnLineType.Beam, "Added Beam", "Added Brace")), newId, "")
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add new structural framing")
            End Try
        Next
        Return lineIds
    End Function

    ''' <summary>
    ''' Adds every floor that is not an opening, sloped ones as slabs. Returns the new ids keyed by
    ''' floor number.
    ''' </summary>
    Friend Function ImportAddZENLELIXFloor(ByVal AutoDeskModel As modVer3.S_AutoDeskModel, ByVal n As Integer, ByVal floors() As modVer3.rvtFloors, ByVal arcs() As modVer3.rvtArcs) As SortedDictionary(Of Integer, ElementId)
        ShowImportStep("Adding floors...")
        Dim floorIds As New SortedDictionary(Of Integer, ElementId)
        If n > 0 Then XMLMainElementAdd("Add-New-Floor", "14", 0, Nothing, Nothing)
        For i As Integer = 1 To n
            ' Outlines with two or fewer points cannot form a floor.
            If floors(i).IsOpening Or floors(i).NumberPoints <= 2 Then Continue For
            Try
                Dim newId As ElementId = If(floors(i).IsSloped, AddOneZENLELIXSlab(AutoDeskModel, floors(i), i, arcs), AddOneZENLELIXFloor(AutoDeskModel, floors(i), i, arcs))
                If newId = ElementId.InvalidElementId Then
                    AddWarning("", 0, "add floor '" & floors(i).Name & "'")
                    Continue For
                End If
                floorIds(i) = newId
                LogChange("Added Floor", newId, "")
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add new floors")
            End Try
        Next
        Return floorIds
    End Function

    ''' <summary>
    ''' Adds every wall that is not an opening. Returns the new ids keyed by wall number.
    ''' </summary>
    Friend Function ImportAddZENLELIXWall(ByVal AutoDeskModel As modVer3.S_AutoDeskModel, ByVal n As Integer, ByVal walls() As modVer3.rvtWalls, ByVal arcs() As modVer3.rvtArcs) As SortedDictionary(Of Integer, ElementId)
        ShowImportStep("Adding walls...")
        Dim wallIds As New SortedDictionary(Of Integer, ElementId)
        If n > 0 Then XMLMainElementAdd("Add-New-Wall", "15", 0, Nothing, Nothing)
        For i As Integer = 1 To n
            If walls(i).isOpeningProp Then Continue For
            Try
                Dim newId As ElementId = AddOneZENLELIXWall(AutoDeskModel, walls(i), arcs, i)
                If newId = ElementId.InvalidElementId Then
                    AddWarning("", 0, "add wall '" & walls(i).Name & "'")
                    Continue For
                End If
                wallIds(i) = newId
                LogChange("Added Wall", newId, "")
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add new walls")
            End Try
        Next
        Return wallIds
    End Function

    ''' <summary>
    ''' Cuts the floor openings (entries marked as openings with more than two points) into the
    ''' floors created, found through their extents as in AddNewFloorOpenings.
    ''' </summary>
    Friend Sub ImportAddZENLELIXFloorOpenings(ByVal n As Integer, ByVal floors() As modVer3.rvtFloors, ByVal ids As SortedDictionary(Of Integer, ElementId))
        ShowImportStep("Adding floor openings...")
        Dim limits(n) As modVer3.udtObjectLimit
        For i As Integer = 1 To n
            limits(i) = FillLimit(floors(i).NumberPoints, floors(i).X, floors(i).Y, floors(i).Z)
        Next
        For i As Integer = 1 To n
            If Not floors(i).IsOpening Or floors(i).NumberPoints <= 2 Then Continue For
            Try
                Dim newId As ElementId = AddOneZENLELIXFloorOpening(floors(i), i, n, ids, limits)
                If newId = ElementId.InvalidElementId Then
                    AddWarning("", 0, "add floor opening '" & floors(i).Name & "'")
                    Continue For
                End If
                LogChange("Added Floor Opening", newId, "")
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add new floor openings")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Cuts the four-point wall openings into the walls created, as AddNewWallOpenings does.
    ''' </summary>
    Friend Sub ImportAddZENLELIXWallOpenings(ByVal n As Integer, ByVal walls() As modVer3.rvtWalls, ByVal ids As SortedDictionary(Of Integer, ElementId))
        ShowImportStep("Adding wall openings...")
        Dim limits(n) As modVer3.udtObjectLimit
        For i As Integer = 1 To n
            limits(i) = FillLimit(walls(i).NumberPoints, walls(i).X, walls(i).y, walls(i).z)
        Next
        For i As Integer = 1 To n
            If Not walls(i).isOpeningProp Or walls(i).NumberPoints <> 4 Then Continue For
            Try
                Dim newId As ElementId = AddOneZENLELIXWallOpening(walls(i), i, n, ids, limits)
                If newId = ElementId.InvalidElementId Then
                    AddWarning("", 0, "add wall opening '" & walls(i).Name & "'")
                    Continue For
                End If
                LogChange("Added Wall Opening", newId, "")
            Catch ex As Exception
                AddWarning(ex.Message, 0, "add new wall openings")
            End Try
        Next
    End Sub

#End Region

#Region "Loads"

    ''' <summary>
    ''' Adds the non-zero point loads. AddOneZENLELIXPointLoad warns about each one it cannot add.
    ''' </summary>
    Friend Sub ImportAddZENLELIXPointLoads(ByVal n As Integer, ByVal loads() As modVer3.rvtPointLoads)
        ShowImportStep("Adding point loads...")
        If n > 0 Then XMLMainElementAdd("Add-New-PointLoad", "17", 0, Nothing, Nothing)
        For i As Integer = 1 To n
            If PointLoadIsZeroMagnitude(loads(i)) Then Continue For
            Dim newId As ElementId = AddOneZENLELIXPointLoad(loads(i))
            If newId <> ElementId.InvalidElementId Then LogChange("Added Point Load", newId, "")
        Next
    End Sub

    Friend Sub ImportAddZENLELIXLineLoads(ByVal n As Integer, ByVal loads() As modVer3.rvtLineLoads)
        ShowImportStep("Adding line loads...")
        If n > 0 Then XMLMainElementAdd("Add-New-LineLoad", "18", 0, Nothing, Nothing)
        For i As Integer = 1 To n
            If LineLoadIsZeroMagnitude(loads(i)) Then Continue For
            Dim newId As ElementId = AddOneZENLELIXLineLoad(loads(i))
            If newId <> ElementId.InvalidElementId Then LogChange("Added Line Load", newId, "")
        Next
    End Sub

    Friend Sub ImportAddZENLELIXAreaLoads(ByVal n As Integer, ByVal loads() As modVer3.rvtAreaLoads, ByVal arcs() As modVer3.rvtArcs)
        ShowImportStep("Adding area loads...")
        If n > 0 Then XMLMainElementAdd("Add-New-AreaLoad", "19", 0, Nothing, Nothing)
        For i As Integer = 1 To n
            If AreaLoadIsZeroMagnitude(loads(i)) Then Continue For
            Dim newId As ElementId = AddOneZENLELIXAreaLoad(loads(i), arcs)
            If newId <> ElementId.InvalidElementId Then LogChange("Added Area Load", newId, "")
        Next
    End Sub

#End Region

End Module
