Option Explicit On

Imports Autodesk.Revit.DB

''' <summary>
''' The .EXR file. It starts with the string "EXR" and VersionNo, then every model field in a fixed
''' order. Version 3 (legacy) is written untagged (cFileStream), later versions tagged
''' (cFileStreamWithTags); the reader tells them apart by the first four bytes. Record arrays are
''' written as their count and records 1 to count; other arrays as UBound (-1 for Nothing) and
''' elements 0 to UBound.
''' </summary>
Partial Module modVer3

    Private Const EXRMagic As String = "EXR"

    Private Delegate Sub RecordIO(Of T)(ByVal io As cEXRIO, ByRef v As T)

    ''' <summary>Moves values between the model and an EXR stream: writes when given a writer, reads otherwise.</summary>
    Private Class cEXRIO
        Private ReadOnly w As cStream.cWriter
        Private ReadOnly r As cStream.cReader

        Friend Sub New(ByVal writer As cStream.cWriter, ByVal reader As cStream.cReader)
            w = writer : r = reader
        End Sub

        Friend Sub V(ByVal tag As String, ByRef x As Integer)
            If w IsNot Nothing Then w.Write(tag, x) Else r.Read(tag, x)
        End Sub

        Friend Sub V(ByVal tag As String, ByRef x As Double)
            If w IsNot Nothing Then w.Write(tag, x) Else r.Read(tag, x)
        End Sub

        Friend Sub V(ByVal tag As String, ByRef x As String)
            If w IsNot Nothing Then w.Write(tag, x) Else r.Read(tag, x)
        End Sub

        Friend Sub V(ByVal tag As String, ByRef x As Boolean)
            If w IsNot Nothing Then w.Write(tag, x) Else r.Read(tag, x)
        End Sub

        Friend Sub V(ByVal tag As String, ByRef x As Byte)
            If w IsNot Nothing Then w.Write(tag, x) Else r.Read(tag, x)
        End Sub

        Friend Sub V(ByVal tag As String, ByRef x As XYZ)
            Dim has As Boolean = x IsNot Nothing
            V(tag, has)
            If Not has Then x = Nothing : Return
            Dim px As Double, py As Double, pz As Double
            If w IsNot Nothing Then px = x.X : py = x.Y : pz = x.Z
            V(tag & ".X", px) : V(tag & ".Y", py) : V(tag & ".Z", pz)
            If w Is Nothing Then x = New XYZ(px, py, pz)
        End Sub

        ''' <summary>UBound of x, -1 for Nothing; reading allocates x.</summary>
        Private Function Bound(Of T)(ByVal tag As String, ByRef x As T()) As Integer
            Dim n As Integer = If(x Is Nothing, -1, UBound(x))
            V(tag & ".n", n)
            If w Is Nothing Then x = If(n < 0, Nothing, New T(n) {})
            Return n
        End Function

        Friend Sub V(ByVal tag As String, ByRef x As Integer())
            For i As Integer = 0 To Bound(tag, x) : V(tag, x(i)) : Next
        End Sub

        Friend Sub V(ByVal tag As String, ByRef x As Double())
            For i As Integer = 0 To Bound(tag, x) : V(tag, x(i)) : Next
        End Sub

        Friend Sub V(ByVal tag As String, ByRef x As String())
            For i As Integer = 0 To Bound(tag, x) : V(tag, x(i)) : Next
        End Sub

        Friend Sub V(Of T)(ByVal tag As String, ByRef x As T(), ByVal f As RecordIO(Of T))
            For i As Integer = 0 To Bound(tag, x) : f(Me, x(i)) : Next
        End Sub

        ''' <summary>Records 1 to n; reading sets n and allocates x.</summary>
        Friend Sub V(Of T)(ByVal tag As String, ByRef n As Integer, ByRef x As T(), ByVal f As RecordIO(Of T))
            V(tag & ".n", n)
            If w Is Nothing Then x = New T(Math.Max(n, 0)) {}
            For i As Integer = 1 To n : f(Me, x(i)) : Next
        End Sub

        Friend Sub V(ByVal tag As String, ByRef x As List(Of Integer))
            Dim a() As Integer = If(x Is Nothing, Nothing, x.ToArray())
            V(tag, a)
            If w Is Nothing Then x = If(a Is Nothing, Nothing, New List(Of Integer)(a))
        End Sub

        Friend Sub V(ByVal tag As String, ByRef x As HashSet(Of String))
            Dim a() As String = If(x Is Nothing, Nothing, x.ToArray())
            V(tag, a)
            If w Is Nothing Then x = If(a Is Nothing, Nothing, New HashSet(Of String)(a))
        End Sub
    End Class

    ''' <summary>Writes the model to fileName: untagged when legacy (version 3), tagged otherwise.</summary>
    Friend Sub SaveAutoDeskModel(ByVal model As S_AutoDeskModel, ByVal fileName As String, ByVal legacy As Boolean)
        Dim w As cStream.cWriter = If(legacy, CType(New cFileStream.cWriter(fileName), cStream.cWriter), New cFileStreamWithTags.cWriter(fileName))
        Try
            Dim io As New cEXRIO(w, Nothing)
            Dim magic As String = EXRMagic
            io.V("EXR", magic)
            io.V("VersionNo", model.VersionNo)
            IOModel(io, model)
        Finally
            w.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads an EXR file into model and sets EXRFileVersionNumber to its version. A missing, empty
    ''' or unreadable file is reported to the user and gives False.
    ''' </summary>
    Friend Function OpenAutoDeskModel(ByRef model As S_AutoDeskModel, ByVal fileName As String) As Boolean
        If Not System.IO.File.Exists(fileName) Then
            MsgBox("The EXR file " & fileName & " was not found.")
            Return False
        End If
        model.Initialize()
        Dim fs As System.IO.Stream = Nothing
        Dim r As cStream.cReader = Nothing
        Try
            fs = System.IO.File.OpenRead(fileName)
            Dim head(3) As Byte
            If fs.Read(head, 0, 4) < 4 Then Throw New System.IO.InvalidDataException("The file is empty.")
            fs.Position = 0
            ' A tagged file starts with the Int32 type code of its first item, a String.
            If BitConverter.ToInt32(head, 0) = TypeCode.String Then r = New cBinaryStreamWithTags.cReader(fs) Else r = New cBinaryStream.cReader(fs)
            Dim io As New cEXRIO(Nothing, r)
            Dim magic As String = ""
            io.V("EXR", magic)
            If magic <> EXRMagic Then Throw New System.IO.InvalidDataException("It is not an EXR file.")
            io.V("VersionNo", model.VersionNo)
            IOModel(io, model)
            model.SetRevitLoadCases(model.NumberRevitLoadCases, model.RevitLoadCases)
            model.SetRevitLoadCombos(model.NumberRevitLoadCombos, model.RevitLoadCombos)
            EXRFileVersionNumber = model.VersionNo
            Return True
        Catch ex As Exception
            MsgBox("Unable to read the EXR file " & fileName & "." & vbNewLine & ex.Message)
            Return False
        Finally
            If r IsNot Nothing Then r.Close() Else If fs IsNot Nothing Then fs.Close()
        End Try
    End Function

#Region "Field order of the file"

    Private Sub IOModel(ByVal io As cEXRIO, ByRef m As S_AutoDeskModel)
        io.V("Version", m.Version)
        io.V("IsRevitModelAvailable", m.IsRevitModelAvailable)
        io.V("ModelAvailable", m.ModelAvailable)
        io.V("IsUpdatingETABSModel", m.IsUpdatingETABSModel)
        io.V("SelectedObjectsOnly", m.SelectedObjectsOnly)
        Dim dut As Integer = m.RevitProjectForceDut
        io.V("RevitProjectForceDut", dut)
        m.RevitProjectForceDut = CType(dut, DisplayUnitType)
        io.V("RevitProjectTitle", m.RevitProjectTitle)
        io.V("Levels", m.NumberRevitLevels, m.RevitLevels, AddressOf IOLevel)
        io.V("Lines", m.NumberRevitLines, m.RevitLines, AddressOf IOLine)
        io.V("Walls", m.NumberRevitWalls, m.RevitWalls, AddressOf IOWall)
        io.V("Grids", m.NumberRevitGrids, m.RevitGrids, AddressOf IOGrid)
        io.V("Floors", m.NumberRevitFloors, m.RevitFloors, AddressOf IOFloor)
        io.V("Footings", m.NumberRevitFootings, m.RevitFootings, AddressOf IOFloor)
        io.V("Arcs", m.NumberRevitArcs, m.RevitArcs, AddressOf IOArc)
        io.V("Materials", m.NumberRevitMaterials, m.RevitMaterials, AddressOf IOMaterial)
        io.V("LoadCases", m.NumberRevitLoadCases, m.RevitLoadCases, AddressOf IOLoadCase)
        io.V("LoadCombos", m.NumberRevitLoadCombos, m.RevitLoadCombos, AddressOf IOLoadCombo)
        io.V("PointLoads", m.NumberRevitPointLoads, m.RevitPointLoads, AddressOf IOPointLoad)
        io.V("LineLoads", m.NumberRevitLineLoads, m.RevitLineLoads, AddressOf IOLineLoad)
        io.V("AreaLoads", m.NumberRevitAreaLoads, m.RevitAreaLoads, AddressOf IOAreaLoad)
        io.V("FrameRebarInfo", m.NumberRevitFrameRebarInfo, m.RevitFrameRebarInfo, AddressOf IOFrameRebar)
        io.V("FloorRebarInfo", m.NumberRevitFloorRebarInfo, m.RevitFloorRebarInfo, AddressOf IOFloorRebar)
        io.V("WallRebarInfo", m.NumberRevitWallRebarInfo, m.RevitWallRebarInfo, AddressOf IOWallRebar)
        io.V("deletedLines", m.deletedLinesUniqueIds)
        io.V("deletedWalls", m.deletedWallsUniqueIds)
        io.V("deletedFloors", m.deletedFloorsUniqueIds)
        io.V("deletedPointLoads", m.deletedPointLoadsUniqueIds)
        io.V("deletedLineLoads", m.deletedLineLoadsUniqueIds)
        io.V("deletedAreaLoads", m.deletedAreaLoadsUniqueIds)
    End Sub

    Private Sub IOGuids(ByVal io As cEXRIO, ByRef g As StrGUIDS)
        io.V("RevitGUID", g.RevitGUID) : io.V("ETABSGUID", g.ETABSGUID) : io.V("SAP2000GUID", g.SAP2000GUID)
        io.V("SAFEGUID", g.SAFEGUID) : io.V("OriginatingGUID", g.OriginatingGUID)
    End Sub

    Private Sub IOLevel(ByVal io As cEXRIO, ByRef v As rvtLevels)
        io.V("ID", v.ID) : io.V("Name", v.Name) : io.V("Elevation", v.Elevation) : IOGuids(io, v.GUIDS)
    End Sub

    Private Sub IOLink(ByVal io As cEXRIO, ByRef v As rvtRigidLink)
        io.V("alive", v.alive)
        io.V("x1", v.x1) : io.V("y1", v.y1) : io.V("z1", v.z1) : io.V("x2", v.x2) : io.V("y2", v.y2) : io.V("z2", v.z2)
    End Sub

    Private Sub IOSectionParameter(ByVal io As cEXRIO, ByRef v As rvtSectionParameter)
        io.V("Name", v.Name) : io.V("DValue", v.DValue) : io.V("LValue", v.LValue)
    End Sub

    Private Sub IOSection(ByVal io As cEXRIO, ByRef v As rvtSection)
        io.V("Name", v.Name) : io.V("ID", v.ID) : io.V("Type", v.Type) : io.V("MatNo", v.MatNo)
        io.V("NumberParameters", v.NumberParameters) : io.V("Parameters", v.Parameters, AddressOf IOSectionParameter)
        io.V("NumberLayers", v.NumberLayers) : io.V("LayerMaterialID", v.LayerMaterialID) : io.V("LayerThickness", v.LayerThickness)
    End Sub

    Private Sub IOLine(ByVal io As cEXRIO, ByRef v As rvtLines)
        io.V("ID", v.ID) : io.V("Name", v.Name) : io.V("ETABSUniqueName", v.ETABSUniqueName) : IOGuids(io, v.GUIDS)
        Dim t As Integer = v.LineType
        io.V("LineType", t)
        v.LineType = CType(t, ColumnLineType)
        io.V("x1", v.x1) : io.V("y1", v.y1) : io.V("z1", v.z1) : io.V("x2", v.x2) : io.V("y2", v.y2) : io.V("z2", v.z2)
        io.V("OrientationAngle", v.OrientationAngle) : io.V("ArcNo", v.ArcNo) : io.V("MatNo", v.MatNo)
        IOSection(io, v.Section)
        io.V("NumberAutoSections", v.NumberAutoSections) : io.V("AutoSectionNames", v.AutoSectionNames)
        io.V("AutoSections", v.AutoSections, AddressOf IOSection)
        io.V("IR", v.IR) : io.V("StartReleases", v.StartReleases) : io.V("EndReleases", v.EndReleases)
        IOLink(io, v.RigidLinkI) : IOLink(io, v.RigidLinkJ)
        io.V("CamberSize", v.CamberSize) : io.V("NumberOfstuds", v.NumberOfstuds)
        io.V("MaximumShearI", v.MaximumShearI) : io.V("MaximumShearJ", v.MaximumShearJ)
    End Sub

    Private Sub IOPlaneArea(ByVal io As cEXRIO, ByRef v As rvtPlaneArea)
        io.V("NumberPoints", v.NumberPoints) : io.V("Ptx", v.Ptx) : io.V("Pty", v.Pty) : io.V("Ptz", v.Ptz) : io.V("arcNo", v.arcNo)
    End Sub

    Private Sub IOWall(ByVal io As cEXRIO, ByRef v As rvtWalls)
        io.V("ID", v.ID) : io.V("Name", v.Name) : IOGuids(io, v.GUIDS) : IOSection(io, v.Section)
        io.V("Thickness", v.Thickness) : io.V("MatNo", v.MatNo)
        io.V("NumberPoints", v.NumberPoints) : io.V("X", v.X) : io.V("y", v.y) : io.V("z", v.z)
        io.V("NumberAreas", v.NumberAreas) : io.V("Areas", v.Areas, AddressOf IOPlaneArea)
        io.V("isFooting", v.isFooting) : io.V("isOpeningProp", v.isOpeningProp) : io.V("isRectangularWall", v.isRectangularWall)
        io.V("isArcWall", v.isArcWall) : io.V("isVerticalWall", v.isVerticalWall) : io.V("lowestArcNo", v.lowestArcNo)
        io.V("rectangularWallStartPoint", v.rectangularWallStartPoint) : io.V("rectangularWallEndPoint", v.rectangularWallEndPoint)
    End Sub

    Private Sub IOFloor(ByVal io As cEXRIO, ByRef v As rvtFloors)
        io.V("ID", v.ID) : io.V("Name", v.Name) : IOGuids(io, v.GUIDS) : IOSection(io, v.Section)
        io.V("Thickness", v.Thickness) : io.V("TotalThickness", v.TotalThickness) : io.V("MatNo", v.MatNo)
        io.V("isDeck", v.isDeck) : io.V("IsOpening", v.IsOpening) : io.V("IsSloped", v.IsSloped)
        io.V("Length", v.Length) : io.V("Width", v.Width) : io.V("Depth", v.Depth)
        io.V("NumberPoints", v.NumberPoints) : io.V("X", v.X) : io.V("Y", v.Y) : io.V("Z", v.Z)
        io.V("NumberAreas", v.NumberAreas) : io.V("Areas", v.Areas, AddressOf IOPlaneArea)
    End Sub

    Private Sub IOArc(ByVal io As cEXRIO, ByRef v As rvtArcs)
        io.V("ID", v.ID) : io.V("Name", v.Name) : io.V("radius", v.radius)
        io.V("centerX", v.centerX) : io.V("centerY", v.centerY) : io.V("centerZ", v.centerZ)
        io.V("startPtX", v.startPtX) : io.V("startPtY", v.startPtY) : io.V("startPtZ", v.startPtZ)
        io.V("endPtX", v.endPtX) : io.V("endPtY", v.endPtY) : io.V("endPtZ", v.endPtZ)
        io.V("normalX", v.normalX) : io.V("normalY", v.normalY) : io.V("normalZ", v.normalZ)
        io.V("ClockWise", v.ClockWise) : io.V("WallIDNo", v.WallIDNo)
    End Sub

    Private Sub IOGrid(ByVal io As cEXRIO, ByRef v As rvtGrids)
        io.V("ID", v.ID) : io.V("Name", v.Name) : IOGuids(io, v.GUIDS) : io.V("IsCurved", v.IsCurved) : io.V("arcNo", v.arcNo)
        io.V("StartPointX", v.StartPointX) : io.V("StartPointY", v.StartPointY) : io.V("StartPointZ", v.StartPointZ)
        io.V("EndPointX", v.EndPointX) : io.V("EndPointY", v.EndPointY) : io.V("EndPointZ", v.EndPointZ)
    End Sub

    Private Sub IOMaterial(ByVal io As cEXRIO, ByRef v As rvtMaterials)
        io.V("ID", v.ID) : IOGuids(io, v.GUIDS) : io.V("MaterialName", v.MaterialName)
        io.V("MaterialType", v.MaterialType) : io.V("Behaviour", v.Behaviour)
        io.V("YoungsModulus", v.YoungsModulus) : io.V("PoissonModulus", v.PoissonModulus)
        io.V("ShearModulus", v.ShearModulus) : io.V("ThermalExpCoeff", v.ThermalExpCoeff)
        io.V("UnitWeight", v.UnitWeight) : io.V("DampingRatio", v.DampingRatio)
        io.V("BendingReinforcement", v.BendingReinforcement) : io.V("ShearReinforcement", v.ShearReinforcement)
        io.V("ConcreteCompression", v.ConcreteCompression) : io.V("ConcreteLightWeight", v.ConcreteLightWeight)
        io.V("ConcreteShearStrengthReduction", v.ConcreteShearStrengthReduction)
        io.V("SteelMinimumYieldStress", v.SteelMinimumYieldStress) : io.V("SteelMinimumTensileStrength", v.SteelMinimumTensileStrength)
        io.V("SteelReductionFactor", v.SteelReductionFactor) : io.V("ResistanceCalcStrength", v.ResistanceCalcStrength)
    End Sub

    Private Sub IOLoadCase(ByVal io As cEXRIO, ByRef v As rvtLoadCases)
        io.V("ID", v.ID) : io.V("Name", v.Name) : IOGuids(io, v.GUIDS) : io.V("Category", v.Category)
    End Sub

    Private Sub IOLoadCombo(ByVal io As cEXRIO, ByRef v As rvtLoadCombos)
        io.V("ID", v.ID) : io.V("Name", v.Name) : IOGuids(io, v.GUIDS) : io.V("NumberLoadCases", v.NumberLoadCases)
        io.V("LoadCases", v.LoadCases) : io.V("Factors", v.Factors) : io.V("state", v.state)
    End Sub

    Private Sub IOPointLoad(ByVal io As cEXRIO, ByRef v As rvtPointLoads)
        io.V("ID", v.ID) : IOGuids(io, v.GUIDS) : io.V("LoadCaseName", v.LoadCaseName)
        io.V("X", v.X) : io.V("Y", v.Y) : io.V("Z", v.Z)
        io.V("Fx", v.Fx) : io.V("Fy", v.Fy) : io.V("Fz", v.Fz) : io.V("Mx", v.Mx) : io.V("myy", v.myy) : io.V("Mz", v.Mz)
    End Sub

    Private Sub IOLineLoad(ByVal io As cEXRIO, ByRef v As rvtLineLoads)
        io.V("ID", v.ID) : IOGuids(io, v.GUIDS) : io.V("LoadCaseName", v.LoadCaseName)
        io.V("xi", v.xi) : io.V("yi", v.yi) : io.V("zi", v.zi) : io.V("xj", v.xj) : io.V("yj", v.yj) : io.V("zj", v.zj)
        io.V("Fxi", v.Fxi) : io.V("Fyi", v.Fyi) : io.V("Fzi", v.Fzi) : io.V("Mxi", v.Mxi) : io.V("Myi", v.Myi) : io.V("Mzi", v.Mzi)
        io.V("Fxj", v.Fxj) : io.V("Fyj", v.Fyj) : io.V("Fzj", v.Fzj) : io.V("Mxj", v.Mxj) : io.V("Myj", v.Myj) : io.V("Mzj", v.Mzj)
    End Sub

    Private Sub IOAreaLoad(ByVal io As cEXRIO, ByRef v As rvtAreaLoads)
        io.V("ID", v.ID) : IOGuids(io, v.GUIDS) : io.V("LoadCaseName", v.LoadCaseName) : io.V("area", v.area)
        io.V("NumberCurvePoints", v.NumberCurvePoints)
        io.V("CurvePointX", v.CurvePointX) : io.V("CurvePointY", v.CurvePointY) : io.V("CurvePointz", v.CurvePointz)
        io.V("forceX", v.forceX) : io.V("forceY", v.forceY) : io.V("forceZ", v.forceZ)
        io.V("NumberRefPoints", v.NumberRefPoints)
        io.V("RefPointX", v.RefPointX) : io.V("RefPointY", v.RefPointY) : io.V("RefPointZ", v.RefPointZ)
        io.V("Force1x", v.Force1x) : io.V("Force1y", v.Force1y) : io.V("Force1z", v.Force1z)
        io.V("Force2x", v.Force2x) : io.V("Force2y", v.Force2y) : io.V("Force2z", v.Force2z)
        io.V("Force3x", v.Force3x) : io.V("Force3y", v.Force3y) : io.V("Force3z", v.Force3z)
        io.V("LoadX", v.LoadX) : io.V("LoadY", v.LoadY) : io.V("LoadZ", v.LoadZ)
    End Sub

    Private Sub IOHook(ByVal io As cEXRIO, ByRef v As rvtRebarHook)
        io.V("HookTypeFamilyName", v.HookTypeFamilyName)
        Dim o As Integer = v.HookOrientation
        io.V("HookOrientation", o)
        v.HookOrientation = CType(o, eReinforcementRebarHookOrientation)
    End Sub

    Private Sub IOLongitudinalLayer(ByVal io As cEXRIO, ByRef v As rvtFrameRebarInfoLongitudinalLayer)
        io.V("BarTypeFamilyName", v.BarTypeFamilyName) : io.V("CoverFromTop", v.CoverFromTop)
        io.V("StartOffset", v.StartOffsetDistance_FromStartFace) : io.V("EndOffset", v.EndOffsetDistance_FromStartFace)
        io.V("NumberOfBars", v.NumberOfBars) : io.V("Spacing", v.Spacing) : io.V("NormalCoords", v.NormalCoords)
        io.V("UseCurves", v.UseCurves) : io.V("NumberOfCurvePts", v.NumberOfCurvePts) : io.V("CurveCoords", v.CurveCoords)
        io.V("IsClosed", v.IsClosed) : IOHook(io, v.StartHook) : IOHook(io, v.EndHook)
    End Sub

    Private Sub IOTransverseLayer(ByVal io As cEXRIO, ByRef v As rvtFrameRebarInfoTransverseLayer)
        io.V("BarTypeFamilyName", v.BarTypeFamilyName) : io.V("Cover", v.Cover)
        io.V("StartOffset", v.StartOffsetDistance_FromStartFace) : io.V("EndOffset", v.EndOffsetDistance_FromStartFace)
        io.V("NumberOfBars", v.NumberOfBars) : io.V("Spacing", v.Spacing)
        io.V("UseCurves", v.UseCurves) : io.V("NumberOfCurvePts", v.NumberOfCurvePts) : io.V("CurveCoords", v.CurveCoords)
        io.V("IsClosed", v.IsClosed) : IOHook(io, v.StartHook) : IOHook(io, v.EndHook)
    End Sub

    Private Sub IOLongitudinalRegion(ByVal io As cEXRIO, ByRef v As rvtFrameRebarLongitudinalRegion)
        io.V("NumberOfLayers", v.NumberOfLayers) : io.V("Layers", v.LongitudinalRebarLayers, AddressOf IOLongitudinalLayer)
    End Sub

    Private Sub IOTransverseRegion(ByVal io As cEXRIO, ByRef v As rvtFrameRebarTransverseRegion)
        io.V("NumberOfLayers", v.NumberOfLayers) : io.V("Layers", v.TransverseRebarLayers, AddressOf IOTransverseLayer)
    End Sub

    Private Sub IOFrameRebar(ByVal io As cEXRIO, ByRef v As rvtFrameRebarInfo)
        IOGuids(io, v.GUIDS)
        io.V("NumberOfLongitudinalRebarRegions", v.NumberOfLongitudinalRebarRegions)
        io.V("LongitudinalRebars", v.LongitudinalRebars, AddressOf IOLongitudinalRegion)
        io.V("NumberOfTransverseRebarRegions", v.NumberOfTransverseRebarRegions)
        io.V("TransverseRebars", v.TransverseRebars, AddressOf IOTransverseRegion)
    End Sub

    Private Sub IOFloorRebarLayer(ByVal io As cEXRIO, ByRef v As rvtFloorRebarLayer)
        io.V("BarTypeFamilyName", v.BarTypeFamilyName) : io.V("IsExist", v.IsExist) : io.V("Spacing", v.Spacing)
        io.V("NumberOfBars", v.NumberOfBars) : io.V("Cover", v.Cover)
    End Sub

    Private Sub IOFloorRebar(ByVal io As cEXRIO, ByRef v As rvtFloorRebarInfo)
        IOGuids(io, v.GUIDS)
        IOFloorRebarLayer(io, v.TopLayerDir1) : IOFloorRebarLayer(io, v.TopLayerDir2)
        IOFloorRebarLayer(io, v.BotLayerDir1) : IOFloorRebarLayer(io, v.BotLayerDir2)
    End Sub

    Private Sub IOWallRebar(ByVal io As cEXRIO, ByRef v As rvtWallRebarInfo)
        IOGuids(io, v.GUIDS)
    End Sub

#End Region

End Module
