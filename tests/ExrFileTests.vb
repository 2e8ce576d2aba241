Option Explicit On

Imports Autodesk.Revit.DB
Imports EvtaZo
Imports EvtaZo.modVer3

''' <summary>
''' Issue 5: the EXR file written by SaveAutoDeskModel and read by OpenAutoDeskModel, and the tagged reader under it.
''' </summary>
Public Class ExrFileTests

    Private Shared Function TempFile(name As String) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "ExrFileTests")
        Directory.CreateDirectory(dir)
        Return Path.Combine(dir, name)
    End Function

    ''' <summary>A small model filled through the Set* routines as the export commands fill it.</summary>
    Private Shared Function SampleModel(versionNo As Integer) As S_AutoDeskModel
        Dim m As New S_AutoDeskModel
        m.Initialize()
        m.VersionNo = versionNo
        m.Version = "2020.0"
        m.SetRevitLevels(2, {Nothing, New rvtLevels With {.Name = "Base", .Elevation = 0},
                             New rvtLevels With {.Name = "L1", .Elevation = 12.5, .GUIDS = New StrGUIDS With {.RevitGUID = "lvl-1"}}},
                         DisplayUnitType.DUT_KILONEWTONS, "Sample")
        m.SetRevitArcs(1, {Nothing, New rvtArcs With {.radius = 5, .startPtX = 5, .endPtY = 5, .normalZ = 1, .ClockWise = True}})
        Dim sect As New rvtSection With {.Name = "W12X26", .NumberParameters = 1,
                                          .Parameters = {Nothing, New rvtSectionParameter With {.Name = "d", .DValue = 1.02}}}
        m.SetRevitLines(1, {Nothing, New rvtLines With {.ID = 301, .LineType = ColumnLineType.Beam, .x1 = 5, .y2 = 5, .z1 = 12.5,
            .z2 = 12.5, .ArcNo = 1, .Section = sect, .StartReleases = New List(Of Integer) From {4, 5},
            .RigidLinkI = New rvtRigidLink With {.alive = True, .x2 = 0.5}}})
        m.SetRevitWalls(1, {Nothing, New rvtWalls With {.ID = 401, .Thickness = 0.66, .NumberPoints = 2, .X = {0, 0, 10}, .y = {0, 0, 0},
            .z = {0, 0, 0}, .isRectangularWall = True, .rectangularWallStartPoint = New XYZ(0, 0, 0)}})
        Dim outer As New rvtPlaneArea With {.NumberPoints = 3, .Ptx = {0, 0, 10, 0}, .Pty = {0, 0, 0, 10}, .Ptz = {0, 12.5, 12.5, 12.5}, .arcNo = {0, 0, 0, 0}}
        Dim hole As New rvtPlaneArea With {.NumberPoints = 3, .Ptx = {0, 1, 2, 1}, .Pty = {0, 1, 1, 2}, .Ptz = {0, 12.5, 12.5, 12.5}, .arcNo = {0, 0, 0, 0}}
        m.SetRevitFloors(1, {Nothing, New rvtFloors With {.ID = 501, .Name = "Slab", .NumberAreas = 2, .Areas = {Nothing, outer, hole}}})
        Dim mat As New rvtMaterials With {.MaterialName = "A992", .UnitWeight = 0.49}
        mat.Initialize()
        mat.YoungsModulus(1) = 29000
        m.SetRevitMaterials(1, {Nothing, mat})
        m.SetRevitLoadCases(1, {Nothing, New rvtLoadCases With {.Name = "DEAD", .Category = 1}})
        m.SetRevitLoadCombos(1, {Nothing, New rvtLoadCombos With {.Name = "1.4D", .NumberLoadCases = 1, .LoadCases = {Nothing, "DEAD"}, .Factors = {0, 1.4}}})
        m.SetRevitPointLoads(1, {Nothing, New rvtPointLoads With {.LoadCaseName = "DEAD", .X = 5, .Fz = -10}})
        m.SetRevitLineLoads(1, {Nothing, New rvtLineLoads With {.LoadCaseName = "DEAD", .xj = 10, .Fzi = -1, .Fzj = -2}})
        m.SetRevitAreaLoads(1, {Nothing, New rvtAreaLoads With {.LoadCaseName = "DEAD", .NumberCurvePoints = 3, .CurvePointX = {0, 0, 10, 0},
            .CurvePointY = {0, 0, 0, 10}, .CurvePointz = {0, 0, 0, 0}, .LoadZ = -0.05}})
        m.deletedWallsUniqueIds.Add("gone-wall")
        Return m
    End Function

    <Theory>
    <InlineData(3, True)>
    <InlineData(8, False)>
    Public Sub SavedModelReadsBackWithItsRecords(versionNo As Integer, legacy As Boolean)
        Dim file = TempFile($"model{versionNo}.EXR")
        SaveAutoDeskModel(SampleModel(versionNo), file, legacy)
        EXRFileVersionNumber = 0
        Dim m As S_AutoDeskModel
        Using driver As New DialogDriver()
            Assert.True(OpenAutoDeskModel(m, file))
            Assert.Empty(driver.Messages)
        End Using
        Assert.Equal(versionNo, EXRFileVersionNumber)
        Assert.Equal(DisplayUnitType.DUT_KILONEWTONS, m.RevitProjectForceDut)
        Assert.Equal({"Base", "L1"}, {m.RevitLevels(1).Name, m.RevitLevels(2).Name})
        Assert.Equal(12.5, m.RevitLevels(2).Elevation)
        Assert.Equal("lvl-1", m.RevitLevels(2).GUIDS.RevitGUID)
        Assert.Null(m.RevitLevels(1).GUIDS.RevitGUID)
        With m.RevitLines(1)
            Assert.Equal(ColumnLineType.Beam, .LineType)
            Assert.Equal((1, 5.0, 12.5), (.ArcNo, .y2, .z2))
            Assert.Equal("W12X26", .Section.Name)
            Assert.Equal(1.02, .Section.Parameters(1).DValue)
            Assert.Equal({4, 5}, .StartReleases.ToArray())
            Assert.Null(.EndReleases)
            Assert.True(.RigidLinkI.alive AndAlso Not .RigidLinkJ.alive)
        End With
        Assert.Equal((5.0, True), (m.RevitArcs(1).radius, m.RevitArcs(1).ClockWise))
        With m.RevitWalls(1)
            Assert.Equal(10, .X(2))
            Assert.True(.isRectangularWall)
            Assert.NotNull(.rectangularWallStartPoint)
            Assert.Null(.rectangularWallEndPoint)
        End With
        With m.RevitFloors(1)
            Assert.Equal(2, .NumberAreas)
            Assert.Equal({0.0, 1, 2, 1}, .Areas(2).Ptx)
        End With
        Assert.Equal(29000, m.RevitMaterials(1).YoungsModulus(1))
        Assert.Equal(1, m.rvtLoadCaseNamesToIndices("DEAD"))
        Assert.Equal(1, m.rvtLoadComboNamesToIndices("1.4D"))
        Assert.Equal(1.4, m.RevitLoadCombos(1).Factors(1))
        Assert.Equal(-10, m.RevitPointLoads(1).Fz)
        Assert.Equal(-2, m.RevitLineLoads(1).Fzj)
        Assert.Equal((10.0, -0.05), (m.RevitAreaLoads(1).CurvePointX(2), m.RevitAreaLoads(1).LoadZ))
        Assert.Contains("gone-wall", m.deletedWallsUniqueIds)
    End Sub

    <Fact>
    Public Sub MissingOrForeignFileIsRefused()
        Dim file = TempFile("foreign.EXR")
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write("PDF")
            w.Write(8)
        End Using
        Dim m As S_AutoDeskModel
        Using driver As New DialogDriver()
            Assert.False(OpenAutoDeskModel(m, file))
            Assert.False(OpenAutoDeskModel(m, TempFile("absent.EXR")))
            Assert.Equal(2, driver.Messages.Count)
            Assert.Contains("not an EXR file", driver.Messages(0))
            Assert.Contains("not found", driver.Messages(1))
        End Using
    End Sub

    <Fact>
    Public Sub TaggedReaderSkipsItemsItDoesNotAskFor()
        Dim w As New cBinaryStreamWithTags.cWriter()
        w.Write("A", 1)
        w.Write("Extra", "skipped")
        w.Write("Extra2", 2.5)
        w.Write("B", 7)
        w.Writer.Flush()
        Dim r As New cBinaryStreamWithTags.cReader(New MemoryStream(CType(w.BaseStream, MemoryStream).ToArray()))
        Dim a As Integer, b As Integer, c As Integer
        r.Read("A", a)
        r.Read("B", b)
        Assert.Equal((1, 7), (a, b))
        Assert.ThrowsAny(Of Exception)(Sub() r.Read("C", c))
    End Sub
End Class
