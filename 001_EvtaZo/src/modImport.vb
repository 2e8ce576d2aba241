' Holds shared unit-conversion constants, import option flags and shape-name strings for bringing
' an analytical model back into Revit, and builds tables that link each Revit element id to the
' list of meshed pieces it was split into. The three mapping routines each replace one dictionary
' in modImportNew, walk the Revit elements of one class (subject to the selection-only flag), and
' ask the passed model for matching pieces by element id, unique id and originating GUID. Only
' elements that map to more than one piece get an entry. The private Find helpers scan the model's
' own one-based arrays by unique id and return one-based index lists.
Option Strict On
Option Explicit On

Imports Autodesk.REX.Framework
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.Reflection
Imports Application = Autodesk.Revit.ApplicationServices.Application
Imports Document = Autodesk.Revit.DB.Document
Imports Level = Autodesk.Revit.DB.Level

Partial Module modImport

#Region "Constants"

    Friend Const RevitRelease As String = "2020.0" ' ***1***

    Friend Const ConstRevitBuild As String = "20190327_2315" ' ***2***

    '    the line above, the part ***1*** must be replaced with the correct info before compiling to the Add-IN folder
    '    we no longer edit readme.rtf and Version.txt, as well as exe build info.

    'Autodesk Revit 20xx Program Version
    Friend Const ProgramVersion As String = "2020.0"

    Friend Const PROGRAMFORRELEASE As Boolean = True    'always false for the demo version, always true for release version

    Friend sForm As FrmStatus

#End Region

#Region "Globals"

    Friend CurrentRevitRelease As String
    Friend CurrentRevitBuild As String
    Friend CurrentRevitLanguage As LanguageType

    Friend Const ToMetricUnitWeight As Double = 0.010764
    Friend Const GravityAcceleration As Double = 32.174
    ''' <summary>
    ''' A kip is 1000 pounds-force, so this is 4448.222 newtons per kip.
    ''' </summary>
    Friend Const OneKipInNewton As Double = 4448.222
    Friend Const OneMeterInFeet As Double = 3.280839895013123
    ''' <summary>
    ''' Equals OneKipInNewton times OneMeterInFeet: 4448.222 × 3.2808399 ≈ 14593.904.
    ''' </summary>
    Friend Const OneKipInKgFt As Double = 14593.904199475062

    Friend Const ToMetricStress As Double = 0.334554
    Friend Const ToImperialUnitWeight As Double = 6.365827
    Friend Const OneSlugInKilograms As Double = 14.59390  ' Exact= 14.5939029999999

    ' Note: For the area load type
    Friend Const Tolerance As Double = 0.01                     'Required tolerance
    Friend Const RelMatPropTolerance As Double = 0.01           'Required relative tolerance for matching material properties
    Friend Const AbsMatPropTolerance As Double = 210152.2204724409 'Required absolute tolerance for matching material properties

    Friend ColumnDeleteAndCreatedETABMeshedOnes As Boolean      'true if we delete columns and create ETAB Mesh
    Friend BeamBraceDeleteAndCreatedETABMeshedOnes As Boolean   'true if we delete beams&braces and create ETAB Mesh
    Friend FloorDeleteAndCreatedETABMeshedOnes As Boolean       'true if we delete floors and create ETAB Mesh
    Friend WallDeleteAndCreatedETABMeshedOnes As Boolean        'true if we delete walls   and create ETAB Mesh

    Friend ImportWalls As Boolean
    Friend ImportGrids As Boolean
    Friend ImportFrames As Boolean
    Friend ImportFloors As Boolean
    Friend ImportOpenings As Boolean
    Friend ImportLoadCombos As Boolean
    Friend ImportPointLoads As Boolean
    Friend ImportLineLoads As Boolean
    Friend ImportAreaLoads As Boolean
    Friend ImportGeometry As Boolean
    Friend ImportDesigns As Boolean

    ''' <summary>
    ''' GetRevitAndETABSLineMappingList checks this value: 3 or 4 classifies lines from their
    ''' end-point geometry, and any other value uses the Revit structural type.
    ''' </summary>
    Friend EXRFileVersionNumber As Integer = 3
    Friend oForm As New frmOptions

    Private StructuralColumnWarning As Boolean = False
    Private StructuralBeamWarning As Boolean = False
    Private StructuralBraceWarning As Boolean = False

    Friend NoEOpenings As Integer
    Private tmpNumberRevitOpenings As Integer

#End Region

