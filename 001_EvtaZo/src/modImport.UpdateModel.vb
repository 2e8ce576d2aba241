' Pushes an imported structural model into the open Revit document and decides, for each kind of
' element, whether to update, move, add or delete it. UpDateDataToRevitApplication drives the run:
' the per-type Update methods come first and fill dictionaries and lists of moved and obsolete
' elements, then the AddNew methods receive those collections, and only after that is everything
' queued in deleteList removed. Flags such as ImportGeometry, ImportDesigns,
' DoRevitSelectedItemsOnly and EXRFileVersionNumber choose which steps run.
' StructuralMemberBecameZeroLength checks moved frames on the regenerated model so that collapsed
' members join the deletion set.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices

Partial Module modImport

#Region "Declarations"

#End Region

#Region "Update model to Revit"

    ''' <summary>
    ''' Runs the import in three transactions. The first updates, moves, adds and deletes elements.
    ''' The second only regenerates the document. The third re-applies frame settings to moved and
    ''' new members on the regenerated model. Any exception ends the import with a warning in the
    ''' status list, and the transaction still open is taken back.
    ''' </summary>
    Friend Sub UpDateDataToRevitApplication(ByVal AutodeskModel As S_AutoDeskModel)
        ' Declared outside the Try so the Catch can dispose whichever transaction is still open.
        ' Disposing a Revit transaction that was never committed rolls it back. A transaction that
        ' has already been committed stays in effect.
        Dim t1 As Transaction = Nothing
        Try
            'get count of Revit Elements before updating-------------------------------------------------------------
            Dim allElements As ICollection(Of ElementId) = RevitDBUtils.GetAllElements(True)
            ' The element count is taken before any change is made, so this row shows the project
            ' as it was before the import.
            sForm.lstActivity.Items.Add(allElements.Count.ToString & "  Revit Elements ")
            sForm.lstActivity.Items.Add(" ")
            ' Str puts a leading space before a non-negative number and Trim removes it, so 12
            ' levels gives "(0/12)" rather than "(0/ 12)".
            sForm.lstActivity.Items.Add("  Total Levels Updated..(0/" & Trim(Str(AutodeskModel.NumberRevitLevels)) & ")")
            sForm.lstActivity.Items.Add("  Total Grids Updated...(0/" & Trim(Str(AutodeskModel.NumberRevitGrids)) & ")")
            sForm.lstActivity.Items.Add("  Total Frames Updated..(0 /" & Trim(Str(AutodeskModel.NumberRevitLines)) & ")")
            sForm.lstActivity.Items.Add("  Total Frames Moved...(0 /" & Trim(Str(AutodeskModel.NumberRevitLines)) & ")")
            sForm.lstActivity.Items.Add("  Total Walls Updated...(0 /" & Trim(Str(AutodeskModel.NumberRevitWalls)) & ")")
            sForm.lstActivity.Items.Add("  Total Walls Moved...(0 /" & Trim(Str(AutodeskModel.NumberRevitWalls)) & ")")
            sForm.lstActivity.Items.Add("  Total Floors Updated...(0/" & Trim(Str(AutodeskModel.NumberRevitFloors)) & ")")
            sForm.lstActivity.Items.Add("  Total Openings Updated...(0/" & Trim(Str(NoEOpenings)) & ")")
            sForm.lstActivity.Items.Add("  Total Load Cases Updated...(0/" & Trim(Str(AutodeskModel.NumberRevitLoadCases)) & ")")
            sForm.lstActivity.Items.Add("  Total Point Loads Updated...(0/" & Trim(Str(AutodeskModel.NumberRevitPointLoads)) & ")")
            sForm.lstActivity.Items.Add("  Total Line Loads Updated...(0/" & Trim(Str(AutodeskModel.NumberRevitLineLoads)) & ")")
            sForm.lstActivity.Items.Add("  Total Area Loads Updated...(0/" & Trim(Str(AutodeskModel.NumberRevitAreaLoads)) & ")")
            sForm.lstActivity.Items.Add("  Total Load Combos Updated...(0/" & Trim(Str(AutodeskModel.NumberRevitLoadCombos)) & ")")

            ' These blank rows pad the status list after the counter rows.
            sForm.lstActivity.Items.Add(" ")
            sForm.lstActivity.Items.Add(" ")
            sForm.lstActivity.Items.Add(" ")
            sForm.lstActivity.Items.Add(" ")
            sForm.lstActivity.Items.Add(" ")
            sForm.lstActivity.Items.Add(" ")
            sForm.lstActivity.Items.Add(" ")
            sForm.lstActivity.Items.Add(" ")
            ' j starts at 15, the number of rows added above before the blank padding, and is
            ' passed to every AddNew call. It only changes here when the meshed column and beam
            ' adders report a non-zero count.
            Dim j As Integer = 15
            ' A shared change counter that starts at zero and is passed to every Update call in
            ' turn.
            Dim numChanges As Integer = 0
            ' Every update, move, add and delete below runs inside this single transaction. Each
            ' cancel check disposes it, which rolls back all of the work done so far.
            t1 = New Transaction(pApplication.ActiveUIDocument.Document, "Update Revit Project 1/2")
            t1.Start()
            ' Version 3 files add stories instead of updating existing levels. For other versions,
            ' levels are only updated when the whole model is processed, not just the selected
            ' items.
            If EXRFileVersionNumber = 3 Then
                AddNewStories(AutodeskModel)
            Else
                If DoRevitSelectedItemsOnly = False Then
                    UpdateLevelsToRevitApplication(AutodeskModel.NumberRevitLevels, AutodeskModel.RevitLevels)
                End If
            End If
            ' The log note is written only when one of the two switches is off. For example,
            ' ImportGeometry False with ImportDesigns True takes the Else branch and logs "designs
            ' and magnitudes only". If both are False, the same line is logged.
            If ImportGeometry = True And ImportDesigns = True Then 'do notihing
            Else
                WriteLogFileLine(" ")
                If ImportGeometry = True Then
                    WriteLogFileLine("Updating locations and releases only.")
                Else
                    WriteLogFileLine("Updating designs and magnitudes only.")
                End If
                WriteLogFileLine(" ")
            End If
            ' Collects every element to remove. It is deleted in one call near the end, after all
            ' the AddNew steps have run.
            Dim deleteList As List(Of ElementId) = New List(Of ElementId)
            ' Registers the log sections in a fixed order before any element is touched.
            XMLMainElementAdd("Update-Wall", "5", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Floor", "6", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Frame", "7", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Load-Case", "8", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Point-Load", "9", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Line-Load", "10", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Area-Load", "11", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Load-Combo", "12", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-Level", "13", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-Frame", "14", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-Floor", "15", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-Wall", "16", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-LoadCase", "17", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-PointLoad", "18", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-LineLoad", "19", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-AreaLoad", "20", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-LoadCombo", "21", 0, Nothing, Nothing)
            XMLMainElementAdd("Delete-Objects", "22", 0, Nothing, Nothing)


            ' Each sd dictionary is filled by an Update call and later read by the matching AddNew
            ' call. Each starts empty, so a skipped import type hands empty collections to the
            ' later steps.
            Dim sdWallIDs As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)
            Dim sdOpeningIDs As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)
            Dim sdWallsMovedOffsetBase As SortedDictionary(Of Integer, Integer) = New SortedDictionary(Of Integer, Integer)
            Dim sdWallsMovedStartPoint As SortedDictionary(Of Integer, XYZ) = New SortedDictionary(Of Integer, XYZ)
            Dim sdWallsMovedWallTypeID As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)

            Dim DeletedWallIDs As List(Of ElementId) = New List(Of ElementId)
            ' Module-level opening counter, reset so this run starts at zero.
            tmpNumberRevitOpenings = 0
            If ImportWalls = True Then
                ' Besides returning the wall id map, the call fills the moved-wall dictionaries
                ' and DeletedWallIDs that are used below.
                sdWallIDs = UpdateWallsToRevitApplication(AutodeskModel, numChanges, sdWallsMovedOffsetBase, sdWallsMovedStartPoint, sdWallsMovedWallTypeID, DeletedWallIDs)
                deleteList.AddRange(DeletedWallIDs)
                LogDeletedElements("Walls", DeletedWallIDs)
                ' The element ids of walls recorded as moved are queued for deletion with the
                ' walls reported as removed.
                deleteList.AddRange(MakeListOfElementIds(sdWallsMovedWallTypeID.Values, True))
            End If

            If ImportGeometry = True And ImportOpenings = True Then
                Dim DeletedOpeningIDs As New List(Of ElementId)
                sdOpeningIDs = UpdateWallOpeningsToRevitApplication(AutodeskModel, numChanges, DeletedOpeningIDs)
                deleteList.AddRange(DeletedOpeningIDs)
                LogDeletedElements("Wall Opening", DeletedOpeningIDs)
            End If
            ' The first cancel check runs without DoEvents, so it sees only a cancel that was
            ' already recorded.
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If
            Dim sdFloorIDs As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)
            Dim sdOpeningIDsF As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)
            Dim deleteListFloors As List(Of ElementId) = New List(Of ElementId)
            Dim sdFloorsMovedFloorTypeID As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)
            Dim sdOpeningsMovedFloorOpeningID As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)

            ' Floors are processed before frames because sdFloorIDs is passed into
            ' UpdateFramesToRevitApplication.
            If ImportFloors = True Then
                sdFloorIDs = UpdateFloorsToRevitApplication(AutodeskModel, numChanges, sdFloorsMovedFloorTypeID, deleteListFloors)
                deleteList.AddRange(deleteListFloors)
                LogDeletedElements("Floor", deleteListFloors)
                ' Old elements of moved floors are queued for removal. Their replacements are
                ' created later by AddNewFloors.
                deleteList.AddRange(MakeListOfElementIds(sdFloorsMovedFloorTypeID.Values, True))
            End If

            If ImportGeometry = True And ImportOpenings = True Then
                Dim deleteListFloorOpenings As New List(Of ElementId)
                sdOpeningIDsF = UpdateFloorOpeningsToRevitApplication(AutodeskModel, numChanges, sdOpeningsMovedFloorOpeningID, deleteListFloorOpenings)
                deleteList.AddRange(deleteListFloorOpenings)
                LogDeletedElements("Floor Opening", deleteListFloorOpenings)
                deleteList.AddRange(MakeListOfElementIds(sdOpeningsMovedFloorOpeningID.Values, True))
            End If
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If
            Dim SDLineIDs As SortedSet(Of Integer) = New SortedSet(Of Integer)
            Dim deleteListFrames As List(Of ElementId) = New List(Of ElementId)
            Dim LineArray As List(Of ElementId) = New List(Of ElementId)
            Dim sdFramesMovedOffset As SortedDictionary(Of Integer, Integer) = New SortedDictionary(Of Integer, Integer)
            Dim sdFramesMovedStartPoint As SortedDictionary(Of Integer, XYZ) = New SortedDictionary(Of Integer, XYZ)
            Dim sdFramesMovedFramesID As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)
            If ImportFrames = True Then
                ' The call returns the set of model line ids. It also fills the moved-offset,
                ' start-point and moved-id dictionaries and the list of frames to delete.
                SDLineIDs = UpdateFramesToRevitApplication(AutodeskModel, numChanges, sdFramesMovedOffset, sdFramesMovedStartPoint, sdFramesMovedFramesID, deleteListFrames, sdFloorIDs)
                deleteList.AddRange(deleteListFrames)
                LogDeletedElements("Structural Member", deleteListFrames)
                ' Physical moves are attempted only when geometry is imported and at least one
                ' frame was flagged as moved.
                If ImportGeometry = True And sdFramesMovedOffset.Count > 0 Then
                    Dim sdFramesPastMovedFramesOld As SortedDictionary(Of Integer, Integer) = New SortedDictionary(Of Integer, Integer)
                    ' MoveRevitFrames also fills LineArray, which the last transaction walks. It
                    ' reports in sdFramesPastMovedFramesOld the frames it could not move, keyed by
                    ' Revit element id with the model id as value.
                    MoveRevitFrames(AutodeskModel, sdFramesMovedOffset, sdFramesMovedStartPoint, LineArray, sdFramesPastMovedFramesOld)
                    For Each element In sdFramesPastMovedFramesOld
                        Dim idNo As Integer = element.Value

                        ' For each frame that could not be moved, the model id is dropped from
                        ' SDLineIDs and the old element is recorded under it in
                        ' sdFramesMovedFramesID. This changes what AddNewLines receives for that
                        ' member.
                        SDLineIDs.Remove(idNo)

                        Dim elementId As ElementId = New ElementId(element.Key)
                        sdFramesMovedFramesID(idNo) = elementId
                        deleteList.Add(elementId)
                    Next
                End If
                ' All recorded moved-frame elements are queued for removal. This runs whenever
                ' frames are imported, even when no move was attempted.
                deleteList.AddRange(MakeListOfElementIds(sdFramesMovedFramesID.Values, True))

            End If


            'move walls
            If ImportWalls = True And sdWallsMovedOffsetBase.Count > 0 Then
                ' Same handling as for frames: each wall MoveRevitWalls reports back has its model
                ' id removed from sdWallIDs, and its old element is mapped and queued for
                ' deletion.
                Dim sdWallsPastMovedWallsOld As SortedDictionary(Of Integer, Integer) = New SortedDictionary(Of Integer, Integer)
                MoveRevitWalls(AutodeskModel, sdWallsMovedOffsetBase, sdWallsMovedStartPoint, sdWallsPastMovedWallsOld)
                For Each element In sdWallsPastMovedWallsOld
                    Dim idNo As Integer = element.Value
                    sdWallIDs.Remove(idNo)
                    Dim elementId As ElementId = New ElementId(element.Key)
                    sdWallsMovedWallTypeID(idNo) = elementId
                    deleteList.Add(elementId)
                Next
            End If
            ' DoEvents lets the form process pending input and repaint the status list, so a
            ' cancel click is registered before the check below.
            System.Windows.Forms.Application.DoEvents()
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If
            If ImportPointLoads = True Or ImportLineLoads = True Or ImportAreaLoads = True Or ImportLoadCombos = True Then
                'set undefined loads to defined by user
                AdjustLoadsBeforeCreationInRevit(AutodeskModel.NumberRevitPointLoads, AutodeskModel.RevitPointLoads, AutodeskModel.NumberRevitLineLoads, AutodeskModel.RevitLineLoads, AutodeskModel.NumberRevitAreaLoads, AutodeskModel.RevitAreaLoads)
                If ImportDesigns = True Then
                    ' The returned set of load case ids feeds AddNewLoadCases. New cases are added
                    ' only when the whole model is processed.
                    Dim SDLoads As SortedSet(Of Integer) = UpdateLoadCasesToRevitApplication(AutodeskModel, numChanges, True)
                    If DoRevitSelectedItemsOnly = False Then
                        AddNewLoadCases(AutodeskModel, j, SDLoads)
                    End If
                End If
                System.Windows.Forms.Application.DoEvents()
                If GetFormCancelled() = True Then
                    t1.Dispose()
                    Exit Sub
                End If
            End If
            Dim SDLoadComboIDs As SortedSet(Of Integer) = New SortedSet(Of Integer)
            ' SDLoadComboIDs stays empty unless combos are updated. AddNewLoadCombos below is
            ' guarded by the same flags.
            If ImportDesigns = True And ImportLoadCombos = True Then
                If DoRevitSelectedItemsOnly = False Then
                    SDLoadComboIDs = UpdateLoadCombosToRevitApplication(AutodeskModel, numChanges, True)
                End If
            End If
            System.Windows.Forms.Application.DoEvents()
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If


            Dim SDPointLoadIDs As SortedSet(Of Integer) = New SortedSet(Of Integer)

            ' Each load block follows the same pattern: update, collect the ids to remove, and log
            ' them, with a cancel check after each.
            If ImportPointLoads = True Then
                Dim DeletedPointLoadIDs As New List(Of ElementId)
                SDPointLoadIDs = UpdatePointLoadsToRevitApplication(AutodeskModel, numChanges, DeletedPointLoadIDs)
                deleteList.AddRange(DeletedPointLoadIDs)
                LogDeletedElements("Point Load", DeletedPointLoadIDs)
            End If
            System.Windows.Forms.Application.DoEvents()
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If

            Dim SDLineLoadIDs As SortedSet(Of Integer) = New SortedSet(Of Integer)
            If ImportLineLoads = True Then
                Dim DeletedLineLoadIDs As New List(Of ElementId)
                SDLineLoadIDs = UpdateLineLoadsToRevitApplication(AutodeskModel, numChanges, DeletedLineLoadIDs)
                deleteList.AddRange(DeletedLineLoadIDs)
                LogDeletedElements("Line Load", DeletedLineLoadIDs)
            End If
            System.Windows.Forms.Application.DoEvents()
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If
            Dim SDAreaLoadIDs As SortedSet(Of Integer) = New SortedSet(Of Integer)
            Dim sdAreaLoadsMovedAreaLoadID As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)
            If ImportAreaLoads = True Then
                Dim deleteListAreaLoads As New List(Of ElementId)
                ' Area loads, like floors, can be recorded as moved. Their old elements are queued
                ' for deletion and later handed to AddNewAreaLoads.
                SDAreaLoadIDs = UpdateAreaLoadsToRevitApplication(AutodeskModel, numChanges, sdAreaLoadsMovedAreaLoadID, deleteListAreaLoads)
                deleteList.AddRange(deleteListAreaLoads)
                LogDeletedElements("Area Load", deleteListAreaLoads)
                deleteList.AddRange(MakeListOfElementIds(sdAreaLoadsMovedAreaLoadID.Values, True))
            End If
            System.Windows.Forms.Application.DoEvents()
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If

            'add stuff
            Dim sdNewLineIDs As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)

            ' New frames are added only for full, geometry-enabled imports.
            If ImportGeometry = True And ImportFrames = True And DoRevitSelectedItemsOnly = False Then
                If sdFramesMovedOffset.Count > 0 Then
                    ' The document is regenerated after moves so that the analytical curves read
                    ' in StructuralMemberBecameZeroLength reflect the new positions. It is skipped
                    ' when nothing moved.
                    pApplication.ActiveUIDocument.Document.Regenerate()
                End If
                ' Keys are Revit element ids and values are model ids. Any moved member that
                ' collapsed is removed from the model id set, queued for deletion and recorded as
                ' moved.
                For Each element In sdFramesMovedOffset
                    Dim idNo As Integer = element.Key
                    Dim elementId As ElementId = New ElementId(idNo)
                    Dim idNo2 As Integer = element.Value
                    If StructuralMemberBecameZeroLength(idNo) Then
                        SDLineIDs.Remove(idNo2)
                        deleteList.Add(elementId)
                        sdFramesMovedFramesID(idNo2) = elementId
                    End If


                Next
                sdNewLineIDs = AddNewLines(AutodeskModel, j, SDLineIDs, sdFramesMovedFramesID)
                If EXRFileVersionNumber = 3 Or EXRFileVersionNumber = 4 Then
                    ' Starts from the number of newly added lines and is passed through both
                    ' meshed adders. If it is above zero afterwards, j moves on by one.
                    Dim ColumnCount As Integer = sdNewLineIDs.Count
                    AddNewColumnsForETABSMeshedColumns(AutodeskModel, j, ColumnCount)
                    AddNewBeamsBracesForETABSMeshedBeamsBraces(AutodeskModel, j, ColumnCount)
                    If ColumnCount > 0 Then
                        j = j + 1
                    End If
                End If
            End If
            System.Windows.Forms.Application.DoEvents()
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If
            If ImportGeometry = True And ImportFloors = True And DoRevitSelectedItemsOnly = False Then
                ' FloorCount starts at zero and is read again after AddNewFloors. The regenerate
                ' below therefore runs only if that call raises it, which gives new floors their
                ' geometry before openings are cut into them.
                Dim FloorCount As Integer = 0
                AddNewFloors(AutodeskModel, j, sdFloorIDs, sdFloorsMovedFloorTypeID, FloorCount)

                If ImportOpenings = True Then
                    If FloorCount > 0 Then
                        pApplication.ActiveUIDocument.Document.Regenerate()
                    End If
                    AddNewFloorOpenings(AutodeskModel, j, sdFloorIDs, sdOpeningIDsF, sdOpeningsMovedFloorOpeningID)
                End If
                If EXRFileVersionNumber = 3 Or EXRFileVersionNumber = 4 Then
                    AddNewFloorsForETABSMeshedFloors(AutodeskModel, j, FloorCount)
                End If
            End If
            System.Windows.Forms.Application.DoEvents()
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If
            If ImportGeometry = True And ImportWalls = True And DoRevitSelectedItemsOnly = False Then
                Dim WallCount As Integer = 0
                ' Walls are added with the moved-wall map, then wall openings are added against
                ' sdWallIDs. The meshed variant runs only for versions 3 and 4.
                AddNewWalls(AutodeskModel, j, sdWallIDs, sdWallsMovedWallTypeID, WallCount)
                If ImportOpenings = True Then
                    AddNewWallOpenings(AutodeskModel, j, sdWallIDs, sdOpeningIDs)
                End If
                If EXRFileVersionNumber = 3 Or EXRFileVersionNumber = 4 Then
                    AddNewWallsForETABSMeshedWalls(AutodeskModel, j, WallCount)
                End If
            End If
            System.Windows.Forms.Application.DoEvents()
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If
            If ImportDesigns = True And ImportLoadCombos = True And DoRevitSelectedItemsOnly = False Then
                AddNewLoadCombos(AutodeskModel, j, SDLoadComboIDs)
            End If
            System.Windows.Forms.Application.DoEvents()
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If
            If ImportPointLoads = True And DoRevitSelectedItemsOnly = False Then
                AddNewPointLoads(AutodeskModel, j, SDPointLoadIDs)
            End If
            System.Windows.Forms.Application.DoEvents()
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If

            If ImportLineLoads = True And DoRevitSelectedItemsOnly = False Then
                AddNewLineLoads(AutodeskModel, j, SDLineLoadIDs)
            End If
            System.Windows.Forms.Application.DoEvents()
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If
            If ImportAreaLoads = True And DoRevitSelectedItemsOnly = False Then
                AddNewAreaLoads(AutodeskModel, j, SDAreaLoadIDs, sdAreaLoadsMovedAreaLoadID)
            End If
            System.Windows.Forms.Application.DoEvents()
            If GetFormCancelled() = True Then
                t1.Dispose()
                Exit Sub
            End If

            ' Deletion runs only for full, geometry-enabled imports. If Delete throws, a warning
            ' is logged and the transaction below still commits the updates and additions.
            If ImportGeometry = True Then 'things were deleted
                If DoRevitSelectedItemsOnly = False Then
                    If deleteList IsNot Nothing Then
                        Try
                            Dim lst As ICollection(Of ElementId) = MakeListOfElementIds(deleteList, True)
                            XMLMainElementAdd("Delete-Objects", "22", 0, Nothing, Nothing)
                            pApplication.ActiveUIDocument.Document.Delete(lst)
                        Catch ex As Exception
                            AddWarning(ex.Message, 0, "delete Revit element(s) not in ETABS")
                        End Try
                    End If
                End If
            End If
            sForm.lstActivity.Items.Add("Revit is regenerating the project.")
            t1.Commit()


            ' Commits nothing but a regeneration, so the next transaction works on a model where
            ' the deletions and additions are already resolved.
            t1 = New Transaction(pApplication.ActiveUIDocument.Document, "Regenerate 2/2")
            t1.Start()


            pApplication.ActiveUIDocument.Document.Regenerate()

            t1.Commit()


            ' Frame settings are re-applied here, after regeneration. A failure in this
            ' transaction rolls back only this transaction, because the first two are already
            ' committed.
            t1 = New Transaction(pApplication.ActiveUIDocument.Document, "Update Revit Project 2/2")
            t1.Start()
            If ImportFrames = True Then

                deleteListFrames.Clear()
                ' Releases on braces added in this run are adjusted first, using the id map
                ' returned by AddNewLines.
                AdjustNewBraceReleases(AutodeskModel, sdNewLineIDs)
                ' LineArray is filled only by MoveRevitFrames, so this loop does nothing when no
                ' frames moved. Ids whose element is gone, or is not a FamilyInstance, are skipped
                ' by the TryCast check.
                For Each idF As ElementId In LineArray
                    Dim currentElementFramingMembers As Autodesk.Revit.DB.FamilyInstance = TryCast(pApplication.ActiveUIDocument.Document.GetElement(idF), Autodesk.Revit.DB.FamilyInstance)
                    If currentElementFramingMembers IsNot Nothing Then
                        Dim moveIt As Boolean
                        Dim eraseIt As Boolean

                        Dim replaceIt As Boolean
                        Dim isPrecastSlab As Boolean
                        Dim displacement As XYZ = New XYZ(0.00, 0.00, 0.00)
                        ' The flags and displacement returned here are not used afterwards.
                        UpdateOneFrameModel(AutodeskModel, currentElementFramingMembers, moveIt, replaceIt, eraseIt, displacement, isPrecastSlab)
                    End If
                Next
            End If
            t1.Commit()
            ' This row is reached only when all three transactions commit. A cancel or an error
            ' exits before it.
            sForm.lstActivity.Items.Add("Done...Press 'OK' to continue.")

        Catch ex As Exception
            ' Any exception from the steps above is logged as a single warning. Only the
            ' transaction still open is rolled back.
            AddWarning(ex.Message, 0, "update data to Revit")
            If t1 IsNot Nothing Then t1.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when a moved member should be treated as collapsed. That covers a missing
    ''' element, an element that is not a FamilyInstance, a missing or disabled analytical model, no
    ''' active curves, or an exception. It returns False as soon as any active curve is longer than
    ''' 0.01 in Revit's internal length units (feet). For example, curves of 0.0 and 3.2 give False,
    ''' while a single curve of 0.005 gives True.
    ''' </summary>
    Private Function StructuralMemberBecameZeroLength(ByVal idNo As Integer) As Boolean
        Dim memberId As ElementId = New ElementId(idNo)
        Dim revitElement As Element = pApplication.ActiveUIDocument.Document.GetElement(memberId)
        If revitElement Is Nothing Then
            Return True
        End If
        Dim memberInstance As FamilyInstance = TryCast(revitElement, FamilyInstance)
        If memberInstance Is Nothing Then
            Return True
        End If
        Try
            ' The analytical model is read inside the Try so that any failure counts as collapsed
            ' rather than aborting the whole import.
            Dim memberModel As AnalyticalModel = memberInstance.GetAnalyticalModel()
            If memberModel Is Nothing OrElse Not memberModel.IsEnabled() Then
                Return True
            End If
            Dim memberCurves As IList(Of Curve) = memberModel.GetCurves(AnalyticalCurveType.ActiveCurves)
            If memberCurves Is Nothing OrElse memberCurves.Count = 0 Then
                Return True
            End If
            For Each memberCurve As Curve In memberCurves
                If memberCurve.Length > 0.01 Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function

#End Region

End Module
