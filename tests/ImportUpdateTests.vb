Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports EvtaZo

''' <summary>
''' Issues 9 and 11: J5 (ImportModelCommand) from behind the licence check updates the project it was exported from.
''' </summary>
Public Class ImportUpdateTests

    ''' <summary>
    ''' The command's steps after its licence check, in its order. The user picks exrFile, presses OK in frmUpdate and
    ''' answers every message box; the status form runs the update and closes itself. Returns the message boxes' texts.
    ''' </summary>
    Private Shared Function Import(doc As Document, exrFile As String) As List(Of String)
        Dim commandData As New ExternalCommandData(New UIApplication(doc))
        Using driver As New DialogDriver(Sub(f) If TypeOf f Is frmUpdate Then CType(f, frmUpdate).btnOK.PerformClick())
            RevitDBUtils.SharedFileDefined = False
            FormCancelled = False
            SetRevitApplication(commandData.Application)
            Assert.True(CheckMatchingRevitVersion(commandData))
            Assert.True(InitializeInternationalToEnglishFamilyAndParameterDictionary())
            DoRevitSelectedItemsOnly = False
            Dim sEXRFileName = doc.PathName
            Dim selectedElements = GetAllElements(True)
            Dim EXR3D_Name = exrFile
            SharedParametersFileName = Mid(EXR3D_Name, 1, Len(EXR3D_Name) - 4) + "SharedParametersFile.txt"
            If File.Exists(If(commandData.Application.Application.SharedParametersFilename, "")) Then SharedParametersFileName = commandData.Application.Application.SharedParametersFilename
            Dim AutoDeskModel As S_AutoDeskModel = Nothing
            Assert.True(OpenAutoDeskModel(AutoDeskModel, EXR3D_Name))
            LogFileName = Path.ChangeExtension(sEXRFileName, "EXRlog")
            OpenLogFile(AutoDeskModel, EXR3D_Name, "imported to update Revit project")
            OpenXMLFile()
            Using group As New TransactionGroup(doc)
                Dim msg = "Import from ETABS SAFE or SAP2000 to update Revit Project..."
                Assert.Equal(TransactionStatus.Started, group.Start(msg))
                StatusForm = New ETABsExportNewModelForm()
                StatusForm.Text = msg
                StatusForm.Show()
                StatusForm.BringToFront()
                StatusForm.lbl.Text = "Initializing..."
                StatusForm.Refresh()
                Assert.True(ImportInitialize(AutoDeskModel))
                Dim t As New Transaction(doc, StatusForm.Text + "1/2")
                t.Start()
                Assert.True(CreateSharedparameterFile())
                XMLMainElementAdd("Add-New-Material", "1", 0, Nothing, Nothing)
                ImportAddZENLELIXMaterial(AutoDeskModel, False)
                XMLMainElementAdd("Add-New-FloorSection", "2", 0, Nothing, Nothing)
                ImportGetZENLELIXFloorSections(AutoDeskModel, True)
                ImportGetZENLELIXFloorCompositeDecks(AutoDeskModel)
                XMLMainElementAdd("Add-New-WallSection", "3", 0, Nothing, Nothing)
                ImportGetZENLELIXWallSections(AutoDeskModel, True)
                XMLMainElementAdd("Add-New-FrameSection", "4", 0, Nothing, Nothing)
                Dim columns = New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim beams = New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim braces = New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim precast = New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                ImportGetZENLELIXSections(AutoDeskModel, columns, beams, braces, precast)
                t.Commit()
                Dim allElements = RevitDBUtils.GetAllElements(False)
                StatusForm.Close()
                Dim uForm As New frmUpdate With {.m_AutoDeskModel = AutoDeskModel, .mAddingEtabsModelAsNewRevitModel = False, .mAllElements = allElements,
                    .mSelectedElements = selectedElements, .mSelectedColumnTypes = SelectedColumnTypes, .mSelectedBeamTypes = SelectedBeamTypes,
                    .mSelectedBraceTypes = SelectedBraceTypes, .mSelectedPrecastSlabBeamTypes = SelectedPrecastSlabBeamTypes}
                uForm.ShowDialog()
                Assert.False(FormCancelled)
                SelectedColumnTypes = New SortedDictionary(Of String, PairStrings)(uForm.mSelectedColumnTypes, StringComparer.OrdinalIgnoreCase)
                SelectedBeamTypes = New SortedDictionary(Of String, PairStrings)(uForm.mSelectedBeamTypes, StringComparer.OrdinalIgnoreCase)
                SelectedBraceTypes = New SortedDictionary(Of String, PairStrings)(uForm.mSelectedBraceTypes, StringComparer.OrdinalIgnoreCase)
                SelectedPrecastSlabBeamTypes = New SortedDictionary(Of String, PairStrings)(uForm.mSelectedPrecastSlabBeamTypes, StringComparer.OrdinalIgnoreCase)
                XMLMainElementAdd("Add-New-FrameSection", "4", 0, Nothing, Nothing)
                Assert.True(ImportFrames)
                t = New Transaction(doc, "Add-New-FrameSection")
                t.Start()
                ImportAddZENLELIXSections(columns, beams, braces, precast)
                t.Commit()
                sForm = New FrmStatus With {.mDoingImport = True, .mUpdateEtabsModel = False, .mElements = Nothing, .m_AutodeskModel = AutoDeskModel}
                sForm.ShowDialog()
                sForm.Dispose()
                group.Commit()
                WrapUpEXRImport()
                Assert.False(FormCancelled)
            End Using
            Return driver.Messages
        End Using
    End Function

    <Fact>
    Public Sub UpdateMovesReplacesDeletesAndAdds()
        Dim doc = ExportTests.BuildProject()
        Dim m = ExportTests.Export(doc, False)
        Dim exrFile = Path.ChangeExtension(doc.PathName, "exr")
        Dim column = doc.GetElement(ExportTests.Ids(Of FamilyInstance)(doc).First())
        Dim wall = ExportTests.Ids(Of Wall)(doc).Single()
        ' The analysis program writes fixed ends, moves column 1, gives the beam a deeper type, erases the wall and adds a floor.
        Assert.Equal(column.UniqueId, m.RevitLines(1).GUIDS.RevitGUID)
        For i = 1 To m.NumberRevitLines
            m.RevitLines(i).StartReleases = New List(Of Integer)(New Integer(5) {}) : m.RevitLines(i).EndReleases = m.RevitLines(i).StartReleases
        Next
        m.RevitLines(1).x1 = 2 : m.RevitLines(1).x2 = 2
        m.RevitLines(3).Section.Name = "16 x 32"
        m.deletedWallsUniqueIds = New HashSet(Of String) From {m.RevitWalls(1).GUIDS.RevitGUID}
        m.SetRevitWalls(0, Nothing)
        Dim floor = m.RevitFloors(1)
        floor.GUIDS = New StrGUIDS With {.ETABSGUID = "F2", .OriginatingGUID = "F2"}
        floor.X = floor.X.Select(Function(x) x + 20).ToArray()
        floor.Areas = Nothing : floor.NumberAreas = 0
        m.SetRevitFloors(3, m.RevitFloors.Take(3).Concat({floor}).ToArray())
        SaveAutoDeskModel(m, exrFile, False)

        Assert.Empty(Import(doc, exrFile))
        Assert.DoesNotContain("Warning", File.ReadAllText(Path.ChangeExtension(doc.PathName, "EXRlog")))

        Dim members = New FilteredElementCollector(doc).OfClass(GetType(FamilyInstance)).Cast(Of FamilyInstance)().ToList()
        Assert.Equal({2.0, 20.0}, members.Where(Function(f) f.StructuralType = StructuralType.Column).Select(Function(f) CType(f.Location, LocationPoint).Point.X).OrderBy(Function(x) x))
        Dim beam = members.Single(Function(f) f.StructuralType = StructuralType.Beam)
        Assert.Equal("16 x 32", beam.Symbol.Name)
        Assert.Null(doc.GetElement(wall))
        Dim floors = ExportTests.Ids(Of Floor)(doc).Select(Function(id) doc.GetElement(id).GetAnalyticalModel().GetCurves(AnalyticalCurveType.ActiveCurves).Select(Function(c) c.GetEndPoint(0).X)).ToList()
        Assert.Equal(2, floors.Count)
        Assert.Contains(floors, Function(xs) xs.Min() = 20 AndAlso xs.Max() = 40)
    End Sub

    <Fact>
    Public Sub UpdateKeepsABeamWhoseRigidLinksEndAtItsAxis()
        ' The analysis program puts the beam's joints 1 ft off its axis, with rigid links back onto it.
        Dim doc = ExportTests.BuildProject()
        Dim m = ExportTests.Export(doc, False)
        Dim exrFile = Path.ChangeExtension(doc.PathName, "exr")
        Dim link As New rvtRigidLink With {.alive = True, .y1 = 1}
        m.RevitLines(3).y1 = 1 : m.RevitLines(3).y2 = 1
        link.x1 = 0 : link.x2 = 0 : m.RevitLines(3).RigidLinkI = link
        link.x1 = 20 : link.x2 = 20 : m.RevitLines(3).RigidLinkJ = link
        SaveAutoDeskModel(m, exrFile, False)
        Import(doc, exrFile)
        Dim beam = New FilteredElementCollector(doc).OfClass(GetType(FamilyInstance)).Cast(Of FamilyInstance)().Single(Function(f) f.StructuralType = StructuralType.Beam)
        Assert.Equal(0.0, CType(beam.Location, LocationCurve).Curve.GetEndPoint(0).Y)
        Assert.DoesNotContain("Moved", File.ReadAllText(Path.ChangeExtension(doc.PathName, "EXRlog")))
    End Sub

    <Fact>
    Public Sub UpdateAddsAnAreaLoadOnAVerticalPlaneWithAnArchedEdge()
        ' A wind load on the plane y = 0 whose top edge is a half circle: its reference normal has no Z component.
        Dim doc = ExportTests.BuildProject()
        Dim m = ExportTests.Export(doc, False)
        Dim exrFile = Path.ChangeExtension(doc.PathName, "exr")
        m.SetRevitArcs(1, {Nothing, New rvtArcs With {.radius = 10, .centerX = 10, .centerZ = 12, .startPtX = 20, .startPtZ = 12, .endPtZ = 12, .normalY = -1}})
        Dim wind As New rvtAreaLoads With {.GUIDS = New StrGUIDS With {.ETABSGUID = "A2", .OriginatingGUID = "A2"}, .LoadCaseName = "DL", .NumberCurvePoints = 4,
            .CurvePointX = {0, 0, 20, 20, 0}, .CurvePointY = {0, 0, 0, 0, 0}, .CurvePointz = {0, 0, 0, 12, 12}, .forceX = {0, 0, 0, 1, 0},
            .NumberRefPoints = 1, .RefPointX = {0, 0}, .RefPointY = {0, 1}, .RefPointZ = {0, 0}, .LoadY = -0.02}
        m.SetRevitAreaLoads(2, {Nothing, m.RevitAreaLoads(1), wind})
        SaveAutoDeskModel(m, exrFile, False)
        Import(doc, exrFile)
        Assert.DoesNotContain("area load", File.ReadAllText(Path.ChangeExtension(doc.PathName, "EXRlog")))
        Assert.Equal(2, ExportTests.Ids(Of AreaLoad)(doc).Count)
    End Sub
End Class
