Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

''' <summary>
''' State shared by the EXR imports (update and new project) and the small lookups they share.
''' </summary>
Partial Module modImportNew

    ''' <summary>
    ''' The program that wrote the EXR model; it chooses which GUID and name parameters are used.
    ''' </summary>
    Friend Enum eOriginatingProgram
        eUnknown = 0
        eFromETABS = 1
        eFromSAP2000 = 2
        eFromSAFE = 3
    End Enum

    ''' <summary>
    ''' A family name and type name pair. Equal when both names match, ignoring case, so it can key
    ''' the project type dictionaries.
    ''' </summary>
    Friend Structure PairStrings
        Implements IEquatable(Of PairStrings)
        Friend fName As String
        Friend tName As String

        Friend Sub New(ByVal familyName As String, ByVal typeName As String)
            fName = familyName
            tName = typeName
        End Sub

        Public Overloads Function Equals(ByVal other As PairStrings) As Boolean Implements IEquatable(Of PairStrings).Equals
            Return String.Equals(fName, other.fName, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(tName, other.tName, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is PairStrings AndAlso Equals(CType(obj, PairStrings))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return StringComparer.OrdinalIgnoreCase.GetHashCode(If(fName, "")) Xor
                   StringComparer.OrdinalIgnoreCase.GetHashCode(If(tName, ""))
        End Function
    End Structure

    Friend OriginatingProgramEnum As eOriginatingProgram = eOriginatingProgram.eUnknown
    Friend StatusForm As ETABsExportNewModelForm

    ' Revit element id -> model indices of a member the model meshed into several pieces.
    Friend MappedColumns As New SortedDictionary(Of Integer, modVer3.strMappingObject)
    Friend MappedBeams As New SortedDictionary(Of Integer, modVer3.strMappingObject)
    Friend MappedBraces As New SortedDictionary(Of Integer, modVer3.strMappingObject)
    Friend MappedFloors As New SortedDictionary(Of Integer, modVer3.strMappingObject)
    Friend MappedWalls As New SortedDictionary(Of Integer, modVer3.strMappingObject)

    ' Library family name -> .rfa path.
    Friend ColumnFamilyFilenames As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend FramingFamilyFilenames As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Friend m_concreteMaterialsByIdMap As New Dictionary(Of Integer, Material)
    Friend m_materialsMap As New Dictionary(Of String, Material)(StringComparer.OrdinalIgnoreCase)
    Friend m_LoadCaseIds As New Dictionary(Of String, ElementId)
    Friend m_LoadCaseCategoryByNames As New Dictionary(Of String, ElementId)
    Friend m_loadNatureIds As New Dictionary(Of String, ElementId)

    ' Filled by RevitDBUtils.GetProjectFloorTypes / GetProjectWallTypes.
    Friend AvailableFloorTypes As SortedDictionary(Of String, FloorType)
    Friend AvailableWallTypes As SortedDictionary(Of String, WallType)
    Friend DefaultSlabFloorType As FloorType
    Friend DefaultDeckFloorType As FloorType
    Friend defaultColumnType As FamilySymbol
    Friend defaultFramingType As FamilySymbol

    Friend ProjectColumnFamilyTypesByFamily As New Dictionary(Of PairStrings, FamilySymbol)
    Friend ProjectFramingFamilyTypesByFamily As New Dictionary(Of PairStrings, FamilySymbol)
    Friend ProjectRebarBarTypes As New Dictionary(Of String, RebarBarType)
    Friend ProjectRebarHookTypes As New Dictionary(Of String, RebarHookType)

    ' Project levels by elevation, and SAP2000 cutoff elevation -> level elevation.
    Friend levelsDictionary As New SortedDictionary(Of Double, Level)
    Friend SAP2000levelCutoffs As New SortedDictionary(Of Double, Double)

    ' Model section name -> chosen project family and type.
    Friend SelectedColumnTypes As New SortedDictionary(Of String, PairStrings)(StringComparer.OrdinalIgnoreCase)
    Friend SelectedBeamTypes As New SortedDictionary(Of String, PairStrings)(StringComparer.OrdinalIgnoreCase)
    Friend SelectedBraceTypes As New SortedDictionary(Of String, PairStrings)(StringComparer.OrdinalIgnoreCase)
    Friend SelectedPrecastSlabBeamTypes As New SortedDictionary(Of String, PairStrings)(StringComparer.OrdinalIgnoreCase)

    ' Model section name -> project type name to use instead.
    Friend ZENLELIXWallSectionXReference As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend ZENLELIXFloorSectionXReference As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The project load case with this exact name, or InvalidElementId. Cases found in the document
    ''' are remembered in m_LoadCaseIds.
    ''' </summary>
    Friend Function FindLoadCaseIdFromName(ByVal name As String) As ElementId
        If String.IsNullOrEmpty(name) Then Return ElementId.InvalidElementId
        If m_LoadCaseIds.ContainsKey(name) Then Return m_LoadCaseIds(name)
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        For Each id As ElementId In RevitDBUtils.GetElementsOfClass(GetType(LoadCase), False)
            Dim lc As LoadCase = TryCast(doc.GetElement(id), LoadCase)
            If lc IsNot Nothing AndAlso lc.Name = name Then
                m_LoadCaseIds(name) = lc.Id
                Return lc.Id
            End If
        Next
        Return ElementId.InvalidElementId
    End Function

    ''' <summary>
    ''' The structural class of the material's structural asset, else of its class parameter;
    ''' Undefined for Nothing or when neither is set.
    ''' </summary>
    Friend Function GetMaterialType(ByVal mat As Material) As StructuralAssetClass
        If mat Is Nothing Then Return StructuralAssetClass.Undefined
        Dim psE As PropertySetElement = RetrieveMaterialPropertySetElement(mat)
        Dim sa As StructuralAsset = If(psE IsNot Nothing, psE.GetStructuralAsset(), Nothing)
        If sa IsNot Nothing Then Return sa.StructuralAssetClass
        Dim param As Parameter = mat.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_CLASS)
        If param IsNot Nothing AndAlso param.HasValue Then Return CType(param.AsInteger(), StructuralAssetClass)
        Return StructuralAssetClass.Undefined
    End Function

End Module
