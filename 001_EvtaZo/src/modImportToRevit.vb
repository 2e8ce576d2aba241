' Pushes the data held in an S_AutoDeskModel back onto the Revit elements that already exist in
' the active document: walls, wall openings, floors, floor openings, frame family instances, load
' cases and load combinations. Each pass collects element ids of one Revit class, checks for
' cancellation, updates the progress list on sForm and hands each element to an UpdateOne…
' routine. The routine's result and flags decide whether the element goes into IDSet for deletion,
' into a replace or move dictionary, or into the returned map of model ids kept as they are. The
' running tot counter and the module-level tmpNumberRevitOpenings carry across passes, and the
' frame pass writes into the dictionary returned by the floor pass, so floors must be updated
' before frames.
Imports System.Reflection
Imports Autodesk.Revit
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB.Analysis
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Linq
Imports System
Partial Module modImport

    ''' <summary>
    ''' Sorts every Revit wall into delete, replace, move or keep, filling the caller's IDSet,
    ''' wallsToReplaceIds, wallsToMoveIds and wallDisplacements, and returns the kept walls keyed by
    ''' the integer ids from UpdateOneRevitWall. It returns Nothing on cancel, so the caller must
    ''' check for Nothing before using the result; entries already added to the ByVal dictionaries
    ''' stay in them.
    ''' </summary>
    Private Function UpdateWallsToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer, ByVal wallsToMoveIds As SortedDictionary(Of Integer, Integer), ByVal wallDisplacements As SortedDictionary(Of Integer, XYZ), ByVal wallsToReplaceIds As SortedDictionary(Of Integer, ElementId), ByVal IDSet As List(Of ElementId)) As SortedDictionary(Of Integer, ElementId)
        Dim Wall As DB.Wall
        Dim pRevitElementId As ElementId
        Dim pRevitElement As DB.Element
        ' With DoRevitSelectedItemsOnly set, only the selected walls are visited, so any wall
        ' outside the selection is absent from every output collection.
        Dim revitWalls As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(DB.Wall), DoRevitSelectedItemsOnly)
        Dim tmpNumberRevitWalls As Integer = 0
        ' Keyed by model id, so a later wall returning the same id overwrites the earlier wall's
        ' entry.
        Dim etabsWallsInRev As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)
        Dim doc As Document = pApplication.ActiveUIDocument.Document '2020
        For Each pRevitElementId In revitWalls
            ' Checked before each element so a cancel stops the pass at once and discards the
            ' partial result map.
            If GetFormCancelled() Then
                Return Nothing
            End If
            'Analytical Walls are not divided in New System, so no Revit Wall is more then 1 Etabs Wall => No need to Check if Analytical Stick is Disabled
            pRevitElement = doc.GetElement(pRevitElementId)
            Wall = TryCast(pRevitElement, DB.Wall)
            If Wall Is Nothing = False Then
                Try
                    tot += 1
                    ' Throttles the status line to the 1st, 5th, 10th, 15th… element, because tot
                    ' is shared across passes; for example, a pass that starts at tot = 48 first
                    ' shows element 50.
                    If tot = 1 Or tot Mod 5 = 0 Then
                        sForm.lstActivity.Items(1) = "Processing " & Wall.Name & "..." & Trim(Str(tot))
                        sForm.lstActivity.Refresh()
                    End If
                    ' Pumping messages every 25 elements keeps the form repainting and lets a
                    ' cancel click reach GetFormCancelled during a long pass.
                    If tot Mod 25 = 0 Then
                        System.Windows.Forms.Application.DoEvents()
                    End If
                    XMLMainElementAdd("Update-Wall", "5", 0, Nothing, Nothing)
                    Dim bMoveRevitWall As Boolean = False
                    Dim bReplaceRevitWall As Boolean = False
                    Dim bDeleteRevitWall As Boolean = False
                    Dim wallDisplacement As New DB.XYZ(0, 0, 0)
                    Dim iZENLELIXWallStiff As List(Of Integer)
                    ' The three Boolean flags and wallDisplacement are ByRef outputs set by
                    ' UpdateOneRevitWall; the returned list holds the model ids the wall stands
                    ' for, or Nothing when it matches none.
                    iZENLELIXWallStiff = UpdateOneRevitWall(AutodeskModel, Wall, bMoveRevitWall, bReplaceRevitWall, bDeleteRevitWall, wallDisplacement)
                    ' Deletion wins over every other outcome, so a deleted wall is never also
                    ' queued for a replace or a move.
                    If bDeleteRevitWall = True Then
                        IDSet.Add(Wall.Id)
                    ElseIf iZENLELIXWallStiff IsNot Nothing Then
                        ' Each model id the wall stands for is pointed at the same Revit wall, so
                        ' the replace step can find the old element from any of them.
                        If bReplaceRevitWall = True Then
                            For Each etabsId As Integer In iZENLELIXWallStiff
                                wallsToReplaceIds(etabsId) = Wall.Id
                            Next

                        Else
                            If bMoveRevitWall = True Then
                                ' Moves are keyed by the Revit element id and keep only the first
                                ' model id; the displacement with the same key holds the vector
                                ' set by UpdateOneRevitWall.
                                wallsToMoveIds(Wall.Id.IntegerValue) = iZENLELIXWallStiff.First
                                wallDisplacements(Wall.Id.IntegerValue) = wallDisplacement
                            End If
                            ' Moved walls are also recorded as kept, because a move leaves the
                            ' same Revit element in place.
                            For Each etabsId As Integer In iZENLELIXWallStiff
                                etabsWallsInRev(etabsId) = Wall.Id
                            Next

                        End If
                    End If
                    ' Counts every wall handled without an exception, including deleted ones and
                    ' those that matched nothing.
                    tmpNumberRevitWalls = tmpNumberRevitWalls + 1
                    If Not sForm Is Nothing Then
                        ' The total line stops changing once the count passes NumberRevitWalls, so
                        ' the shown figure never exceeds the expected total.
                        If tmpNumberRevitWalls <= AutodeskModel.NumberRevitWalls Then
                            sForm.lstActivity.Items(6) = "  Total Walls Updated...(" & Trim(Str(tmpNumberRevitWalls)) & "/" & Trim(Str(Math.Max(tmpNumberRevitWalls, AutodeskModel.NumberRevitWalls))) & ")"
                        End If
                        sForm.lstActivity.Refresh()
                    End If
                Catch ex As Exception
                    ' A failure on one wall becomes a warning tied to its element id and the loop
                    ' goes on with the next wall.
                    Call AddWarning(ex.Message, Wall.Id.IntegerValue, "update wall")
                End Try
            End If
        Next
        Return etabsWallsInRev
    End Function

    ''' <summary>
    ''' Updates rectangular wall openings and returns them keyed by the positive integer id returned
    ''' by UpdateOneRevitWallOpening; openings flagged for deletion are appended to IDSet. It
    ''' returns Nothing on cancel.
    ''' </summary>
    Private Function UpdateWallOpeningsToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer, ByRef IDSet As List(Of ElementId)) As SortedDictionary(Of Integer, ElementId)
        Dim pRevitElementId As ElementId
        Dim pRevitElement As DB.Element
        Dim revitWallOpenings As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(Opening), DoRevitSelectedItemsOnly)

        Dim etabsWallOpeningsInRevit As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        For Each pRevitElementId In revitWallOpenings
            If GetFormCancelled() Then
                Return Nothing
            End If
            pRevitElement = doc.GetElement(pRevitElementId)
            Dim opening As Opening = TryCast(pRevitElement, Opening)
            If opening Is Nothing Then
                Continue For
            End If
            Dim openingCategory As Category = opening.Category
            ' Only openings in the structural rectangular wall opening category pass; a null
            ' category is mapped to -1 so it can never match and the opening is skipped.
            If If(openingCategory Is Nothing, -1, openingCategory.Id.IntegerValue) <> BuiltInCategory.OST_SWallRectOpening Then
                Continue For
            End If
            Try
                tot += 1
                If tot = 1 Or tot Mod 5 = 0 Then
                    sForm.lstActivity.Items(1) = "Processing " & opening.Name & "..." & Trim(Str(tot))
                    sForm.lstActivity.Refresh()
                End If
                If tot Mod 25 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If
                XMLMainElementAdd("Update-Wall", "5", 0, Nothing, Nothing)
                Dim bDeleteRevitWallOpening As Boolean = False
                Dim iZENLELIXOpeningId As Integer
                ' A result of zero or less means the opening matched nothing, so it is neither
                ' kept nor deleted.
                iZENLELIXOpeningId = UpdateOneRevitWallOpening(AutodeskModel, opening, bDeleteRevitWallOpening)
                If bDeleteRevitWallOpening = True Then
                    IDSet.Add(opening.Id)
                ElseIf iZENLELIXOpeningId > 0 Then
                    etabsWallOpeningsInRevit(iZENLELIXOpeningId) = opening.Id
                End If
                ' tmpNumberRevitOpenings is not local, so the count keeps running from wherever
                ' the other opening pass left it, and both passes write the same status line at
                ' index 9.
                tmpNumberRevitOpenings = tmpNumberRevitOpenings + 1
                If Not sForm Is Nothing Then
                    ' The shown total is NoEOpenings rather than a field of AutodeskModel, and the
                    ' line freezes once the count passes it.
                    If tmpNumberRevitOpenings <= NoEOpenings Then
                        sForm.lstActivity.Items(9) = "  Total Openings Updated...(" & Trim(Str(tmpNumberRevitOpenings)) & "/" & Trim(Str(NoEOpenings)) & ")"
                    End If
                    sForm.lstActivity.Refresh()
                End If
            Catch ex As Exception
                Call AddWarning(ex.Message, opening.Id.IntegerValue, "update wall opening")
            End Try
        Next
        Return etabsWallOpeningsInRevit
    End Function

    ''' <summary>
    ''' Sorts floors whose analytical model is enabled into delete, replace or keep. Replaced floors
    ''' go into floorsToReplaceIds and deleted ones into IDSet, and the kept floors are returned
    ''' keyed by model id; that dictionary is then passed to UpdateFramesToRevitApplication. It
    ''' returns Nothing on cancel.
    ''' </summary>
    Private Function UpdateFloorsToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer, ByRef floorsToReplaceIds As SortedDictionary(Of Integer, ElementId), ByRef IDSet As List(Of ElementId)) As SortedDictionary(Of Integer, ElementId)
        Dim oFloor As DB.Floor
        Dim pRevitElementId As ElementId
        Dim pRevitElement As DB.Element
        Dim revitFloors As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(DB.Floor), DoRevitSelectedItemsOnly)
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        Dim tmpNumberRevitFloors As Integer = 0
        Dim etabsFloorsInRevit As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)
        For Each pRevitElementId In revitFloors
            If GetFormCancelled() Then
                Return Nothing
            End If
            pRevitElement = doc.GetElement(pRevitElementId)
            oFloor = TryCast(pRevitElement, DB.Floor)
            If oFloor Is Nothing = False Then
                Try
                    tot += 1
                    If tot = 1 Or tot Mod 5 = 0 Then
                        sForm.lstActivity.Items(1) = "Processing " & oFloor.Name & "..." & Trim(Str(tot))
                        sForm.lstActivity.Refresh()
                    End If
                    If tot Mod 25 = 0 Then
                        System.Windows.Forms.Application.DoEvents()
                    End If
                    ' Floors without an enabled analytical model are skipped after tot has been
                    ' incremented, so they advance the shared counter but not
                    ' tmpNumberRevitFloors.
                    Dim analyticalModel As AnalyticalModel = oFloor.GetAnalyticalModel()

                    If analyticalModel Is Nothing OrElse analyticalModel.IsEnabled() = False Then
                        Continue For
                    End If
                    XMLMainElementAdd("Update-Floor", "6", 0, Nothing, Nothing)
                    Dim bUpdatedRevitFloor As Boolean = False
                    Dim bDeleteRevitFloor As Boolean = False
                    Dim iZENLELIXFloorStiff As List(Of Integer)
                    ' Here bUpdatedRevitFloor plays the role of the replace flag: a true value
                    ' sends the floor to floorsToReplaceIds instead of the kept map.
                    iZENLELIXFloorStiff = UpdateOneRevitFloor(AutodeskModel, oFloor, bUpdatedRevitFloor, bDeleteRevitFloor)

                    If bDeleteRevitFloor = True Then
                        IDSet.Add(oFloor.Id)
                    ElseIf iZENLELIXFloorStiff IsNot Nothing Then
                        If bUpdatedRevitFloor = True Then
                            For Each etabsid As Integer In iZENLELIXFloorStiff
                                floorsToReplaceIds(etabsid) = oFloor.Id
                            Next
                        Else
                            For Each etabsid As Integer In iZENLELIXFloorStiff
                                etabsFloorsInRevit(etabsid) = oFloor.Id
                            Next
                        End If


                    End If
                    tmpNumberRevitFloors = tmpNumberRevitFloors + 1
                    ' The Items.Count guard keeps the write to index 8 from failing when the
                    ' progress list has fewer rows.
                    If Not sForm Is Nothing AndAlso sForm.lstActivity.Items.Count > 8 Then
                        sForm.lstActivity.Items(8) = "  Total Floors Updated...(" & Trim(Str(tmpNumberRevitFloors)) & "/" & Trim(Str(AutodeskModel.NumberRevitFloors)) & ")"
                        sForm.lstActivity.Refresh()
                    End If
                Catch ex As Exception
                    Call AddWarning(ex.Message, oFloor.Id.IntegerValue, "update floor")
                End Try
            End If

        Next
        Return etabsFloorsInRevit

    End Function
    ''' <summary>
    ''' Updates every Opening element, with no category filter, through UpdateOneRevitFloorOpening.
    ''' Replaced openings go into openingsToReplaceIds and deleted ones into IDSet, and the kept
    ''' ones are returned keyed by model id. It returns Nothing on cancel.
    ''' </summary>
    Private Function UpdateFloorOpeningsToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer, ByRef openingsToReplaceIds As SortedDictionary(Of Integer, ElementId), ByRef IDSet As List(Of ElementId)) As SortedDictionary(Of Integer, ElementId)
        Dim pRevitElementId As ElementId
        Dim pRevitElement As DB.Element
        Dim revitFloorOpenings As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(DB.Opening), DoRevitSelectedItemsOnly)

        Dim etabsOpeningsInRevit As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        For Each pRevitElementId In revitFloorOpenings
            If GetFormCancelled() Then
                Return Nothing
            End If

            pRevitElement = doc.GetElement(pRevitElementId)

            Dim opening As DB.Opening = TryCast(pRevitElement, Opening)

            If opening Is Nothing Then
                Continue For
            End If
            Dim cat1 As Category = opening.Category
            Dim lCategoryId As Integer? = cat1?.Id.IntegerValue
            Try
                tot += 1
                If tot = 1 Or tot Mod 5 = 0 Then
                    sForm.lstActivity.Items(1) = "Processing " & opening.Name & "..." & Trim(Str(tot))
                    sForm.lstActivity.Refresh()
                End If
                If tot Mod 25 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If
                XMLMainElementAdd("Update-Floor", "6", 0, Nothing, Nothing)
                Dim bUpdatedRevitOpening As Boolean = False
                Dim bDeleteRevitOpening As Boolean = False
                Dim iZENLELIXOpeningStiff As List(Of Integer)

                ' bUpdatedRevitOpening and bDeleteRevitOpening are outputs; a true
                ' bUpdatedRevitOpening sends the opening to openingsToReplaceIds instead of the
                ' kept map.
                iZENLELIXOpeningStiff = UpdateOneRevitFloorOpening(AutodeskModel, opening, bUpdatedRevitOpening, bDeleteRevitOpening)

                If bDeleteRevitOpening = True Then
                    IDSet.Add(opening.Id)
                ElseIf iZENLELIXOpeningStiff IsNot Nothing Then
                    If bUpdatedRevitOpening = True Then
                        For Each etabsid As Integer In iZENLELIXOpeningStiff
                            openingsToReplaceIds(etabsid) = opening.Id
                        Next
                    Else
                        For Each etabsid As Integer In iZENLELIXOpeningStiff
                            etabsOpeningsInRevit(etabsid) = opening.Id
                        Next
                    End If


                End If
                ' The same module-level opening counter as the wall-opening pass, so running both
                ' passes adds their counts together.
                tmpNumberRevitOpenings = tmpNumberRevitOpenings + 1
                If Not sForm Is Nothing Then
                    If tmpNumberRevitOpenings <= NoEOpenings Then
                        sForm.lstActivity.Items(9) = "  Total Openings Updated...(" & Trim(Str(tmpNumberRevitOpenings)) & "/" & Trim(Str(NoEOpenings)) & ")"
                    End If
                    sForm.lstActivity.Refresh()
                End If
            Catch ex As Exception
                Call AddWarning(ex.Message, opening.Id.IntegerValue, "update floor opening")
            End Try
        Next
        Return etabsOpeningsInRevit
    End Function

    ''' <summary>
    ''' Visits every FamilyInstance as a candidate frame, fills the caller's delete, replace and
    ''' move collections, and returns the set of model ids whose frames were not replaced. Frames
    ''' that UpdateOneFrameModel marks as floor-contour rectangles are written into
    ''' etabsFloorsInRevit instead, so that map must come from the floor pass. It returns Nothing on
    ''' cancel.
    ''' </summary>
    Private Function UpdateFramesToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer, ByVal framesToMoveIds As SortedDictionary(Of Integer, Integer), ByVal frameDisplacements As SortedDictionary(Of Integer, XYZ), ByVal framesToReplaceIds As SortedDictionary(Of Integer, ElementId), ByVal IDSet As List(Of ElementId), ByVal etabsFloorsInRevit As SortedDictionary(Of Integer, ElementId)) As SortedSet(Of Integer)

        Dim pRevitElementId As ElementId
        Dim revitFrames As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(DB.FamilyInstance), DoRevitSelectedItemsOnly)
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        Dim tmpNumberRevitLines As Integer = 0

        Dim etabsFramesInRevit As SortedSet(Of Integer) = New SortedSet(Of Integer)()

        ' Unlike the other element passes, the XML element is added once for the whole frame pass
        ' rather than once per element.
        XMLMainElementAdd("Update-Frame", "7", 0, Nothing, Nothing)
        For Each pRevitElementId In revitFrames
            If GetFormCancelled() Then
                Return Nothing
            End If
            Dim frmInst As FamilyInstance = TryCast(doc.GetElement(pRevitElementId), FamilyInstance)
            If frmInst Is Nothing Then
                Continue For
            End If
            Dim frmInstId As Integer
            ' If the id cannot be read, the instance is skipped before tot is touched, so it is
            ' not counted.
            Try
                frmInstId = frmInst.Id.IntegerValue
            Catch ex As Exception
                Continue For
            End Try

            Try
                tot += 1
                If tot = 1 Or tot Mod 5 = 0 Then
                    sForm.lstActivity.Items(1) = "Processing " & frmInst.Name & "..." & Trim(Str(tot))
                    sForm.lstActivity.Refresh()
                End If
                If tot Mod 25 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If
                Dim bMoveRevitFrame As Boolean = False
                Dim bReplaceRevitFrame As Boolean = False
                Dim bDeleteRevitFrame As Boolean = False
                Dim revitFrameDisplacement As New DB.XYZ(0, 0, 0)
                ' Set by UpdateOneFrameModel; a true value means the instance is treated as part
                ' of a floor outline rather than as a frame.
                Dim bIsFloorContourRectangle = False

                Dim iZENLELIXFrameStiff As List(Of Integer)
                iZENLELIXFrameStiff = UpdateOneFrameModel(AutodeskModel, frmInst, bMoveRevitFrame, bReplaceRevitFrame, bDeleteRevitFrame, revitFrameDisplacement, bIsFloorContourRectangle)
                If bDeleteRevitFrame = True Then
                    IDSet.Add(frmInst.Id)
                ElseIf iZENLELIXFrameStiff IsNot Nothing And bIsFloorContourRectangle = False Then
                    If bReplaceRevitFrame = True Then
                        For Each etabsid As Integer In iZENLELIXFrameStiff
                            framesToReplaceIds(etabsid) = frmInst.Id
                        Next
                    Else
                        If bMoveRevitFrame = True Then
                            ' As with walls, moves are keyed by the Revit id and record only the
                            ' first model id, with the displacement under the same key.
                            framesToMoveIds(frmInst.Id.IntegerValue) = iZENLELIXFrameStiff.First
                            frameDisplacements(frmInst.Id.IntegerValue) = revitFrameDisplacement
                        End If
                    End If
                End If
                ' This runs apart from the delete branch above: any instance not being replaced
                ' that returned at least one id is recorded. A floor-contour rectangle registers
                ' only its first id in the floor map, while other frames add all their ids to the
                ' returned set.
                If bReplaceRevitFrame = False AndAlso iZENLELIXFrameStiff IsNot Nothing AndAlso iZENLELIXFrameStiff.Count >= 1 Then
                    If bIsFloorContourRectangle Then
                        etabsFloorsInRevit(iZENLELIXFrameStiff.First) = frmInst.Id
                    Else
                        etabsFramesInRevit.UnionWith(iZENLELIXFrameStiff)
                    End If
                End If
                tmpNumberRevitLines = tmpNumberRevitLines + 1
                If tmpNumberRevitLines <= AutodeskModel.NumberRevitLines Then
                    sForm.lstActivity.Items(4) = "  Total Frames Updated...(" & Trim(Str(tmpNumberRevitLines)) & "/" & Trim(Str(AutodeskModel.NumberRevitLines)) & ")"
                    sForm.lstActivity.Refresh()
                End If
            Catch ex As Exception
                Call AddWarning(ex.Message, frmInst.Id.IntegerValue, "update frame")
            End Try
        Next
        Return etabsFramesInRevit
    End Function

    ''' <summary>
    ''' Matches each Revit load case to the model by name and updates its nature and subcategory,
    ''' returning the set of matched model indices. It always scans the whole document and ignores
    ''' the selection; update only controls whether each case name is shown in the status line. It
    ''' returns Nothing on cancel.
    ''' </summary>
    Friend Function UpdateLoadCasesToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer, ByVal update As Boolean) As SortedSet(Of Integer)
        Dim updatedLoadCases As SortedSet(Of Integer) = New SortedSet(Of Integer)()
        Dim revitLoadCases As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(DB.Structure.LoadCase), False)

        Dim doc As Document = pApplication.ActiveUIDocument.Document ' 2020 
        XMLMainElementAdd("Update-Load-Case", "8", 0, Nothing, Nothing)
        Dim tmpNumberRevitLoadCases As Integer = 0

        For Each loadCaseElementId As ElementId In revitLoadCases
            If GetFormCancelled() Then
                Return Nothing
            End If
            Dim loadCase As LoadCase = TryCast(doc.GetElement(loadCaseElementId), LoadCase)
            If loadCase Is Nothing Then
                Continue For
            End If

            tot += 1
            If update Then
                sForm.lstActivity.Items(1) = "Processing " & loadCase.Name & "..." & Trim(Str(tot))
                sForm.lstActivity.Refresh()
            End If
            If tot Mod 25 = 0 Then
                System.Windows.Forms.Application.DoEvents()
            End If
            Dim iZENLELIXLoadCaseNo As Integer
            ' Cases whose names are not in rvtLoadCaseNamesToIndices are left untouched; the name
            ' lookup is case-sensitive unless that dictionary was built with a different comparer.
            If AutodeskModel.rvtLoadCaseNamesToIndices.ContainsKey(loadCase.Name) = False Then
                Continue For
            End If
            iZENLELIXLoadCaseNo = AutodeskModel.rvtLoadCaseNamesToIndices(loadCase.Name)

            ' Index 0 is skipped, so a name mapped to 0 is treated as matching nothing.
            If iZENLELIXLoadCaseNo = 0 Then Continue For
            UpdateOneLoadCase(loadCase, AutodeskModel.RevitLoadCases(iZENLELIXLoadCaseNo))

            ' The index is added only after UpdateOneLoadCase returns, and that routine catches
            ' its own exceptions, so every matched case lands in the set even when its update
            ' fails.
            updatedLoadCases.Add(iZENLELIXLoadCaseNo)

            tmpNumberRevitLoadCases = tmpNumberRevitLoadCases + 1
            ' And is not short-circuit in VB, so both operands are evaluated even when sForm is
            ' Nothing.
            If Not sForm Is Nothing And (tmpNumberRevitLoadCases <= AutodeskModel.NumberRevitLoadCases) Then
                sForm.lstActivity.Items(10) = "  Total Load Cases Updated...(" & Trim(Str(tmpNumberRevitLoadCases)) & "/" & Trim(Str(AutodeskModel.NumberRevitLoadCases)) & ")"
                sForm.lstActivity.Refresh()
            End If
        Next
        Return updatedLoadCases
    End Function
    ''' <summary>
    ''' Resolves the nature id by name from m_loadNatureIds, creating a nature when the name is not
    ''' found. It takes the subcategory straight from the Category code when
    ''' IsBuiltInCategoryLoadCase accepts it, and otherwise looks it up in m_LoadCaseCategoryByNames
    ''' by the nature name or creates it. Both properties are written only when they differ, so an
    ''' unchanged case is not modified. Any failure becomes a warning against the case's element id.
    ''' </summary>
    Private Sub UpdateOneLoadCase(ByRef lc As LoadCase, ByVal ZENLELIXLoadCase As modVer3.rvtLoadCases)
        Dim loadNatureString As String
        Dim loadCaseNatureId As ElementId
        Dim loadCaseSubcategoryId As ElementId
        Dim loadCaseCategoryId As Autodesk.Revit.DB.Structure.LoadCaseCategory
        Try
            loadNatureString = ConvertCodeToLoadNatureName(ZENLELIXLoadCase.Category)

            If m_loadNatureIds.ContainsKey(loadNatureString) Then
                loadCaseNatureId = m_loadNatureIds(loadNatureString)
            Else
                loadCaseNatureId = RevitDBUtils.CreateLoadCaseNature(loadNatureString)
            End If

            If IsBuiltInCategoryLoadCase(ZENLELIXLoadCase.Category, loadCaseCategoryId) Then
                ' For built-in categories the numeric Category code is itself used as the element
                ' id of the subcategory.
                loadCaseSubcategoryId = New DB.ElementId(ZENLELIXLoadCase.Category)
            Else
                If m_LoadCaseCategoryByNames.ContainsKey(loadNatureString) Then
                    loadCaseSubcategoryId = m_LoadCaseCategoryByNames(loadNatureString)
                Else
                    loadCaseSubcategoryId = RevitDBUtils.CreateLoadCaseSubCategory(loadNatureString) 'create it
                End If
            End If
            If loadCaseSubcategoryId <> lc.SubcategoryId Then
                lc.SubcategoryId = loadCaseSubcategoryId
            End If

            If loadCaseNatureId <> lc.NatureId Then
                lc.NatureId = loadCaseNatureId
            End If
        Catch ex As Exception
            Call AddWarning(ex.Message, lc.Id.IntegerValue, "update load case")
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Matches each Revit load combination to the model by name, calls UpdateOneLoadCombo with the
    ''' matching RevitLoadCombos entry and returns the set of matched indices. Like the load case
    ''' pass, it ignores the selection, uses update only to show per-item names, and returns Nothing
    ''' on cancel.
    ''' </summary>
    Friend Function UpdateLoadCombosToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer, ByVal update As Boolean) As SortedSet(Of Integer)
        Dim updatedLoadCombos As SortedSet(Of Integer) = New SortedSet(Of Integer)()
        Dim revitLoadCombos As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(DB.Structure.LoadCombination), False)

        Dim doc As Document = pApplication.ActiveUIDocument.Document
        XMLMainElementAdd("Update-Load-Combo", "12", 0, Nothing, Nothing)
        Dim tmpNumberRevitLoadCombos As Integer = 0

        For Each id As ElementId In revitLoadCombos
            If GetFormCancelled() Then
                Return Nothing
            End If
            Dim loadCombo As LoadCombination = TryCast(doc.GetElement(id), LoadCombination)
            If loadCombo Is Nothing = False Then
                Try

                    tot += 1
                    If update Then
                        sForm.lstActivity.Items(1) = "Processing " & loadCombo.Name & "..." & Trim(Str(tot))
                        sForm.lstActivity.Refresh()
                    End If
                    If tot Mod 25 = 0 Then
                        System.Windows.Forms.Application.DoEvents()
                    End If

                    Dim iZENLELIXLoadComboNo As Integer = 0

                    ' Unmatched combinations are skipped without a warning and do not advance
                    ' tmpNumberRevitLoadCombos.
                    If AutodeskModel.rvtLoadComboNamesToIndices.ContainsKey(loadCombo.Name) Then

                        iZENLELIXLoadComboNo = AutodeskModel.rvtLoadComboNamesToIndices(loadCombo.Name)
                        ' The index is recorded before UpdateOneLoadCombo runs, so it stays in the
                        ' returned set even if that call throws and the exception is turned into a
                        ' warning.
                        updatedLoadCombos.Add(iZENLELIXLoadComboNo)

                        UpdateOneLoadCombo(loadCombo, AutodeskModel.RevitLoadCombos(iZENLELIXLoadComboNo))
                        tmpNumberRevitLoadCombos = tmpNumberRevitLoadCombos + 1
                        ' The total line at index 14 freezes once the count passes
                        ' NumberRevitLoadCombos, which keeps the shown count from going above the
                        ' expected total.
                        If tmpNumberRevitLoadCombos <= AutodeskModel.NumberRevitLoadCombos Then
                            sForm.lstActivity.Items(14) = "  Total Load Combos Updated...(" & Trim(Str(tmpNumberRevitLoadCombos)) & "/" & Trim(Str(AutodeskModel.NumberRevitLoadCombos)) & ")"
                            sForm.lstActivity.Refresh()
                        End If
                    End If
                Catch ex As Exception
                    Call AddWarning(ex.Message, loadCombo.Id.IntegerValue, "update load combo")
                End Try
            End If
        Next
        Return updatedLoadCombos
    End Function


End Module
