Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports EvtaZo

''' <summary>
''' J4 (clsZENLELIXNewModel) from behind the licence check: the .EXR of a J2 export imported as a new project.
''' </summary>
Public Class ImportNewModelTests

    ''' <summary>One kip (per foot, per square foot) in the host's internal units.</summary>
    Private Const Kip As Double = 4448.22162 * 3.28084

    Private Shared Function Ends(c As Curve) As Double()
        Return {c.GetEndPoint(0).X, c.GetEndPoint(0).Y, c.GetEndPoint(0).Z, c.GetEndPoint(1).X, c.GetEndPoint(1).Y, c.GetEndPoint(1).Z}
    End Function

    Private Shared Function All(Of T As Element)(doc As Document) As List(Of T)
        Return New FilteredElementCollector(doc).OfClass(GetType(T)).Cast(Of T)().ToList()
    End Function

    ''' <summary>
    ''' The command's steps after its licence check, in its order; the user picks the exported file, presses OK in
    ''' frmUpdate and answers the closing message. Early returns of the command fail the test; its Catch blocks are left out.
    ''' </summary>
    Private Shared Function Import(doc As Document, ModelName As String) As List(Of String)
        Dim commandData As New ExternalCommandData(New UIApplication(doc))
        Using driver As New DialogDriver(Sub(f) If TypeOf f Is frmUpdate Then CType(f, frmUpdate).btnOK.PerformClick())
            RevitDBUtils.SharedFileDefined = False
            FormCancelled = False
            SetRevitApplication(commandData.Application)
            Assert.True(CheckMatchingRevitVersion(commandData))
            Assert.True(InitializeInternationalToEnglishFamilyAndParameterDictionary())
            InitializeLevel()
            SharedParametersFileName = Mid(ModelName, 1, Len(ModelName) - 4) & "SharedParametersFile.txt"
            If Not String.IsNullOrEmpty(commandData.Application.Application.SharedParametersFilename) AndAlso File.Exists(commandData.Application.Application.SharedParametersFilename) Then
                SharedParametersFileName = commandData.Application.Application.SharedParametersFilename
            End If
            Dim ModelToRead As S_AutoDeskModel
            Assert.True(OpenAutoDeskModel(ModelToRead, ModelName))
            LogFileName = Path.ChangeExtension(ModelName, "EXRlog")
            OpenLogFile(ModelToRead, ModelName, "imported as new Revit project")
            OpenXMLFile()
            StatusForm = New ETABsExportNewModelForm
            StatusForm.Text = "Import from ETABS/SAFE/SAP2000 as new Revit Project..."
            StatusForm.Show()
            StatusForm.BringToFront()
            StatusForm.lbl.Text = "Initializing..."
            StatusForm.Refresh()
            Using myTransGroup As New TransactionGroup(doc)
                Assert.Equal(TransactionStatus.Started, myTransGroup.Start(StatusForm.Text))
                Assert.True(ImportInitialize(ModelToRead))
                Dim myTransaction As New Transaction(doc, StatusForm.Text + "1/2")
                myTransaction.Start()
                Assert.True(CreateSharedparameterFile())
                XMLMainElementAdd("Add-New-Material", "1", 0, Nothing, Nothing)
                ImportAddZENLELIXMaterial(ModelToRead, True)
                XMLMainElementAdd("Add-New-FloorSection", "2", 0, Nothing, Nothing)
                ImportGetZENLELIXFloorCompositeDecks(ModelToRead)
                ImportGetZENLELIXFloorSections(ModelToRead, False)
                XMLMainElementAdd("Add-New-WallSection", "3", 0, Nothing, Nothing)
                ImportGetZENLELIXWallSections(ModelToRead, False)
                XMLMainElementAdd("Add-New-FrameSection", "4", 0, Nothing, Nothing)
                Dim ColumnSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim BeamSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim BraceSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                ImportGetZENLELIXSections(ModelToRead, ColumnSections, BeamSections, BraceSections, Nothing)
                Dim dlg As New frmUpdate()
                dlg.m_AutoDeskModel = ModelToRead
                dlg.mAddingEtabsModelAsNewRevitModel = True
                dlg.gbxObjects.Text = "Select Objects"
                dlg.Text = "Import to Create New Revit Project from ETABS/SAFE/SAP2000"
                dlg.chkSelection.Visible = False
                dlg.mAllElements = GetAllElements(False)
                dlg.mSelectedElements = New List(Of ElementId)
                dlg.mSelectedColumnTypes = SelectedColumnTypes
                dlg.mSelectedBeamTypes = SelectedBeamTypes
                dlg.mSelectedBraceTypes = SelectedBraceTypes
                dlg.mSelectedPrecastSlabBeamTypes = Nothing
                dlg.ShowDialog()
                Assert.False(FormCancelled)
                SelectedColumnTypes = New SortedDictionary(Of String, PairStrings)(dlg.mSelectedColumnTypes, StringComparer.OrdinalIgnoreCase)
                SelectedBeamTypes = New SortedDictionary(Of String, PairStrings)(dlg.mSelectedBeamTypes, StringComparer.OrdinalIgnoreCase)
                SelectedBraceTypes = New SortedDictionary(Of String, PairStrings)(dlg.mSelectedBraceTypes, StringComparer.OrdinalIgnoreCase)
                ReDim ModelToRead.StoryObjectNo(Math.Max(ModelToRead.NumberRevitLevels, 1))
                ImportAddZENLELIXLevel(ModelToRead.NumberRevitLevels, ModelToRead.RevitLevels)
                If ImportFrames Then ImportAddZENLELIXSections(ColumnSections, BeamSections, BraceSections, Nothing)
                Dim GridIDsCreated As List(Of ElementId) = Nothing
                If ImportGrids Then GridIDsCreated = ImportAddZENLELIXGrid(ModelToRead.NumberRevitGrids, ModelToRead.RevitGrids, ModelToRead.RevitArcs)
                Dim revitIDDict As New SortedDictionary(Of Integer, ElementId)
                If ImportFrames Then revitIDDict = ImportAddZENLELIXLines(ModelToRead)
                Dim FloorIDDict As SortedDictionary(Of Integer, ElementId) = Nothing
                If ImportFloors Then FloorIDDict = ImportAddZENLELIXFloor(ModelToRead, ModelToRead.NumberRevitFloors, ModelToRead.RevitFloors, ModelToRead.RevitArcs)
                Dim WallIDDict As SortedDictionary(Of Integer, ElementId) = Nothing
                If ImportWalls Then WallIDDict = ImportAddZENLELIXWall(ModelToRead, ModelToRead.NumberRevitWalls, ModelToRead.RevitWalls, ModelToRead.RevitArcs)
                ReDim ModelToRead.LoadCaseObjectNo(Math.Max(ModelToRead.NumberRevitLoadCases, 1))
                AddNewLoadCases(ModelToRead, -1, UpdateLoadCasesToRevitApplication(ModelToRead, 0, False))
                If ImportLoadCombos Then
                    ReDim ModelToRead.LoadComboObjectNo(Math.Max(ModelToRead.NumberRevitLoadCombos, 1))
                    AddNewLoadCombos(ModelToRead, -1, UpdateLoadCombosToRevitApplication(ModelToRead, 0, False))
                End If
                If ImportPointLoads Or ImportLineLoads Or ImportAreaLoads Then
                    AdjustLoadsBeforeCreationInRevit(ModelToRead.NumberRevitPointLoads, ModelToRead.RevitPointLoads, ModelToRead.NumberRevitLineLoads, ModelToRead.RevitLineLoads, ModelToRead.NumberRevitAreaLoads, ModelToRead.RevitAreaLoads)
                End If
                If ImportPointLoads Then
                    ReDim ModelToRead.PointLoadObjectNo(Math.Max(ModelToRead.NumberRevitPointLoads, 1))
                    ImportAddZENLELIXPointLoads(ModelToRead.NumberRevitPointLoads, ModelToRead.RevitPointLoads)
                End If
                If ImportLineLoads Then
                    ReDim ModelToRead.LineLoadObjectNo(Math.Max(ModelToRead.NumberRevitLineLoads, 1))
                    ImportAddZENLELIXLineLoads(ModelToRead.NumberRevitLineLoads, ModelToRead.RevitLineLoads)
                End If
                If ImportAreaLoads Then
                    ReDim ModelToRead.AreaLoadObjectNo(Math.Max(ModelToRead.NumberRevitAreaLoads, 1))
                    ImportAddZENLELIXAreaLoads(ModelToRead.NumberRevitAreaLoads, ModelToRead.RevitAreaLoads, ModelToRead.RevitArcs)
                End If
                myTransaction.Commit()
                myTransaction = New Transaction(doc, "Regenerate 1/2")
                myTransaction.Start()
                doc.Regenerate()
                myTransaction.Commit()
                myTransaction = New Transaction(doc, StatusForm.Text + "2/2")
                myTransaction.Start()
                If GridIDsCreated IsNot Nothing Then MaximizeNewGrids3DExtents(GridIDsCreated)
                If ImportFrames Then AdjustNewBraceReleases(ModelToRead, revitIDDict)
                If ImportFloors And ImportOpenings Then ImportAddZENLELIXFloorOpenings(ModelToRead.NumberRevitFloors, ModelToRead.RevitFloors, FloorIDDict)
                If ImportWalls And ImportOpenings Then ImportAddZENLELIXWallOpenings(ModelToRead.NumberRevitWalls, ModelToRead.RevitWalls, WallIDDict)
                StatusForm.Close()
                StatusForm.Dispose()
                StatusForm = Nothing
                MsgBox("Data transfer complete.")
                myTransaction.Commit()
                WrapUpEXRImport()
                myTransaction = New Transaction(doc, "Regenerate 2/2")
                myTransaction.Start()
                doc.Regenerate()
                myTransaction.Commit()
                myTransGroup.Commit()
            End Using
            Return driver.Messages
        End Using
    End Function

    <Fact>
    Public Sub NewModelImportRebuildsTheExportedProject()
        Dim source = ExportTests.BuildProject()
        ExportTests.Export(source, False)
        Dim exrFile = Path.ChangeExtension(source.PathName, "exr")
        Dim doc As New Document()
        Assert.Equal({"Data transfer complete."}, Import(doc, exrFile))
        ' The J2 file carries no release lists and repeats the corners of the area load outline (see the report).
        Assert.All(File.ReadAllLines(Path.ChangeExtension(exrFile, "EXRlog")).Where(Function(l) l.StartsWith("Warning")), Sub(l) Assert.Matches("set member releases|add new area load", l))
        Assert.Equal({0.0, 12.0}, All(Of Level)(doc).Select(Function(l) l.Elevation).OrderBy(Function(e) e))
        Assert.Equal({0.0, -5.0, 0.0, 0.0, 25.0, 0.0}, Ends(All(Of Grid)(doc).Single().Curve))
        Dim members = All(Of FamilyInstance)(doc)
        Assert.Equal({"18 x 24", "18 x 24", "12 x 24"}, members.Select(Function(m) m.Symbol.Name))
        Assert.Equal({0.0, 0.0, 12.0, 20.0, 0.0, 12.0}, Ends(CType(members(2).Location, LocationCurve).Curve))
        Assert.Equal({20.0, 0.0, 0.0}, {CType(members(1).Location, LocationPoint).Point.X, CType(members(1).Location, LocationPoint).Point.Y, CType(members(1).Location, LocationPoint).Point.Z})
        Dim wall = All(Of Wall)(doc).Single()
        Assert.Equal({0.0, 20.0, 0.0, 20.0, 20.0, 0.0}, Ends(CType(wall.Location, LocationCurve).Curve))
        Assert.Equal(8 / 12, wall.Width, 6)
        Dim floor = All(Of Floor)(doc).Single(), opening = All(Of Opening)(doc).Single()
        Assert.Equal(12.0, CType(doc.GetElement(floor.LevelId), Level).Elevation)
        Assert.Equal(floor.Id, opening.Host.Id)
        Dim corners = opening.BoundaryCurves.Cast(Of Curve)().Select(Function(c) c.GetEndPoint(0)).ToList()
        Assert.Equal({5.0, 9.0}, {corners.Min(Function(p) p.X), corners.Max(Function(p) p.X)})
        Assert.Equal({5.0, 8.0}, {corners.Min(Function(p) p.Y), corners.Max(Function(p) p.Y)})
        Assert.Equal({"DL"}, All(Of LoadCase)(doc).Select(Function(c) c.Name))
        Dim pointLoad = All(Of PointLoad)(doc).Single(), lineLoad = All(Of LineLoad)(doc).Single()
        Assert.Equal(-2.0, pointLoad.ForceVector.Z / Kip, 6)
        Assert.Equal(10.0, pointLoad.Point.X, 6)
        Assert.Equal(-0.5, lineLoad.ForceVector1.Z / Kip, 6)
        Assert.Equal({"DL", "DL"}, {pointLoad.LoadCaseName, lineLoad.LoadCaseName})
    End Sub

    ''' <summary>The members of the project BuildProject exports, after the analysis program changed the file, imported as new.</summary>
    Private Shared Function ImportEdited(edit As Action(Of S_AutoDeskModel)) As List(Of FamilyInstance)
        Dim source = ExportTests.BuildProject()
        Dim m = ExportTests.Export(source, False)
        Dim exrFile = Path.ChangeExtension(source.PathName, "exr")
        edit(m)
        SaveAutoDeskModel(m, exrFile, False)
        Dim doc As New Document()
        Import(doc, exrFile)
        Return All(Of FamilyInstance)(doc)
    End Function

    ''' <summary>Issue 15, find 8: a column whose top the analysis program moved 4 ft in x is placed along its slanted line.</summary>
    <Fact>
    Public Sub NewModelImportPlacesASlantedColumnAlongItsLine()
        Dim members = ImportEdited(Sub(m) m.RevitLines(1).x2 = 4)
        Assert.Equal({0.0, 0.0, 0.0, 4.0, 0.0, 12.0}, Ends(CType(members(0).Location, LocationCurve).Curve))
    End Sub

    ''' <summary>Issue 15, find 20: a beam a rounding (0.004 ft) below its level is placed on that level.</summary>
    <Fact>
    Public Sub NewModelImportPlacesABeamWithinRoundingBelowALevel()
        Dim members = ImportEdited(Sub(m)
                                       m.RevitLines(3).z1 = 11.996 : m.RevitLines(3).z2 = 11.996
                                   End Sub)
        Dim beam = members.Single(Function(f) f.StructuralType = StructuralType.Beam)
        Assert.Equal(12.0, CType(beam.Document.GetElement(beam.LevelId), Level).Elevation)
    End Sub

    ''' <summary>
    ''' Issue 16: the job's family name mapping file. A line with one "=" and one quote, and one with two "=" and four
    ''' quotes, are each reported and skipped; the line after them still loads.
    ''' </summary>
    <Fact>
    Public Sub MappingFileSkipsBadLinesAndLoadsTheRest()
        Dim mapFile = Path.Combine(Path.GetDirectoryName(GetType(clsZENLELIXNewModel).Assembly.Location), "ZenleLixXRevit Family Name Mapping.txt")
        File.WriteAllLines(mapFile, {"ZenleLixXRevit Family Name Mapping File Internal version 1.0", "'Poutre = Beam", "'Poutre A' == 'Beam A'", "'Poutre B' = 'Beam B'"})
        Dim driver As New DialogDriver()
        Try
            Using driver
                Assert.True(InitializeInternationalToEnglishFamilyAndParameterDictionary())
            End Using
        Finally
            File.Delete(mapFile)
        End Try
        Assert.Equal(2, driver.Messages.FindAll(Function(m) m.EndsWith("is not a correct assignment")).Count)
        Assert.Equal({"Poutre A", "Beam B"}, {ImperialFamilyOrParameterName("Poutre A"), ImperialFamilyOrParameterName("Poutre B")})
    End Sub
End Class
