' Sizes and clears the module's entity arrays, counts the entities in a selection by kind, and
' records load cases into one of those arrays. FindNumberOfEntities walks element ids in the
' active document and returns per-kind tallies through ByRef parameters, using
' CountStructuralMemberExportLines to turn each column, beam or brace into a count of straight
' segments. InitializeForMaxNumberOfEntities allocates every RevitProject array from its Max value
' and sets every Number counter to zero. Each counter holds the index of the last filled slot, so
' slot 0 stays unused. InitializeForMaxNumberOfEntities must therefore run before
' ExportOneLoadCase, which advances its counter and then writes into that slot.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

Partial Module modExport

#Region "Revit Database Definition"

#End Region

    ''' <summary>
    ''' Each array is allocated with upper bound Max, giving Max+1 slots where slot 0 is unused, and
    ''' the GUID pair is cleared in slots 1 to Max. When Max is zero or negative, the array gets
    ''' upper bound 1, so it has two slots and none are cleared. ReDim without Preserve drops
    ''' whatever the arrays held before, so calling this again throws away earlier export data.
    ''' </summary>
    Private Sub InitializeForMaxNumberOfEntities()

        ' For example, MaxRevitLevels = 3 allocates indexes 0 to 3 and clears 1, 2 and 3.
        ' MaxRevitLevels = 0 allocates indexes 0 and 1 instead of an empty array.
        If MaxRevitLevels > 0 Then
            ReDim RevitProjectLevels(MaxRevitLevels)
            For I = 1 To MaxRevitLevels
                With RevitProjectLevels(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectLevels(1)
        End If
        If MaxRevitLines > 0 Then
            ReDim RevitProjectLines(MaxRevitLines)
            For I = 1 To MaxRevitLines
                With RevitProjectLines(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectLines(1)
        End If
        If MaxRevitFrameReinforcements > 0 Then
            ReDim RevitProjectFrameRebarInfo(MaxRevitFrameReinforcements)
            For I = 1 To MaxRevitFrameReinforcements
                With RevitProjectFrameRebarInfo(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectFrameRebarInfo(1)
        End If
        If MaxRevitWalls > 0 Then
            ReDim RevitProjectWalls(MaxRevitWalls)
            For I = 1 To MaxRevitWalls
                With RevitProjectWalls(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectWalls(1)
        End If
        If MaxRevitWallReinforcements > 0 Then
            ReDim RevitProjectWallRebarInfo(MaxRevitWallReinforcements)
            For I = 1 To MaxRevitWallReinforcements
                With RevitProjectWallRebarInfo(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectWallRebarInfo(1)
        End If
        If MaxRevitGrids > 0 Then
            ReDim RevitProjectGrids(MaxRevitGrids)
            For I = 1 To MaxRevitGrids
                With RevitProjectGrids(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectGrids(1)
        End If
        If MaxRevitFloors > 0 Then
            ReDim RevitProjectFloors(MaxRevitFloors)
            For I = 1 To MaxRevitFloors
                With RevitProjectFloors(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectFloors(1)
        End If
        If MaxRevitFloorReinforcements > 0 Then
            ReDim RevitProjectFloorRebarInfo(MaxRevitFloorReinforcements)
            For I = 1 To MaxRevitFloorReinforcements
                With RevitProjectFloorRebarInfo(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectFloorRebarInfo(1)
        End If
        If MaxRevitFootings > 0 Then
            ReDim RevitProjectFootings(MaxRevitFootings)
            For I = 1 To MaxRevitFootings
                With RevitProjectFootings(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectFootings(1)
        End If
        ' Arc slots are only allocated here. Unlike the other arrays, their GUID fields are not
        ' reset.
        If MaxRevitArcs > 0 Then
            ReDim RevitProjectArcs(MaxRevitArcs)
        Else
            ReDim RevitProjectArcs(1)
        End If
        If MaxRevitLoadCases > 0 Then
            ReDim RevitProjectLoadCases(MaxRevitLoadCases)
            For I = 1 To MaxRevitLoadCases
                With RevitProjectLoadCases(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectLoadCases(1)
        End If
        If MaxRevitPointLoads > 0 Then
            ReDim RevitProjectPointLoads(MaxRevitPointLoads)
            For I = 1 To MaxRevitPointLoads
                With RevitProjectPointLoads(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectPointLoads(1)
        End If
        If MaxRevitLineLoads > 0 Then
            ReDim RevitProjectLineLoads(MaxRevitLineLoads)
            For I = 1 To MaxRevitLineLoads
                With RevitProjectLineLoads(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectLineLoads(1)
        End If
        If MaxRevitAreaLoads > 0 Then
            ReDim RevitProjectAreaLoads(MaxRevitAreaLoads)
            For I = 1 To MaxRevitAreaLoads
                With RevitProjectAreaLoads(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectAreaLoads(1)
        End If
        If MaxRevitLoadCombos > 0 Then
            ReDim RevitProjectLoadCombos(MaxRevitLoadCombos)
            For I = 1 To MaxRevitLoadCombos
                With RevitProjectLoadCombos(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectLoadCombos(1)
        End If
        If MaxRevitMaterials > 0 Then
            ReDim RevitProjectMaterials(MaxRevitMaterials)
            For I = 1 To MaxRevitMaterials
                With RevitProjectMaterials(I).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next I
        Else
            ReDim RevitProjectMaterials(1)
        End If

        ' Zero means the next append goes into slot 1. The Frame, Floor and Wall Info counters are
        ' reset here too, although no array for them is sized in this method.
        NumberRevitProjectArcs = 0
        NumberRevitProjectLevels = 0
        NumberRevitProjectLines = 0
        NumberRevitProjectWalls = 0
        NumberRevitProjectGrids = 0
        NumberRevitProjectFloors = 0
        NumberRevitProjectFrameReinforcements = 0
        NumberRevitProjectFloorReinforcements = 0
        NumberRevitProjectWallReinforcements = 0
        NumberRevitProjectFrameInfos = 0
        NumberRevitProjectFloorInfos = 0
        NumberRevitProjectWallInfos = 0
        NumberRevitProjectFootings = 0
        NumberRevitProjectMaterials = 0
        NumberRevitProjectLoadCases = 0
        NumberRevitProjectPointLoads = 0
        NumberRevitProjectLineLoads = 0
        NumberRevitProjectAreaLoads = 0
        NumberRevitProjectLoadCombos = 0

    End Sub

    ''' <summary>
    ''' Resolves each id in the active document and adds it to exactly one tally, taken from the
    ''' first matching type in the ElseIf chain. Walls, floors and structural family instances count
    ''' only when they have an enabled analytical model. NoLines counts analytical segments, not
    ''' members.
    ''' </summary>
    Friend Sub FindNumberOfEntities(ByVal elements As ICollection(Of ElementId), ByRef NoLevels As Integer, ByRef NoGrids As Integer, ByRef NoWalls As Integer, ByRef NoWallReinforcements As Integer, ByRef NoFloors As Integer, ByRef NoFloorReinforcements As Integer, ByRef NoOpenings As Integer, ByRef NoLines As Integer, ByRef NoFrameReinforcements As Integer, ByRef NoColumns As Integer, ByRef NoBeams As Integer, ByRef NoBraces As Integer, ByRef NoFootings As Integer, ByRef NoLoadCases As Integer, ByRef NoLoadCombos As Integer, ByRef NoPointLoads As Integer, ByRef NoLineLoads As Integer, ByRef NoAreaLoads As Integer, ByRef NoMaterials As Integer)

        ' Every output is overwritten, so the caller's incoming values never carry into the
        ' totals.
        NoLevels = 0
        NoWalls = 0
        NoGrids = 0
        NoFloors = 0
        NoOpenings = 0
        NoLines = 0
        NoColumns = 0
        NoBeams = 0
        NoBraces = 0
        NoFootings = 0
        NoLoadCases = 0
        NoLoadCombos = 0
        NoPointLoads = 0
        NoLineLoads = 0
        NoAreaLoads = 0
        NoMaterials = 0
        NoFootings = 0
        NoFrameReinforcements = 0
        NoFloorReinforcements = 0
        NoWallReinforcements = 0

        Dim I As Integer
        Dim oModel As AnalyticalModel
        ' The ids must belong to the active UI document. An id from another document resolves to
        ' nothing useful here.
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        Try
            For Each id As ElementId In elements
                Dim element As Element = doc.GetElement(id)
                I = I + 1
                ' The progress text updates on the 1st element and then on every 25th (1, 25, 50,
                ' ...). It writes to entry 1 of lstActivity, so that entry must already exist.
                If I = 1 Or I Mod 25 = 0 Then
                    If Not sForm Is Nothing Then
                        sForm.lstActivity.Items(1) = "Counting entities..." & Trim(Str(I))
                        sForm.lstActivity.Refresh()
                    End If
                End If
                If TypeOf element Is Level Then
                    NoLevels = NoLevels + 1
                ElseIf TypeOf element Is Wall Then
                    ' A wall whose analytical model is missing or disabled is skipped entirely, so
                    ' these counts can be lower than the number of walls selected.
                    oModel = CType(element, Wall).GetAnalyticalModel()
                    If Not oModel Is Nothing Then
                        If oModel.IsEnabled Then NoWalls = NoWalls + 1
                    End If
                ElseIf TypeOf element Is Grid Then
                    NoGrids = NoGrids + 1
                ElseIf TypeOf element Is Floor Then
                    oModel = CType(element, Floor).GetAnalyticalModel()
                    If Not oModel Is Nothing Then
                        If oModel.IsEnabled Then NoFloors = NoFloors + 1
                    End If
                ElseIf TypeOf element Is Opening Then
                    ' Openings are counted with no analytical-model check.
                    NoOpenings = NoOpenings + 1
                ElseIf TypeOf element Is FamilyInstance Then
                    Dim avFI As FamilyInstance = CType(element, FamilyInstance)
                    oModel = avFI.GetAnalyticalModel
                    If Not oModel Is Nothing Then
                        If oModel.IsEnabled Then
                            ' Only Column, Beam, Brace and Footing are tallied; other structural
                            ' types add nothing. Footings add no lines because they are not linear
                            ' members.
                            Select Case avFI.StructuralType
                                Case StructuralType.Column
                                    NoColumns = NoColumns + 1
                                    ' Each member adds its segment count. A straight column adds
                                    ' 1, while a curved beam whose curve tessellates into 9 points
                                    ' adds 8.
                                    NoLines = NoLines + CountStructuralMemberExportLines(oModel)
                                Case StructuralType.Beam
                                    NoBeams = NoBeams + 1
                                    NoLines = NoLines + CountStructuralMemberExportLines(oModel)
                                Case StructuralType.Brace
                                    NoBraces = NoBraces + 1
                                    NoLines = NoLines + CountStructuralMemberExportLines(oModel)
                                Case StructuralType.Footing
                                    NoFootings = NoFootings + 1
                            End Select
                        End If
                    End If
                ElseIf TypeOf element Is LoadCase Then
                    NoLoadCases = NoLoadCases + 1
                ElseIf TypeOf element Is LoadCombination Then
                    NoLoadCombos = NoLoadCombos + 1
                ElseIf TypeOf element Is PointLoad Then
                    NoPointLoads = NoPointLoads + 1
                ElseIf TypeOf element Is LineLoad Then
                    NoLineLoads = NoLineLoads + 1
                ElseIf TypeOf element Is AreaLoad Then
                    NoAreaLoads = NoAreaLoads + 1
                ElseIf TypeOf element Is Material Then
                    NoMaterials = NoMaterials + 1
                ElseIf TypeOf element Is Rebar Then
                    ' Bar rebar counts only when its host is a family instance with an enabled
                    ' analytical model whose structural type is Column or Beam. Rebar hosted by
                    ' braces, footings, walls or floors adds nothing to any tally.
                    Dim avR As Rebar = CType(element, Rebar)
                    If Not avR Is Nothing Then
                        Dim avHostId As ElementId = avR.GetHostId
                        Dim avE As Element = doc.GetElement(avHostId)
                        If Not avE Is Nothing Then
                            If TypeOf avE Is FamilyInstance Then
                                Dim avFI As FamilyInstance = CType(avE, FamilyInstance)
                                oModel = avE.GetAnalyticalModel
                                If Not oModel Is Nothing Then
                                    If oModel.IsEnabled Then
                                        Select Case avFI.StructuralType
                                            Case StructuralType.Column
                                                NoFrameReinforcements = NoFrameReinforcements + 1
                                            Case StructuralType.Beam
                                                NoFrameReinforcements = NoFrameReinforcements + 1
                                        End Select
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf TypeOf element Is AreaReinforcement Then
                    ' Area reinforcement is split by host type, Floor or Wall, with no
                    ' analytical-model check on the host. Any other host type is ignored.
                    Dim avR As AreaReinforcement = CType(element, AreaReinforcement)
                    If Not avR Is Nothing Then
                        Dim avHostId As ElementId = avR.GetHostId
                        Dim avE As Element = doc.GetElement(avHostId)
                        If Not avE Is Nothing Then
                            If TypeOf avE Is Floor Then
                                If TypeOf avE Is Floor Then NoFloorReinforcements = NoFloorReinforcements + 1
                            ElseIf TypeOf avE Is Wall Then
                                If TypeOf avE Is Wall Then NoWallReinforcements = NoWallReinforcements + 1
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' The first exception ends the whole loop after showing its message. The ByRef outputs
            ' keep the partial counts reached so far, and the caller gets no failure signal.
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns how many straight segments a member's analytical curve is turned into. The result is
    ''' 0 with no active curves. With several active curves, it is the sum of tessellated segments,
    ''' which is the point count minus one. A single straight line gives 1. When the extra curves
    ''' form exactly one arc, that arc's tessellation is used in place of the active curves.
    ''' </summary>
    Private Function CountStructuralMemberExportLines(ByVal model As AnalyticalModel) As Integer

        ' --- Extract the spine curve ---
        Dim spineCurves As IList(Of Curve) = model.GetCurves(AnalyticalCurveType.ActiveCurves)
        Dim outerCurve As IList(Of Curve) = model.GetCurves(AnalyticalCurveType.AllExtra)
        ' True only when AllExtra returns exactly one curve and that curve is an Arc. An empty
        ' list, several curves or a single non-arc curve all give False.
        Dim outerIsArc As Boolean = (outerCurve IsNot Nothing AndAlso outerCurve.Count = 1 AndAlso TypeOf outerCurve.Item(0) Is Arc)

        If spineCurves Is Nothing OrElse spineCurves.Count = 0 Then
            CountStructuralMemberExportLines = 0
            Exit Function
        Else

            Dim iCount As Integer = 0

            ' For example, two active lines each tessellate to 2 points, giving 1 + 1 = 2. If
            ' outerIsArc is True, this branch is skipped even with several active curves, and the
            ' arc branch below decides the count.
            If (spineCurves.Count > 1) And outerIsArc = False Then

                For Each c In spineCurves

                    Dim tessCurve As New List(Of XYZ)(c.Tessellate())
                    iCount = iCount + (tessCurve.Count - 1)

                Next

            Else
                ' just need the one segment since this is a single curve ... and not a "break" above
                Dim c As Curve = spineCurves.Item(0)
                ' A straight active curve is overruled when the outer curve is an arc. For
                ' example, an outer arc tessellating to 12 points gives 11 segments, whatever the
                ' active curve is.
                If TypeOf c Is Line And outerIsArc = False Then
                    iCount = iCount + 1
                ElseIf outerIsArc = True Then
                    Dim tessOuterCurve As New List(Of XYZ)(outerCurve.Item(0).Tessellate())
                    iCount = iCount + (tessOuterCurve.Count - 1)
                Else
                    ' This handles a single non-line active curve, such as an arc or spline,
                    ' counted by its own tessellation.
                    Dim tessCurve As New List(Of XYZ)(c.Tessellate())
                    iCount = iCount + (tessCurve.Count - 1)
                End If
            End If

            CountStructuralMemberExportLines = iCount

        End If

    End Function

    ''' <summary>
    ''' Appends one load case to the next slot of RevitProjectLoadCases, storing its unique id,
    ''' integer id, name and a category number. Returns False for Nothing or when filling the slot
    ''' throws. Returns True after the progress line is updated.
    ''' </summary>
    Private Function ExportOneLoadCase(ByVal LoadCase As LoadCase) As Boolean

        If LoadCase Is Nothing Then
            Return False
        End If

        ' The XML element is added before anything else is checked, so it is added even when the
        ' Try below later fails.
        XMLMainElementAdd("LoadCase", "9", 0, Nothing, Nothing)

        ' The counter advances before the Try, so a slot whose filling fails still counts as used.
        ' If the counter passes MaxRevitLoadCases, the indexing below throws inside the Try and is
        ' reported as a warning.
        NumberRevitProjectLoadCases = NumberRevitProjectLoadCases + 1

        Try

            Dim avNatureId As ElementId = LoadCase.NatureId
            With RevitProjectLoadCases(NumberRevitProjectLoadCases)
                .GUIDS.RevitGUID = LoadCase.UniqueId
                .ID = LoadCase.Id.IntegerValue
                .Name = LoadCase.Name
                Dim avSubcategoryId As ElementId = LoadCase.SubcategoryId
                ' The category comes from the load nature's name through
                ' ConvertLoadNatureNameToInteger, but only when the nature id is valid and
                ' resolves to a LoadNature.
                If avNatureId <> ElementId.InvalidElementId Then
                    Dim avNature As LoadNature = TryCast(pApplication.ActiveUIDocument.Document.GetElement(avNatureId), LoadNature)
                    If avNature IsNot Nothing Then
                        .Category = ConvertLoadNatureNameToInteger(avNature.Name)
                    End If
                End If
                ' A zero category, whether because no nature was found or because the conversion
                ' gave 0, falls back to the subcategory id's integer value. If the subcategory id
                ' is also invalid, the category stays 0.
                If .Category = 0 Then
                    ' the above should assign a non-zero value in Revit 2017 but for the earlier versions if unknown ... use sub category
                    If avSubcategoryId <> ElementId.InvalidElementId Then
                        .Category = avSubcategoryId.IntegerValue
                    End If
                End If
            End With

        Catch ex As Exception
            ' The warning carries the element id and a context label. The slot stays partly filled
            ' because the counter was already advanced.
            AddWarning(ex.Message, LoadCase.Id.IntegerValue, "update load case")
            Return False
        End Try

        ' Shows progress as processed over maximum, for example "(3/10)", in entry 8 of
        ' lstActivity. sForm is used here without the Nothing check made in FindNumberOfEntities.
        ' This line is outside the Try, so any exception here goes to the caller.
        sForm.lstActivity.Items(8) = "  Total Loads Cases Processed...(" & Trim(Str(NumberRevitProjectLoadCases)) & "/" & Trim(Str(MaxRevitLoadCases)) & ")"
        sForm.lstActivity.Refresh()

        Return True

    End Function

End Module
