' Resolves Revit materials and arcs into numbered entries in the module's shared material and arc
' arrays, which are used from index 1 and counted by NumberRevitProjectMaterials and
' NumberRevitProjectArcs. Material export finds a material id through a fixed chain of fallbacks.
' It then reuses the entry that GetMaterialNumber finds, or grows the array with
' MemoryPreserveMaterial and fills a new slot through ExportOneMaterialFromRevitMaterial. Arc
' export reads an Arc's geometry, may match it against stored arcs, and otherwise appends through
' AddOneRevitArc. Callers get the entry number back, and 0 means nothing was exported.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices
Imports System.Math
Imports EvtaZo.modVer3

Partial Module modExport

    'for the passed FamilyInstance and analytical model, the routine builds a material and returns a material number
    Private Function ExportOneMaterialFromFamilyInstanceAndModel(famInstance As Autodesk.Revit.DB.FamilyInstance,
                                      model As AnalyticalModel, ByRef materialType As Autodesk.Revit.DB.StructuralAssetClass) As Integer
        ' An Integer set to Nothing is 0, and Return Nothing in this Integer function also yields
        ' 0, so 0 tells the caller that no material was exported.
        Dim materialNo As Integer = Nothing

        Try
            Dim materialId As ElementId
            materialId = GetFamilyInstanceAndModelMaterialParameter(famInstance, model)
            ' No usable material was found anywhere in the fallback chain, so the function returns
            ' 0.
            If materialId = ElementId.InvalidElementId Then
                Return Nothing
            End If

            materialNo = GetMaterialNumber(materialId.IntegerValue)
            ' A result of -1 means this Revit id has no entry yet. The array is grown before the
            ' count is raised, so the new index already exists when it is filled.
            If materialNo = -1 Then
                MemoryPreserveMaterial(1)
                NumberRevitProjectMaterials = NumberRevitProjectMaterials + 1
                materialNo = NumberRevitProjectMaterials
                ' materialType is passed ByRef, so the caller receives whatever class the called
                ' routine writes into it.
                ExportOneMaterialFromRevitMaterial(materialId, RevitProjectMaterials(NumberRevitProjectMaterials), materialType)
            Else
                ' For a stored material, the class is rebuilt from the stored code: 1 gives
                ' Concrete and 2 gives Metal. Any other code leaves the caller's materialType as
                ' it was.
                Select Case RevitProjectMaterials(materialNo).MaterialType
                    Case 1
                        materialType = StructuralAssetClass.Concrete
                    Case 2
                        materialType = StructuralAssetClass.Metal
                End Select
            End If
        Catch ex As Exception
            ' The error is logged against the family instance id, and the function returns 0.
            AddWarning(ex.Message, famInstance.Id.IntegerValue, " retrieve material properties")
            Return Nothing
        End Try
        Return materialNo
    End Function
    ''' <summary>
    ''' Returns the first valid material id in this order: the analytical model material, the
    ''' structural material parameter, the instance parameters in collection order, the category
    ''' material, and then the symbol's material ids. If none is valid, it returns InvalidElementId.
    ''' </summary>
    Private Function GetFamilyInstanceAndModelMaterialParameter(famInstance As Autodesk.Revit.DB.FamilyInstance,
                                      model As AnalyticalModel) As ElementId

        ' The ?. operator means a Nothing model skips straight to the instance's own structural
        ' material parameter.
        Dim pPara As Parameter = model?.get_Parameter(BuiltInParameter.ANALYTICAL_MATERIAL_PARAM)
        If pPara IsNot Nothing Then
            If CheckValidMaterialElementId(pPara.AsElementId) Then
                Return pPara.AsElementId
            End If
        End If

        pPara = famInstance.get_Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM)
        If pPara IsNot Nothing Then
            If CheckValidMaterialElementId(pPara.AsElementId) Then
                Return pPara.AsElementId
            End If
        End If

        Dim materialId As ElementId = ElementId.InvalidElementId
        For Each pPara In famInstance.Parameters
            If pPara IsNot Nothing Then
                With pPara
                    Dim paraName As String = .Definition.Name
                    With .Definition
                        ' Only parameters stored as ElementId can reference a material. Among
                        ' these, a Material-typed parameter in the materials group is accepted, as
                        ' is one named "Column Material" or "Beam Material". The first match wins,
                        ' so parameter order settles which one is used.
                        If pPara.StorageType = StorageType.ElementId Then
                            If .ParameterGroup = BuiltInParameterGroup.PG_MATERIALS Then
                                If .ParameterType = ParameterType.Material Then
                                    If CheckValidMaterialElementId(pPara.AsElementId) Then
                                        Return pPara.AsElementId
                                    End If
                                End If
                            End If
                            If paraName = "Column Material" Or paraName = "Beam Material" Then
                                If .ParameterType = ParameterType.Material Then
                                    If CheckValidMaterialElementId(pPara.AsElementId) Then
                                        Return pPara.AsElementId
                                    End If
                                End If
                            End If
                        End If
                    End With
                End With
            End If
        Next

        ' The category material is tried only when no instance parameter gave a valid id.
        If famInstance.Category.Material IsNot Nothing Then
            If CheckValidMaterialElementId(famInstance.Category.Material.Id) Then
                Return famInstance.Category.Material.Id
            End If
        End If

        If famInstance.Symbol Is Nothing Then Return ElementId.InvalidElementId
        ' Passing False leaves paint materials out. The loop then returns the first id that passes
        ' validation.
        Dim materialIDs As ICollection(Of ElementId) = famInstance.Symbol.GetMaterialIds(False)
        If materialIDs Is Nothing Then Return ElementId.InvalidElementId
        For Each pID As ElementId In materialIDs
            If CheckValidMaterialElementId(pID) Then
                Return pID
            End If
        Next
        Return ElementId.InvalidElementId
    End Function
    ''' <summary>
    ''' An id is valid only if it is not InvalidElementId, it resolves to an element in the active
    ''' document, and the material's name is not "Default". The name test ignores case, so "DEFAULT"
    ''' is rejected as well.
    ''' </summary>
    Private Function CheckValidMaterialElementId(materialId As ElementId) As Boolean
        If materialId = ElementId.InvalidElementId Then
            Return False
        End If
        Dim materialElement As Material = CType(pApplication.ActiveUIDocument.Document.GetElement(materialId), Material)
        If materialElement Is Nothing Then
            Return False
        End If
        If String.Compare(materialElement.Name, "Default", True) = 0 Then
            Return False
        End If
        Return True
    End Function
    'for the passed material id, the routine builds a material and returns a material number
    Private Function ExportOneMaterialFromFloor(amaterialId As ElementId) As Integer
        Dim materialNo As Integer

        ' An invalid id returns 0, and so does an id that does not resolve to a Material.
        If amaterialId = ElementId.InvalidElementId Then
            Return Nothing
        End If

        ' An existing entry is reused, so exporting the same floor material twice returns the same
        ' number.
        materialNo = GetMaterialNumber(amaterialId.IntegerValue)
        If materialNo <> -1 Then
            Return materialNo
        End If
        Dim material As Material = TryCast(pApplication.ActiveUIDocument.Document.GetElement(amaterialId), Material)
        If material Is Nothing Then
            Return Nothing
        End If
        Try
            MemoryPreserveMaterial(1)
            NumberRevitProjectMaterials = NumberRevitProjectMaterials + 1
            materialNo = NumberRevitProjectMaterials
            ' Floors start from Generic. Whatever ExportOneMaterialFromRevitMaterial writes back
            ' into this local is not passed on.
            Dim materialType As StructuralAssetClass = StructuralAssetClass.Generic
            ExportOneMaterialFromRevitMaterial(amaterialId, RevitProjectMaterials(NumberRevitProjectMaterials), materialType)
            materialNo = NumberRevitProjectMaterials
        Catch ex As Exception
            AddWarning(ex.Message, material.Id.IntegerValue, " retrieve material properties")
            Return Nothing
        End Try
        Return materialNo
    End Function
    'for each unique material, the routine creates a data structure defining all needed material data
    Private Function GetMaterialNumber(id As Integer) As Integer
        ' A linear search over entries 1 to the count, comparing stored integer Revit ids. It
        ' returns -1 when nothing matches, which includes the case where the count is 0 and the
        ' loop never runs.
        For i As Integer = 1 To NumberRevitProjectMaterials
            If RevitProjectMaterials(i).ID = id Then
                Return i
            End If
        Next i
        Return -1
    End Function

    'the next routine is called to set up or increase the memory used to store ZenleLix material data
    Private Sub MemoryPreserveMaterial(Increment As Integer)
        'preserve the existing array
        If (NumberRevitProjectMaterials + Increment) > MaxRevitMaterials Then
            ' The array grows with 100 spare slots. For example, count 50, max 50 and increment 1
            ' give a new max of 151. ReDim Preserve keeps the existing entries.
            MaxRevitMaterials = NumberRevitProjectMaterials + Increment + 100
            ReDim Preserve RevitProjectMaterials(MaxRevitMaterials)
        End If
    End Sub
    'For a Circle-based Wall the routine adds one arc for the full circle
    'this routine does not add Chords to enclose the arc
    'it takes in all needed geometry data to build the arc
    Private Function ExportOneCircle(arc As Arc) As Integer
        Dim radius As Double
        Dim centerX As Double, centerY As Double, centerZ As Double
        Dim startPtX As Double, startPtY As Double, startPtZ As Double
        Dim endPtX As Double, endPtY As Double, endPtZ As Double
        Dim normalX As Double, normalY As Double, normalZ As Double

        ' Only unbound arcs, which are full circles, are accepted. A Nothing arc or a bound arc
        ' returns 0.
        If arc Is Nothing Then
            Return Nothing
        End If
        If arc.IsBound Then
            Return Nothing
        End If
        With arc
            centerX = .Center.X
            centerY = .Center.Y
            centerZ = .Center.Z

            ' The start point lies on the circle along XDirection. For example, center (0,0,0),
            ' radius 2 and XDirection (1,0,0) give (2,0,0). The end is set equal to the start so
            ' that the circle closes.
            startPtX = .Center.X + .Radius * .XDirection.X
            startPtY = .Center.Y + .Radius * .XDirection.Y
            startPtZ = .Center.Z + .Radius * .XDirection.Z

            endPtX = startPtX
            endPtY = startPtY
            endPtZ = startPtZ

            radius = .Radius

            normalX = .Normal.X
            normalY = .Normal.Y
            normalZ = .Normal.Z
        End With
        ' The wall id is passed as 0. Unlike ExportOneArc, this routine checks for no duplicates,
        ' so each call appends a new arc.
        AddOneRevitArc(radius, centerX, centerY, centerZ, startPtX, startPtY, startPtZ,
                       endPtX, endPtY, endPtZ, 0, normalX, normalY, normalZ)
        ' AddOneRevitArc has just raised the count, so the count is the index of the new arc.
        Return NumberRevitProjectArcs
    End Function

    'the routine takes in all needed geometry data to build a ZenleLix arc
    'it returns:
    '   0       if no arc was built
    '   > 0     the arc number
    Private Function ExportOneArc(arc As Arc) As Integer
        If arc Is Nothing Then
            Return Nothing
        End If

        'load the factored local variables
        With arc
            Dim radius As Double

            Dim centerX As Double = .Center.X
            Dim centerY As Double = .Center.Y
            Dim centerZ As Double = .Center.Z

            ' GetEndPoint(0) and GetEndPoint(1) give the bound arc's start and end points.
            Dim startPtX As Double = .GetEndPoint(0).X
            Dim startPtY As Double = .GetEndPoint(0).Y
            Dim startPtZ As Double = .GetEndPoint(0).Z

            Dim endPtX As Double = .GetEndPoint(1).X
            Dim endPtY As Double = .GetEndPoint(1).Y
            Dim endPtZ As Double = .GetEndPoint(1).Z

            radius = .Radius

            Dim normalX As Double = .Normal.X
            Dim normalY As Double = .Normal.Y
            Dim normalZ As Double = .Normal.Z

            'check for a duplicate arc
            For i As Integer = 1 To NumberRevitProjectArcs
                ' The radius must match exactly. Points are compared through SamePoints, and each
                ' normal component must differ by less than Precision.
                If radius = RevitProjectArcs(i).radius Then
                    If ZenleLixXRevitGeom.SamePoints(RevitProjectArcs(i).centerX, RevitProjectArcs(i).centerY, RevitProjectArcs(i).centerZ,
                                  centerX, centerY, centerZ) Then
                        If ZenleLixXRevitGeom.SamePoints(RevitProjectArcs(i).startPtX, RevitProjectArcs(i).startPtY, RevitProjectArcs(i).startPtZ,
                                      startPtX, startPtY, startPtZ) Then
                            If ZenleLixXRevitGeom.SamePoints(RevitProjectArcs(i).endPtX, RevitProjectArcs(i).endPtY, RevitProjectArcs(i).endPtZ,
                                          endPtX, endPtY, endPtZ) Then
                                If Abs(RevitProjectArcs(i).normalX - normalX) < Precision Then
                                    If Abs(RevitProjectArcs(i).normalY - normalY) < Precision Then
                                        If Abs(RevitProjectArcs(i).normalZ - normalZ) < Precision Then
                                            Return i
                                        End If
                                    End If
                                End If
                                ' If the radius, center, start and end match but the normal does
                                ' not, the search stops here and a new arc is added. Later stored
                                ' arcs are not examined.
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next

            'we do not find a duplicate so add a new arc
            AddOneRevitArc(radius, centerX, centerY, centerZ, startPtX, startPtY, startPtZ,
                           endPtX, endPtY, endPtZ, 0, normalX, normalY, normalZ)
        End With
        Return NumberRevitProjectArcs
    End Function
    'this routine first computes the next ZenleLix arc number  and increments NumberRevitProjectArcs
    'then the routine passes in needed data to build an ZenleLix arc
    'there is no error testing here as it is deemed unnecessary
    Private Sub AddOneRevitArc(ByRef radius As Double, ByRef centerX As Double, ByRef centerY As Double, ByRef centerZ As Double,
                               ByRef startPtX As Double, ByRef startPtY As Double, ByRef startPtZ As Double,
                               ByRef endPtX As Double, ByRef endPtY As Double, ByRef endPtZ As Double,
                               ByRef WallIDNo As Integer, ByRef normalX As Double, ByRef normalY As Double, ByRef normalZ As Double)
        ' The count is raised first, so the new arc lands at the next index counting from 1, and
        ' the array grows with 100 spare slots when the count passes MaxRevitArcs.
        NumberRevitProjectArcs = NumberRevitProjectArcs + 1
        If NumberRevitProjectArcs > MaxRevitArcs Then
            MaxRevitArcs = NumberRevitProjectArcs + 100
            ReDim Preserve RevitProjectArcs(MaxRevitArcs)
        End If
        With RevitProjectArcs(NumberRevitProjectArcs)
            ' Arcs built here carry no Revit id and no name.
            .ID = 0
            .Name = ""
            .radius = radius
            .centerX = centerX
            .centerY = centerY
            .centerZ = centerZ
            .startPtX = startPtX
            .startPtY = startPtY
            .startPtZ = startPtZ
            .endPtX = endPtX
            .endPtY = endPtY
            .endPtZ = endPtZ
            .WallIDNo = WallIDNo
            .normalX = normalX
            .normalY = normalY
            .normalZ = normalZ
            '  Set the arc ClockWise flag.  This is a Revit box made to fit ZenleLix logic
            If .normalZ > 0 Then
                .ClockWise = False
            Else
                .ClockWise = True
            End If
        End With
    End Sub

End Module