#Region "For Automatic Column top joint offset from Revit"

    ''' <summary>
    ''' These are Friend fields, not constants, so other code in the project can reassign them.
    ''' </summary>
    Friend strCONCRETE_RECTANGULAR_COLUMN As String = "CONCRETE-RECTANGULAR-COLUMN"
    Friend strCONCRETE_ROUND_COLUMN As String = "CONCRETE-ROUND-COLUMN"
    Friend strCONCRETE_SQUARE_COLUMN As String = "CONCRETE-SQUARE-COLUMN"
    Friend strPRECAST_RECTANGULAR_COLUMN As String = "PRECAST-RECTANGULAR COLUMN"

    Friend strPRECAST_DOUBLE_TEE As String = "PRECAST-DOUBLE TEE"
    Friend strPRECAST_INVERTED_TEE As String = "PRECAST-INVERTED TEE"
    Friend strPRECAST_L_SHAPED_BEAM As String = "PRECAST-L SHAPED BEAM"
    Friend strPRECAST_RECTANGULAR_BEAM As String = "PRECAST-RECTANGULAR BEAM"
    Friend strCONCRETE_RECTANGULAR_BEAM As String = "CONCRETE-RECTANGULAR BEAM"
    Friend strPRECAST_SINGLE_TEE As String = "PRECAST-SINGLE TEE"

    Friend strPlate As String = "PLATE"
    Friend strRoundBar As String = "ROUND BAR"
    Friend strDEPTH As String = "DEPTH"
    Friend strWIDTH As String = "WIDTH"
    Friend strSTEM_WIDTH As String = "STEM WIDTH"
    Friend strSLAB_DEPTH As String = "SLAB DEPTH"       'IN CAPS
    Friend strTEE_WIDTH As String = "TEE WIDTH"
    Friend strSeat As String = "SEAT"
    Friend strLENGTH As String = "LENGTH"
    Friend strTHICKNESS As String = "THICKNESS"
    Friend strAngle As String = "ANGLE"

#End Region

#Region "Line Objects Mapping"

    Friend Sub GetRevitAndETABSLineMappingList(ByVal AutoDeskModel As modVer3.S_AutoDeskModel)

        ' New dictionaries are made on every call, so entries from an earlier import never carry
        ' over.
        modImportNew.MappedColumns = New SortedDictionary(Of Integer, modVer3.strMappingObject)
        modImportNew.MappedBeams = New SortedDictionary(Of Integer, modVer3.strMappingObject)
        modImportNew.MappedBraces = New SortedDictionary(Of Integer, modVer3.strMappingObject)

        Dim RevitModel As Document = pApplication.ActiveUIDocument.Document
        ' Collects ids of family instances only, passing the selection-only flag so the mapping
        ' can be limited to the current selection.
        Dim RevitFamilyInstances = RevitDBUtils.GetElementsOfClass(GetType(FamilyInstance), DoRevitSelectedItemsOnly)

        ' Any exception stops the whole loop and only shows a message, so the three dictionaries
        ' may be left partly filled.
        Try

            For Each elementId As ElementId In RevitFamilyInstances

                Dim Instance As FamilyInstance = TryCast(RevitModel.GetElement(elementId), Autodesk.Revit.DB.FamilyInstance)
                If Instance Is Nothing Then Continue For

                ' Family instances with no analytical model, such as non-structural families, are
                ' skipped.
                Dim anModel = Instance.GetAnalyticalModel()
                If anModel Is Nothing Then Continue For

                ' Only enabled analytical models made of one curve are mapped; all others get no
                ' entry.
                If anModel.IsEnabled AndAlso anModel.IsSingleCurve Then

                    Dim ElementStructuralType = Instance.StructuralType
                    Dim EtabsLineType As Integer = 0
                    If EXRFileVersionNumber = 3 Or EXRFileVersionNumber = 4 Then
                        ' Tessellating and taking the first and last points gives the curve's end
                        ' points, so an arc is classified by its chord alone.
                        Dim Points As New List(Of XYZ)(anModel.GetCurve.Tessellate)
                        EtabsLineType = FindLineTypeFromPts(Points.Item(0), Points.Item(Points.Count - 1))
                    Else
                        ' A structural type other than these three leaves the line type at 0,
                        ' which reaches Case Else below and is skipped.
                        Select Case ElementStructuralType
                            Case StructuralType.Beam
                                EtabsLineType = ColumnLineType.Beam
                            Case StructuralType.Column
                                EtabsLineType = ColumnLineType.Column
                            Case StructuralType.Brace
                                EtabsLineType = ColumnLineType.Brace
                        End Select
                    End If

                    Dim revitGUID As String = modExport.RetrieveOriginatingGUID(Instance)
                    Dim revitID As Integer = Instance.Id.IntegerValue
                    Dim revitUniqueID As String = Instance.UniqueId

                    ' The model matches on any of the three identifiers, so elements copied or
                    ' re-created in Revit can still be found by their originating GUID.
                    Dim etabsMeshedLines As List(Of Integer) = AutoDeskModel.FindMeshedLines(revitID, revitUniqueID, revitGUID, EtabsLineType)

                    ' A result of one piece means the element was not split, so it gets no entry;
                    ' a Nothing result is skipped the same way.
                    If Not etabsMeshedLines Is Nothing AndAlso etabsMeshedLines.Count > 1 Then
                        Select Case EtabsLineType
                            Case ColumnLineType.Column
                                ' Indexer assignment overwrites an existing key instead of
                                ' throwing, so a repeated id keeps the last list.
                                modImportNew.MappedColumns(revitID) = New modVer3.strMappingObject(etabsMeshedLines)
                            Case ColumnLineType.Beam
                                modImportNew.MappedBeams(revitID) = New modVer3.strMappingObject(etabsMeshedLines)
                            Case ColumnLineType.Brace
                                modImportNew.MappedBraces(revitID) = New modVer3.strMappingObject(etabsMeshedLines)
                            Case Else
                                Continue For
                        End Select
                    End If

                End If
            Next

        Catch ex As Exception

            MsgBox(ex.Message)

        End Try

    End Sub

    ' for creating the mapping lists, cant use the other! Error 124798FF
    Private Function FindLineTypeFromPts(ByVal pt1 As XYZ, ByVal pt2 As XYZ) As Integer

        Dim LineType As Integer = 0
        ' Flatness is tested first, so a line whose ends match in Z is a beam even if X and Y also
        ' match. Example: (0,0,10) to (20,0,10.005) differs by 0.005 in Z and becomes a beam.
        If Math.Abs(pt1.Z - pt2.Z) < 0.01 Then
            LineType = ColumnLineType.Beam
            Return LineType
        ElseIf Math.Abs(pt1.X - pt2.X) < 0.01 And Math.Abs(pt1.Y - pt2.Y) < 0.01 Then
            LineType = ColumnLineType.Column
            Return LineType
        Else
            LineType = ColumnLineType.Brace
            Return LineType
        End If

    End Function

#End Region

#Region "Floor Objects Mapping"

    ''' <summary>
    ''' Follows the same steps as the line mapping but has no Try block, so an exception reaches the
    ''' caller and leaves MappedFloors partly filled.
    ''' </summary>
    Friend Sub GetRevitAndETABSFloorMappingList(ByVal AutoDeskModel As modVer3.S_AutoDeskModel)

        modImportNew.MappedFloors = New SortedDictionary(Of Integer, modVer3.strMappingObject)

        ' Floors are not checked for an analytical model; each floor found is sent to the model
        ' lookup.
        Dim RevitFloors = RevitDBUtils.GetElementsOfClass(GetType(Autodesk.Revit.DB.Floor), DoRevitSelectedItemsOnly)
        Dim RevitModel As Document = pApplication.ActiveUIDocument.Document

        For Each elementId In RevitFloors

            Dim Instance As Floor = TryCast(RevitModel.GetElement(elementId), Floor)
            If Instance Is Nothing Then Continue For

            Dim revitGUID As String = modExport.RetrieveOriginatingGUID(Instance)
            Dim revitID As Integer = Instance.Id.IntegerValue
            Dim etabsFloors As List(Of Integer) = AutoDeskModel.FindMeshedFloors(revitID, Instance.UniqueId, revitGUID)

            ' As for lines, only floors split into more than one piece are recorded.
            If Not etabsFloors Is Nothing AndAlso etabsFloors.Count > 1 Then
                modImportNew.MappedFloors(revitID) = New modVer3.strMappingObject(etabsFloors)
            End If

        Next elementId

    End Sub

#End Region

#Region "Wall Objects Mapping"

    ''' <summary>
    ''' Same pattern as the floor mapping, run over wall elements and filling MappedWalls.
    ''' </summary>
    Friend Sub GetRevitAndETABSWallMappingList(ByVal AutoDeskModel As modVer3.S_AutoDeskModel)

        modImportNew.MappedWalls = New SortedDictionary(Of Integer, modVer3.strMappingObject)

        Dim RevitWalls = RevitDBUtils.GetElementsOfClass(GetType(Autodesk.Revit.DB.Wall), DoRevitSelectedItemsOnly)
        Dim RevitModel As Document = pApplication.ActiveUIDocument.Document

        For Each elementId In RevitWalls

            Dim Instance As Wall = TryCast(RevitModel.GetElement(elementId), Wall)
            If Instance Is Nothing Then Continue For

            Dim revitGUID As String = modExport.RetrieveOriginatingGUID(Instance)
            Dim revitID As Integer = Instance.Id.IntegerValue
            Dim etabsWalls As List(Of Integer) = AutoDeskModel.FindMeshedWalls(revitID, Instance.UniqueId, revitGUID)

            ' Walls that map to one piece or to Nothing are left out of MappedWalls.
            If Not etabsWalls Is Nothing AndAlso etabsWalls.Count > 1 Then
                modImportNew.MappedWalls(revitID) = New modVer3.strMappingObject(etabsWalls)
            End If

        Next elementId

    End Sub

