Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports EvtaZo

''' <summary>
''' Issue 11: J2 (RevitExportCommand) and J3 (ExportModelCommand) from behind the licence check: options dialog (OK),
''' status pass, the model's Set* and the .EXR file, read back with OpenAutoDeskModel.
''' </summary>
Public Class ExportTests

    ''' <summary>One kip (per foot, per square foot) in the host's internal units.</summary>
    Private Const Kip As Double = 4448.22162 * 3.28084

    ''' <summary>Two levels, a grid, two concrete columns and a beam, a wall, a floor with an opening, a load case and a point, a line and an area load.</summary>
    Friend Shared Function BuildProject() As Document
        Dim doc As New Document() With {.Title = "Frame", .PathName = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName, "Frame.rvt")}
        Dim library = New Autodesk.Revit.ApplicationServices.Application().GetLibraryPaths().Values.First()
        Dim l0 = Level.Create(doc, 0), l1 = Level.Create(doc, 12)
        Grid.Create(doc, Line.CreateBound(New XYZ(0, -5, 0), New XYZ(0, 25, 0)))
        Dim beamType As FamilySymbol = Nothing, columnType As FamilySymbol = Nothing
        doc.LoadFamilySymbol(Path.Combine(library, "Structural Framing", "Concrete", "Concrete-Rectangular Beam.rfa"), "12 x 24", beamType)
        doc.LoadFamilySymbol(Path.Combine(library, "Structural Columns", "Concrete", "Concrete-Rectangular-Column.rfa"), "18 x 24", columnType)
        doc.Create.NewFamilyInstance(New XYZ(0, 0, 0), columnType, l0, StructuralType.Column)
        doc.Create.NewFamilyInstance(New XYZ(20, 0, 0), columnType, l0, StructuralType.Column)
        doc.Create.NewFamilyInstance(Line.CreateBound(New XYZ(0, 0, 12), New XYZ(20, 0, 12)), beamType, l1, StructuralType.Beam)
        Wall.Create(doc, Line.CreateBound(New XYZ(0, 20, 0), New XYZ(20, 20, 0)), l0.Id, True)
        Dim floorType = New FilteredElementCollector(doc).OfClass(GetType(FloorType)).Cast(Of FloorType)().First(Function(t) Not t.IsFoundationSlab)
        Dim floor = doc.Create.NewFloor(Rectangle(0, 0, 20, 20, 12), floorType, l1, True)
        doc.Create.NewOpening(floor, Rectangle(5, 5, 9, 8, 12), True)
        LoadCase.Create(doc, "DL", LoadNature.Create(doc, "Dead").Id, LoadCaseCategory.Dead)
        PointLoad.Create(doc, New XYZ(10, 0, 12), New XYZ(0, 0, -2 * Kip), XYZ.Zero, Nothing, Nothing)
        LineLoad.Create(doc, New XYZ(0, 0, 12), New XYZ(20, 0, 12), New XYZ(0, 0, -0.5 * Kip), XYZ.Zero, Nothing, Nothing)
        Dim outline As New CurveLoop()
        For Each c In Rectangle(0, 0, 20, 20, 12)
            outline.Append(c)
        Next
        AreaLoad.Create(doc, {outline}, New XYZ(0, 0, -0.1 * Kip), ElementId.InvalidElementId)
        Return doc
    End Function

    Friend Shared Function Rectangle(x0 As Double, y0 As Double, x1 As Double, y1 As Double, z As Double) As CurveArray
        Dim pts = {New XYZ(x0, y0, z), New XYZ(x1, y0, z), New XYZ(x1, y1, z), New XYZ(x0, y1, z)}
        Dim curves As New CurveArray()
        For i = 0 To 3
            curves.Append(Line.CreateBound(pts(i), pts((i + 1) Mod 4)))
        Next
        Return curves
    End Function

    Friend Shared Function Ids(Of T As Element)(doc As Document) As List(Of ElementId)
        Return New FilteredElementCollector(doc).OfClass(GetType(T)).ToElementIds().ToList()
    End Function

    ''' <summary>
    ''' The command's steps after its licence check, in its order: RevitExportCommand, or ExportModelCommand when updating.
    ''' The user presses OK in the options dialog and saves to the name the save dialog suggests; returns the file read back.
    ''' </summary>
    Friend Shared Function Export(doc As Document, updating As Boolean, ParamArray selected() As ElementId) As S_AutoDeskModel
        Dim commandData As New ExternalCommandData(New UIApplication(doc))
        commandData.Application.ActiveUIDocument.Selection.SetElementIds(selected)
        Dim exrFile = Path.ChangeExtension(doc.PathName, "exr")
        Using driver As New DialogDriver(Sub(f) If TypeOf f Is frmOptions Then CType(f, frmOptions).btnOK.PerformClick())
            RevitDBUtils.SharedFileDefined = False
            FormCancelled = False
            SetRevitApplication(commandData.Application)
            Assert.True(CheckMatchingRevitVersion(commandData))
            Assert.True(InitializeInternationalToEnglishFamilyAndParameterDictionary())
            Dim model As New S_AutoDeskModel
            model.Initialize()
            Dim curModelPath = doc.PathName
            Dim allElements = RevitDBUtils.GetAllElements(False)
            Dim selectedElements = RevitDBUtils.GetAllElements(True)
            DoRevitSelectedItemsOnly = updating AndAlso selectedElements.Count > 0
            Using group As New TransactionGroup(doc)
                Assert.Equal(TransactionStatus.Started, group.Start("Starting export to .EXR file"))
                Dim t As New Transaction(doc, "Starting Autodesk REX API")
                t.Start()
                oForm = New frmOptions
                oForm.mAllElements = allElements
                oForm.mSelectedElements = selectedElements
                oForm.chkSelection.Checked = DoRevitSelectedItemsOnly
                oForm.chkSelection.Enabled = selectedElements.Count > 0
                oForm.ShowDialog()
                oForm.Dispose()
                Assert.False(FormCancelled)
                LogFileName = Path.ChangeExtension(curModelPath, "EXRlog")
                OpenLogFile(Nothing, curModelPath, If(updating, "exported to update ETABS, SAFE, or SAP20000 model", "exported as new ETABS, SAFE, or SAP20000 model"))
                OpenXMLFile()
                sForm = New FrmStatus
                sForm.mDoingImport = False
                sForm.mUpdateEtabsModel = updating
                sForm.mElements = If(DoRevitSelectedItemsOnly, selectedElements, allElements)
                sForm.m_AutodeskModel = model
                sForm.ShowDialog()
                sForm.Dispose()
                Assert.False(FormCancelled)
                ConvertForceUnitsToKipAndFt()
                t.Commit()
            End Using
            model.VersionNo = If(ExportLegacyEXR, 3, 8)
            model.Version = "2020.0"
            model.IsRevitModelAvailable = True
            model.ModelAvailable = True
            model.IsUpdatingETABSModel = updating
            model.SelectedObjectsOnly = DoRevitSelectedItemsOnly
            model.RevitProjectForceDut = doc.GetUnits().GetFormatOptions(UnitType.UT_Force).DisplayUnits
            model.SetRevitLevels(NumberRevitProjectLevels, RevitProjectLevels, model.RevitProjectForceDut, doc.Title)
            model.SetRevitLines(NumberRevitProjectLines, RevitProjectLines)
            model.SetRevitWalls(NumberRevitProjectWalls, RevitProjectWalls)
            model.SetRevitGrids(NumberRevitProjectGrids, RevitProjectGrids)
            model.SetRevitFloors(NumberRevitProjectFloors, RevitProjectFloors)
            model.SetRevitFootings(NumberRevitProjectFootings, RevitProjectFootings)
            model.SetRevitArcs(NumberRevitProjectArcs, RevitProjectArcs)
            model.SetRevitMaterials(NumberRevitProjectMaterials, RevitProjectMaterials)
            model.SetRevitLoadCases(NumberRevitProjectLoadCases, RevitProjectLoadCases)
            model.SetRevitLoadCombos(NumberRevitProjectLoadCombos, RevitProjectLoadCombos)
            model.SetRevitPointLoads(NumberRevitProjectPointLoads, RevitProjectPointLoads)
            model.SetRevitLineLoads(NumberRevitProjectLineLoads, RevitProjectLineLoads)
            model.SetRevitAreaLoads(NumberRevitProjectAreaLoads, RevitProjectAreaLoads)
            SaveAutoDeskModel(model, exrFile, ExportLegacyEXR)
            CloseLogFile()
            WriteXMLElements()
            CloseXMLFile()
            Assert.Empty(driver.Messages)
        End Using
        Assert.DoesNotContain("Warning", File.ReadAllText(Path.ChangeExtension(doc.PathName, "EXRlog")))
        Dim back As New S_AutoDeskModel
        Assert.True(OpenAutoDeskModel(back, exrFile))
        Return back
    End Function

    <Fact>
    Public Sub NewModelExportWritesTheProject()
        Dim m = Export(BuildProject(), False)
        Assert.False(m.IsUpdatingETABSModel)
        Assert.Equal({0.0, 12.0}, m.RevitLevels.Skip(1).Select(Function(l) l.Elevation))
        Assert.Equal(1, m.NumberRevitGrids)
        Assert.Equal(25.0, m.RevitGrids(1).EndPointY)
        Assert.Equal(3, m.NumberRevitLines)
        Dim beam = m.RevitLines(3)
        Assert.Equal({0.0, 0.0, 12.0, 20.0, 0.0, 12.0}, {beam.x1, beam.y1, beam.z1, beam.x2, beam.y2, beam.z2})
        Assert.Equal("12 x 24", beam.Section.Name)
        Assert.Equal({0.0, 0.0, 0.0, 0.0, 0.0, 12.0}, {m.RevitLines(1).x1, m.RevitLines(1).y1, m.RevitLines(1).z1, m.RevitLines(1).x2, m.RevitLines(1).y2, m.RevitLines(1).z2})
        Assert.Equal("18 x 24", m.RevitLines(1).Section.Name)
        Assert.Equal("Concrete", m.RevitMaterials(beam.Section.MatNo).MaterialName)
        Assert.Equal(1, m.NumberRevitWalls)
        Dim wall = m.RevitWalls(1).Areas(1)
        Assert.Equal(8 / 12, m.RevitWalls(1).Thickness, 6)
        Assert.Equal({0.0, 20.0, 20.0, 20.0, 20.0, 0.0, 0.0, 0.0}, wall.Ptx.Skip(1))
        Assert.Equal({0.0, 0.0, 0.0, 10.0, 10.0, 10.0, 10.0, 0.0}, wall.Ptz.Skip(1))
        Assert.Equal(2, m.NumberRevitFloors)
        Dim floor = m.RevitFloors(1), opening = m.RevitFloors(2)
        Assert.Equal(400.0, floor.Length, 6)
        Assert.Equal({0.0, 20.0, 20.0, 0.0}, floor.X.Skip(1))
        Assert.True(opening.IsOpening)
        Assert.Equal({5.0, 9.0, 9.0, 5.0}, opening.X.Skip(1).Take(4))
        Assert.Equal({5.0, 5.0, 8.0, 8.0}, opening.Y.Skip(1).Take(4))
        Assert.Equal({"DL"}, m.RevitLoadCases.Skip(1).Select(Function(c) c.Name))
        Assert.Equal(-2.0, m.RevitPointLoads(1).Fz, 6)
        Assert.Equal(10.0, m.RevitPointLoads(1).X)
        Assert.Equal(-0.5, m.RevitLineLoads(1).Fzj, 6)
        Assert.Equal(1, m.NumberRevitAreaLoads)
        Assert.Equal("DL", m.RevitAreaLoads(1).LoadCaseName)
        Assert.Equal(-0.1, m.RevitAreaLoads(1).LoadZ, 6)
    End Sub

    <Fact>
    Public Sub UpdateExportWritesOnlyTheSelection()
        Dim doc = BuildProject()
        Dim m = Export(doc, True, Ids(Of Wall)(doc).Concat(Ids(Of PointLoad)(doc)).ToArray())
        Assert.True(m.IsUpdatingETABSModel)
        Assert.True(m.SelectedObjectsOnly)
        Assert.Equal(0, m.NumberRevitLevels)
        Assert.Equal(1, m.NumberRevitWalls)
        Assert.Equal(1, m.NumberRevitPointLoads)
        Assert.Equal(0, m.NumberRevitLines + m.NumberRevitFloors + m.NumberRevitGrids + m.NumberRevitLoadCases + m.NumberRevitLineLoads + m.NumberRevitAreaLoads)
    End Sub

    ''' <summary>A metal material without a structural asset (a wall's layer): its reduction factor has no unit.</summary>
    <Fact>
    Public Sub MetalWithoutAssetKeepsItsReductionFactor()
        Dim doc = BuildProject()
        Dim plate = CType(doc.GetElement(Material.Create(doc, "Plate")), Material)
        plate.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_CLASS).Set(CInt(StructuralAssetClass.Metal))
        plate.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_REDUCTION_FACTOR_METAL).Set(0.9)
        Dim wallType = New FilteredElementCollector(doc).OfClass(GetType(WallType)).Cast(Of WallType)().First()
        wallType.SetCompoundStructure(CompoundStructure.CreateSimpleCompoundStructure({New CompoundStructureLayer(8 / 12, MaterialFunctionAssignment.[Structure], plate.Id)}))
        Dim m = Export(doc, False)
        Dim plateNo = m.RevitMaterials.ToList().FindIndex(Function(x) x.MaterialName = "Plate")
        Assert.Equal(2, m.RevitMaterials(plateNo).MaterialType)
        Assert.Equal(0.9, m.RevitMaterials(plateNo).SteelReductionFactor, 6)
    End Sub

    ''' <summary>
    ''' The thickest wall and floor layer has no material and the other layer's is Undefined: the layer takes the
    ''' category's material, and that one is exported.
    ''' </summary>
    <Fact>
    Public Sub LayerWithoutMaterialExportsTheCategoryMaterialItNames()
        Dim doc = BuildProject()
        Dim plain = Material.Create(doc, "Plain")
        Dim wallType = New FilteredElementCollector(doc).OfClass(GetType(WallType)).Cast(Of HostObjAttributes)().First()
        Dim floorType = New FilteredElementCollector(doc).OfClass(GetType(FloorType)).Cast(Of FloorType)().First(Function(t) Not t.IsFoundationSlab)
        For Each t As HostObjAttributes In {wallType, floorType}
            t.SetCompoundStructure(CompoundStructure.CreateSimpleCompoundStructure({New CompoundStructureLayer(0.5, MaterialFunctionAssignment.[Structure], ElementId.InvalidElementId),
                                                                                    New CompoundStructureLayer(0.1, MaterialFunctionAssignment.Finish1, plain)}))
            t.Category.Material = CType(doc.GetElement(Material.Create(doc, t.Category.Name)), Material)
            t.Category.Material.StructuralAssetId = PropertySetElement.Create(doc, New StructuralAsset(t.Category.Name, StructuralAssetClass.Concrete)).Id
        Next
        Dim m = Export(doc, False)
        Dim layers = {m.RevitWalls(1).Section.LayerMaterialID(1), m.RevitFloors(1).Section.LayerMaterialID(1)}
        Assert.Equal({wallType.Category.Material.Id.IntegerValue, floorType.Category.Material.Id.IntegerValue}, layers)
        Assert.Equal({"Walls", "Floors"}, layers.Select(Function(id) m.RevitMaterials.Take(m.NumberRevitMaterials + 1).FirstOrDefault(Function(x) x.ID = id).MaterialName))
    End Sub

    ''' <summary>
    ''' Reinforcement of a host met again goes to that host's own record, so the hosts after it keep theirs:
    ''' rebar in column 1, column 2, column 1 (a stirrup, with its bar type) and the beam; area reinforcement in
    ''' floors 1, 2, 1 and 3.
    ''' </summary>
    <Fact>
    Public Sub ReinforcementOfAHostMetAgainKeepsEachHostsRecord()
        Dim doc = BuildProject()
        Dim frames = New FilteredElementCollector(doc).OfClass(GetType(FamilyInstance)).Cast(Of FamilyInstance)().ToList()
        Dim bar = RebarBarType.Create(doc)
        bar.Name = "#4"
        Dim addRebar = Sub(host As Element, curves As IEnumerable(Of Curve)) Rebar.CreateFromCurves(doc, RebarStyle.Standard, bar, Nothing, Nothing, host, XYZ.BasisX,
                                                                                                    curves.ToList(), RebarHookOrientation.Left, RebarHookOrientation.Left, True, True)
        addRebar(frames(0), {Line.CreateBound(New XYZ(0.2, 0.2, 1), New XYZ(0.2, 0.2, 11))})
        addRebar(frames(1), {Line.CreateBound(New XYZ(20.2, 0.2, 1), New XYZ(20.2, 0.2, 11))})
        addRebar(frames(0), Rectangle(-0.5, -0.7, 0.5, 0.7, 1))
        addRebar(frames(2), {Line.CreateBound(New XYZ(1, 0, 11.5), New XYZ(19, 0, 11.5))})
        Dim floors = New FilteredElementCollector(doc).OfClass(GetType(Floor)).Cast(Of Floor)().ToList()
        Dim floorType = New FilteredElementCollector(doc).OfClass(GetType(FloorType)).Cast(Of FloorType)().First(Function(t) Not t.IsFoundationSlab)
        floors.Add(doc.Create.NewFloor(Rectangle(30, 0, 40, 10, 12), floorType, CType(doc.GetElement(floors(0).LevelId), Level), True))
        floors.Add(doc.Create.NewFloor(Rectangle(50, 0, 60, 10, 12), floorType, CType(doc.GetElement(floors(0).LevelId), Level), True))
        For Each f In {floors(0), floors(1), floors(0), floors(2)}
            AreaReinforcement.Create(doc, f, Nothing, XYZ.BasisX, ElementId.InvalidElementId, bar.Id, ElementId.InvalidElementId)
        Next
        Dim m = Export(doc, False)
        Assert.Equal(frames.Select(Function(f) f.UniqueId), m.RevitFrameRebarInfo.Skip(1).Select(Function(r) r.GUIDS.RevitGUID))
        Assert.Equal({1, 0, 0}, m.RevitFrameRebarInfo.Skip(1).Select(Function(r) r.NumberOfTransverseRebarRegions))
        Assert.Equal("#4", m.RevitFrameRebarInfo(1).TransverseRebars(1).TransverseRebarLayers(1).BarTypeFamilyName)
        Assert.Equal(floors.Select(Function(f) f.UniqueId), m.RevitFloorRebarInfo.Skip(1).Select(Function(r) r.GUIDS.RevitGUID))
    End Sub

    ''' <summary>Precast families named as the library names them export their section dimensions (the lookup upper-cases the name).</summary>
    <Fact>
    Public Sub PrecastFamiliesExportTheirSectionDimensions()
        Dim doc = BuildProject()
        Dim level = New FilteredElementCollector(doc).OfClass(GetType(Level)).Cast(Of Level)().First()
        Dim families = {("Precast-Rectangular Column with Corbels", "b|h|chamfer"), ("Precast-Rectangular Beam with Cut End", "width|depth"),
                        ("Precast-Single Tee", "width|depth|stem width|slab depth"), ("Precast-Double Tee", "width|tee width|stem width|slab depth|depth"),
                        ("Precast-Concrete Double Tees", "bur|bul|hu|depth|a|cl|cr|slope dim")}
        For k = 0 To families.Length - 1
            Dim names = families(k).Item2.Split("|"c), rfa = Path.Combine(Path.GetDirectoryName(doc.PathName), families(k).Item1 & ".rfa")
            File.WriteAllLines(rfa, {"category: OST_Structural" & If(k = 0, "Columns", "Framing"), "material: Concrete", "type: T"}.Concat(names.Select(Function(n, i) n & ": " & (i + 1))))
            Dim sym As FamilySymbol = Nothing
            doc.LoadFamilySymbol(rfa, "T", sym)
            If k = 0 Then doc.Create.NewFamilyInstance(New XYZ(40, 40, 0), sym, level, StructuralType.Column)
            If k > 0 Then doc.Create.NewFamilyInstance(Line.CreateBound(New XYZ(40, 10 * k, 12), New XYZ(60, 10 * k, 12)), sym, level, StructuralType.Beam)
        Next
        Dim m = Export(doc, False)
        For k = 0 To families.Length - 1
            Dim names = families(k).Item2.ToUpperInvariant().Split("|"c), section = m.RevitLines(4 + k).Section
            Assert.Equal(names, section.Parameters.Skip(1).Select(Function(p) p.Name))
            Assert.Equal(Enumerable.Range(1, names.Length).Select(Function(v) CDbl(v)), section.Parameters.Skip(1).Select(Function(p) p.DValue))
        Next
    End Sub

    ''' <summary>The user presses Cancel on the status form while it works through many elements: the pass stops.</summary>
    <Fact>
    Public Sub CancelDuringTheStatusPassStopsTheExport()
        Dim doc As New Document() With {.Title = "Tall"}
        For i = 1 To 600
            Level.Create(doc, i)
        Next
        SetRevitApplication(New UIApplication(doc))
        FormCancelled = False
        sForm = New FrmStatus With {.mElements = Ids(Of Level)(doc), .m_AutodeskModel = New S_AutoDeskModel}
        Using New DialogDriver(Sub(f) CType(f, FrmStatus).btnCancel.PerformClick())
            sForm.ShowDialog()
        End Using
        sForm.Dispose()
        Assert.True(FormCancelled)
        Assert.InRange(NumberRevitProjectLevels, 1, 599)
    End Sub
End Class