#End Region

#Region "Meshed Objects Lookup"

    ''' <summary>
    ''' Returns the one-based indexes of the model's lines whose stored RevitGUID equals the given
    ''' unique id. Slot 0 is never filled, so the match count is the array's upper bound.
    ''' </summary>
    Private Function FindMeshedLines(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal InLineRevitUniqueID As String) As Integer()

        Dim MeshedLines() As Integer
        Dim NumMeshed As Integer = 0

        ' A unique id listed as deleted returns a one-slot array, which means zero matches to the
        ' caller.
        If AutodeskModel.deletedLinesUniqueIds.Contains(InLineRevitUniqueID) Then
            MeshedLines = New Integer(0) {}
            FindMeshedLines = MeshedLines
        Else
            ' Starts with room for 100 matches in slots 1 to 100 and avoids a reallocation on
            ' every hit.
            MeshedLines = New Integer(100) {}
            For i As Integer = 1 To AutodeskModel.NumberRevitLines
                If AutodeskModel.RevitLines(i).GUIDS.RevitGUID = InLineRevitUniqueID Then
                    NumMeshed += 1
                    ' Grows by 100 just before the last slot would be used. Example: on the 100th
                    ' match UBound is 100, so the array becomes 0 to 200 before index 100 is
                    ' written.
                    If UBound(MeshedLines, 1) <= NumMeshed Then
                        ReDim Preserve MeshedLines(NumMeshed + 100)
                    End If
                    MeshedLines(NumMeshed) = i
                End If
            Next
            ' Trims to exactly NumMeshed, so three matches give an array of upper bound 3, with
            ' the indexes in slots 1 to 3.
            ReDim Preserve MeshedLines(NumMeshed)
            FindMeshedLines = MeshedLines
        End If

    End Function

    ''' <summary>
    ''' Same search as FindMeshedLines, run over the model's floor array and its list of deleted
    ''' floor ids.
    ''' </summary>
    Private Function FindMeshedFloors(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal InFloorRevitUniqueID As String) As Integer()

        Dim MeshedFloors() As Integer
        Dim NumMeshed As Integer = 0

        If AutodeskModel.deletedFloorsUniqueIds.Contains(InFloorRevitUniqueID) Then
            MeshedFloors = New Integer(0) {}
            FindMeshedFloors = MeshedFloors
        Else
            MeshedFloors = New Integer(100) {}
            For i As Integer = 1 To AutodeskModel.NumberRevitFloors
                If AutodeskModel.RevitFloors(i).GUIDS.RevitGUID = InFloorRevitUniqueID Then
                    NumMeshed += 1
                    ' Same growth rule as for lines: the array grows by 100 once a match reaches
                    ' the current upper bound.
                    If UBound(MeshedFloors, 1) <= NumMeshed Then
                        ReDim Preserve MeshedFloors(NumMeshed + 100)
                    End If
                    MeshedFloors(NumMeshed) = i
                End If
            Next
            ReDim Preserve MeshedFloors(NumMeshed)
            FindMeshedFloors = MeshedFloors
        End If

    End Function

    ''' <summary>
    ''' Same search as FindMeshedLines, run over the model's wall array and its list of deleted wall
    ''' ids.
    ''' </summary>
    Private Function FindMeshedWalls(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal InWallRevitUniqueID As String) As Integer()

        Dim MeshedWalls() As Integer
        Dim NumMeshed As Integer = 0

        If AutodeskModel.deletedWallsUniqueIds.Contains(InWallRevitUniqueID) Then
            MeshedWalls = New Integer(0) {}
            FindMeshedWalls = MeshedWalls
        Else
            MeshedWalls = New Integer(100) {}
            For i As Integer = 1 To AutodeskModel.NumberRevitWalls
                If AutodeskModel.RevitWalls(i).GUIDS.RevitGUID = InWallRevitUniqueID Then
                    NumMeshed += 1
                    If UBound(MeshedWalls, 1) <= NumMeshed Then
                        ReDim Preserve MeshedWalls(NumMeshed + 100)
                    End If
                    MeshedWalls(NumMeshed) = i
                End If
            Next
            ' After the trim, the upper bound is the number of matching walls, and slot 0 stays
            ' unused.
            ReDim Preserve MeshedWalls(NumMeshed)
            FindMeshedWalls = MeshedWalls
        End If

    End Function

#End Region

End Module
