' Runs a Revit external command that reads an analysis model file chosen by the user and builds
' its materials, sections, levels, grids, framing, floors, walls, load cases, combinations and
' loads in the active document, and defines a comparer that orders 3D points. Execute first resets
' shared flags and passes the version, dictionary and license checks. It then picks the model and
' the shared-parameters file, opens the log and XML report and shows a status form. All document
' changes run inside one transaction group: a first transaction creates elements, a regeneration
' follows, a second transaction corrects grids, brace releases and openings, and a last
' regeneration comes before the group commit. Much of the state, such as the Import flags, the
' selected type maps and StatusForm, lives outside the method and is shared with the helpers it
' calls.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB

''' <summary>
''' The Guid attribute gives the command class a fixed identity. With TransactionMode.Manual Revit
''' opens no transaction for the command, so every change below must happen inside transactions that
''' Execute starts itself.
''' </summary>
<System.Runtime.InteropServices.Guid("89F7AB6D-05AB-4b3e-97BD-6BB96030E96D")> _
<Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual)> _
<Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)> _
Public Class clsZENLELIXNewModel
    Implements IExternalCommand

    ''' <summary>
    ''' Returns Failed when the version, dictionary or license checks fail or an exception has been
    ''' caught and logged, and Cancelled when the user backs out. Every other path returns Succeeded.
    ''' </summary>
    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute

        ' One outer Try covers the whole command, so any exception, including one rethrown by the
        ' inner handler, ends as a logged warning and a Failed result instead of escaping into
        ' Revit.
        Try
            ' These flags are assigned without a local declaration, so they keep their values from
            ' an earlier run and must be cleared before each new one.
            SharedFileDefined = False
            FormCancelled = False
            SetRevitApplication(commandData.Application)

            If Not CheckMatchingRevitVersion(commandData) Then
                Return Result.Failed
            End If

            If Not InitializeInternationalToEnglishFamilyAndParameterDictionary() Then
                Return Result.Failed
            End If

            InitializeLevel()
            ' From here until the log file is opened, each early exit calls ReleaseLicense before
            ' returning; later exits go through WrapUpEXRImport instead.
            CheckOnLicense()
            If LicenseError() Then
                ReleaseLicense()
                Return Result.Failed
            End If

            ' The dialog is seeded with the active document's path; an empty return means the user
            ' cancelled, and the command ends as Cancelled.
            Dim ModelName As String = ImportEXRDialog(commandData.Application.ActiveUIDocument.Document.PathName)

            If ModelName = "" Then
                ReleaseLicense()
                Return Result.Cancelled
            Else
                ' The last four characters are taken as a dot plus a three-letter extension and
                ' are replaced by the suffix with no separator: "C:\m\Tower.EXR" gives
                ' "C:\m\TowerSharedParametersFile.txt". A name of four characters or fewer falls
                ' back to a file beside the add-in's DLL.
                If Len(ModelName) > 4 Then
                    SharedParametersFileName = Mid(ModelName, 1, Len(ModelName) - 4) & "SharedParametersFile.txt"
                Else
                    SharedParametersFileName = GetThisDLLPath() & "\SharedParametersFile.txt"
                End If
            End If
            'Try to load in this shared parameters file
            If Not String.IsNullOrEmpty(commandData.Application.Application.SharedParametersFilename) Then
                If System.IO.File.Exists(commandData.Application.Application.SharedParametersFilename) Then
                    SharedParametersFileName = commandData.Application.Application.SharedParametersFilename
                End If
            End If

            Dim ModelToRead As S_AutoDeskModel
            ' OpenAutoDeskModel fills ModelToRead through its ByRef argument. Only the False
            ' branch acts, and it treats a failed open as a cancel rather than a failure.
            If True = OpenAutoDeskModel(ModelToRead, ModelName) Then
            Else
                ReleaseLicense()
                Return Result.Cancelled
            End If
            ' The log sits beside the model with its extension swapped, so "C:\m\Tower.EXR" logs
            ' to "C:\m\Tower.EXRlog"; the temp-folder name covers an empty model name.
            If ModelName = "" Then
                LogFileName = IO.Path.Combine(GetTempPath, "ZenleLixXRevit.EXRlog")
            Else
                LogFileName = IO.Path.ChangeExtension(ModelName, "EXRlog")
            End If
            OpenLogFile(ModelToRead, ModelName, "imported as new Revit project")
            OpenXMLFile()
            ' The form's caption also serves as the transaction-group name and, with "1/2" or
            ' "2/2" appended, as the name of the two working transactions.
            StatusForm = New ETABsExportNewModelForm
            StatusForm.Text = "Import from ETABS/SAFE/SAP2000 as new Revit Project..."

            StatusForm.Show()
            StatusForm.BringToFront()
            StatusForm.lbl.Text = "Initializing..."
            ' Refresh repaints the form at once, because the import that follows runs on this same
            ' thread and would otherwise leave the form unpainted.
            StatusForm.Refresh()

            '=======================================================================================
            'Open up a New Transaction Group
            Using myTransGroup As New TransactionGroup(commandData.Application.ActiveUIDocument.Document)
                ' Declared outside the Try so the Catch can roll back whichever transaction is open
                ' when an error occurs.
                Dim myTransaction As Transaction = Nothing
                Try
                    ' Start fails when the document cannot be modified. Nothing has been changed
                    ' yet, so the command only wraps up and returns Cancelled.
                    If myTransGroup.Start(StatusForm.Text) <> TransactionStatus.Started Then
                        MsgBox("ZenleLixXRevit was unable to create a transaction." + vbCrLf +
                           "Is the project read only?")
                        WrapUpEXRImport()
                        myTransGroup.Dispose()
                        Return Result.Cancelled
                    Else
                        ' ImportInitialize runs inside the group but before any transaction
                        ' exists; a False result ends the command as Failed.
                        If ImportInitialize(ModelToRead) = False Then
                            WrapUpEXRImport()
                            myTransGroup.Dispose()
                            Return Result.Failed
                        End If
                        Dim transactionName As String = StatusForm.Text
                        ' The caption and "1/2" are joined directly, with no space between them.
                        transactionName = transactionName + "1/2"
                        myTransaction = New Transaction(commandData.Application.ActiveUIDocument.Document, transactionName)
                        myTransaction.Start()
                        'Create Shared parameters file to serve as a representation of our schema.

                        If CreateSharedparameterFile() = False Then
                            If MsgBox("ZenleLixXRevit was unable to create a shared parameters file." + vbCrLf +
                               "This file is required for subseqent incremental imports." + vbCrLf +
                               "Proceed anyway?", vbYesNo) = MsgBoxResult.No Then
                                myTransaction.Dispose()
                                myTransGroup.Dispose()
                                WrapUpEXRImport()
                                Return Result.Cancelled
                            End If
                        End If
                        ' Each XMLMainElementAdd call opens a numbered section of the XML report,
                        ' "1" to "4", ahead of the stage whose results follow it.
                        XMLMainElementAdd("Add-New-Material", "1", 0, Nothing, Nothing)
                        ImportAddZENLELIXMaterial(ModelToRead, True)
                        XMLMainElementAdd("Add-New-FloorSection", "2", 0, Nothing, Nothing)
                        ImportGetZENLELIXFloorCompositeDecks(ModelToRead) 'Get composite deck information if there is any.
                        ImportGetZENLELIXFloorSections(ModelToRead, False)
                        XMLMainElementAdd("Add-New-WallSection", "3", 0, Nothing, Nothing)
                        ImportGetZENLELIXWallSections(ModelToRead, False)
                        XMLMainElementAdd("Add-New-FrameSection", "4", 0, Nothing, Nothing)
                        ' Case-insensitive keys mean that section names differing only in case
                        ' share one entry. ImportGetZENLELIXSections fills the three maps, and
                        ' ImportAddZENLELIXSections consumes them later, only when frames are
                        ' imported.
                        Dim ColumnSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                        Dim BeamSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                        Dim BraceSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                        ImportGetZENLELIXSections(ModelToRead, ColumnSections, BeamSections, BraceSections, Nothing)
                        ' A snapshot of the document's elements goes to the dialog as
                        ' mAllElements, and mSelectedElements starts empty.
                        Dim AllElements As ICollection(Of ElementId) = GetAllElements(False)
                        ' The dialog receives the current Selected type maps and hands back edited
                        ' ones. FormCancelled, cleared at the start of Execute, is read after the
                        ' dialog closes to tell a cancel from an accept.
                        Dim dlg As New frmUpdate()
                        dlg.m_AutoDeskModel = ModelToRead
                        dlg.mAddingEtabsModelAsNewRevitModel = True
                        dlg.gbxObjects.Text = "Select Objects"
                        dlg.Text = "Import to Create New Revit Project from ETABS/SAFE/SAP2000"
                        dlg.chkSelection.Visible = False  'Make this checkmark invisible in this case 
                        dlg.mAllElements = AllElements
                        dlg.mSelectedElements = New List(Of ElementId)
                        dlg.mSelectedColumnTypes = SelectedColumnTypes
                        dlg.mSelectedBeamTypes = SelectedBeamTypes
                        dlg.mSelectedBraceTypes = SelectedBraceTypes
                        dlg.mSelectedPrecastSlabBeamTypes = Nothing
                        dlg.ShowDialog()
                        ' A cancel here disposes the first transaction and the group, so the
                        ' materials and sections already created do not stay in the project.
                        If FormCancelled Then
                            myTransaction.Dispose()
                            myTransGroup.Dispose()
                            WrapUpEXRImport()
                            Return Result.Cancelled
                        Else
                            ' The dialog's maps are copied into new case-insensitive dictionaries,
                            ' so later lookups by type name ignore case whatever comparer the
                            ' dialog used.
                            SelectedColumnTypes = New SortedDictionary(Of String, PairStrings)(dlg.mSelectedColumnTypes,
                                      StringComparer.OrdinalIgnoreCase)
                            SelectedBeamTypes = New SortedDictionary(Of String, PairStrings)(dlg.mSelectedBeamTypes,
                                      StringComparer.OrdinalIgnoreCase)
                            SelectedBraceTypes = New SortedDictionary(Of String, PairStrings)(dlg.mSelectedBraceTypes,
                                      StringComparer.OrdinalIgnoreCase)
                        End If
                        ' ReDim sets the upper bound, so a model with 5 levels gets
                        ' StoryObjectNo(0 To 5), which leaves room for indices 1 to 5. With no
                        ' levels the array still gets an upper bound of 1. The same sizing is used
                        ' for load cases, combinations and each kind of load.
                        If ModelToRead.NumberRevitLevels > 0 Then
                            ReDim ModelToRead.StoryObjectNo(ModelToRead.NumberRevitLevels)
                        Else
                            ReDim ModelToRead.StoryObjectNo(1)
                        End If
                        ' Levels are always created, and they come before grids, framing, floors
                        ' and walls.
                        ImportAddZENLELIXLevel(ModelToRead.NumberRevitLevels, ModelToRead.RevitLevels)

                        ' Each Import flag gates one category of objects; levels and load cases
                        ' are added whatever the flags say.
                        If ImportFrames = True Then
                            ImportAddZENLELIXSections(ColumnSections, BeamSections, BraceSections, Nothing)
                        End If

                        ' GridIDsCreated stays Nothing when grids are skipped, and the second
                        ' transaction tests for exactly that before it adjusts grid extents.
                        Dim GridIDsCreated As System.Collections.Generic.List(Of ElementId) = Nothing
                        If True = ImportGrids Then
                            GridIDsCreated = ImportAddZENLELIXGrid(ModelToRead.NumberRevitGrids, ModelToRead.RevitGrids, ModelToRead.RevitArcs)
                        End If

                        ' Maps integer keys from the model to the ids of the created framing
                        ' elements. It starts empty rather than Nothing and is read again by
                        ' AdjustNewBraceReleases.
                        Dim revitIDDict As New SortedDictionary(Of Integer, ElementId)
                        If ImportFrames = True Then
                            revitIDDict = ImportAddZENLELIXLines(ModelToRead)
                        End If

                        ' FloorIDDict and WallIDDict stay Nothing when their category is skipped.
                        ' The opening steps read them only under the same flag, so a Nothing
                        ' dictionary is never passed there.
                        Dim FloorIDDict As SortedDictionary(Of Integer, ElementId) = Nothing
                        If ImportFloors = True Then
                            FloorIDDict = ImportAddZENLELIXFloor(ModelToRead, ModelToRead.NumberRevitFloors, ModelToRead.RevitFloors, ModelToRead.RevitArcs)
                        End If
                        Dim WallIDDict As SortedDictionary(Of Integer, ElementId) = Nothing
                        If ImportWalls = True Then
                            WallIDDict = ImportAddZENLELIXWall(ModelToRead, ModelToRead.NumberRevitWalls, ModelToRead.RevitWalls, ModelToRead.RevitArcs)
                        End If

                        If ModelToRead.NumberRevitLoadCases > 0 Then
                            ReDim ModelToRead.LoadCaseObjectNo(ModelToRead.NumberRevitLoadCases)
                        Else
                            ReDim ModelToRead.LoadCaseObjectNo(1)
                        End If
                        Dim SelectedLoadCasesIndices As SortedSet(Of Integer)
                        ' The indices returned here choose which load cases AddNewLoadCases
                        ' creates.
                        SelectedLoadCasesIndices = UpdateLoadCasesToRevitApplication(ModelToRead, 0, False)
                        AddNewLoadCases(ModelToRead, -1, SelectedLoadCasesIndices)
                        Dim SelectedLoadCombosIndices As SortedSet(Of Integer)

                        If ImportLoadCombos Then
                            If ModelToRead.NumberRevitLoadCombos > 0 Then
                                ReDim ModelToRead.LoadComboObjectNo(ModelToRead.NumberRevitLoadCombos)
                            Else
                                ReDim ModelToRead.LoadComboObjectNo(1)
                            End If
                            SelectedLoadCombosIndices = New SortedSet(Of Integer)
                            SelectedLoadCombosIndices = UpdateLoadCombosToRevitApplication(ModelToRead, 0, False)
                            AddNewLoadCombos(ModelToRead, -1, SelectedLoadCombosIndices)
                        End If

                        ' Load values are adjusted once, before any point, line or area load is
                        ' created, whenever at least one of those three kinds is imported.
                        If ImportPointLoads = True Or ImportLineLoads = True Or ImportAreaLoads = True Then
                            AdjustLoadsBeforeCreationInRevit(ModelToRead.NumberRevitPointLoads, ModelToRead.RevitPointLoads, ModelToRead.NumberRevitLineLoads, ModelToRead.RevitLineLoads, ModelToRead.NumberRevitAreaLoads, ModelToRead.RevitAreaLoads)
                        End If

                        If ImportPointLoads = True Then
                            If ModelToRead.NumberRevitPointLoads > 0 Then
                                ReDim ModelToRead.PointLoadObjectNo(ModelToRead.NumberRevitPointLoads)
                            Else
                                ReDim ModelToRead.PointLoadObjectNo(1)
                            End If
                            ImportAddZENLELIXPointLoads(ModelToRead.NumberRevitPointLoads, ModelToRead.RevitPointLoads)
                        End If
                        If ImportLineLoads = True Then
                            If ModelToRead.NumberRevitLineLoads > 0 Then
                                ReDim ModelToRead.LineLoadObjectNo(ModelToRead.NumberRevitLineLoads)
                            Else
                                ReDim ModelToRead.LineLoadObjectNo(1)
                            End If
                            ImportAddZENLELIXLineLoads(ModelToRead.NumberRevitLineLoads, ModelToRead.RevitLineLoads)
                        End If
                        If ImportAreaLoads = True Then
                            If ModelToRead.NumberRevitAreaLoads > 0 Then
                                ReDim ModelToRead.AreaLoadObjectNo(ModelToRead.NumberRevitAreaLoads)
                            Else
                                ReDim ModelToRead.AreaLoadObjectNo(1)
                            End If
                            ImportAddZENLELIXAreaLoads(ModelToRead.NumberRevitAreaLoads, ModelToRead.RevitAreaLoads, ModelToRead.RevitArcs)
                        End If
                        ' The first transaction is committed and the document is regenerated in a
                        ' transaction of its own, so the grid, release and opening steps below see
                        ' geometry updated for everything just created.
                        myTransaction.Commit()
                        '----------------------------------------------------------------
                        myTransaction = New Transaction(commandData.Application.ActiveUIDocument.Document, "Regenerate 1/2")
                        myTransaction.Start()
                        commandData.Application.ActiveUIDocument.Document.Regenerate()
                        myTransaction.Commit()

                        transactionName = StatusForm.Text
                        transactionName = transactionName + "2/2"
                        myTransaction = New Transaction(commandData.Application.ActiveUIDocument.Document, transactionName)
                        myTransaction.Start()
                        ' This second transaction only edits elements made in the first, which it
                        ' finds through the ids and dictionaries collected there.
                        If GridIDsCreated IsNot Nothing Then
                            'Make the 3D spans correct extents. 
                            MaximizeNewGrids3DExtents(GridIDsCreated)
                        End If
                        If ImportFrames = True Then
                            'Correct the releases for the beam/brace elements
                            AdjustNewBraceReleases(ModelToRead, revitIDDict)
                        End If
                        If ImportFloors And ImportOpenings Then
                            ImportAddZENLELIXFloorOpenings(ModelToRead.NumberRevitFloors, ModelToRead.RevitFloors, FloorIDDict)
                        End If
                        If ImportWalls And ImportOpenings Then
                            ImportAddZENLELIXWallOpenings(ModelToRead.NumberRevitWalls, ModelToRead.RevitWalls, WallIDDict)
                        End If

                        transactionName = StatusForm.Text
                        ' The status form is closed and the completion message is shown before the
                        ' second transaction commits. The message box blocks until it is
                        ' dismissed, and the commit follows.
                        StatusForm.Close()
                        StatusForm.Dispose()
                        StatusForm = Nothing
                        MsgBox("Data transfer complete.")
                        myTransaction.Commit()
                        ' WrapUpEXRImport runs before the last regeneration and the group commit,
                        ' and both of those still act on the document.
                        WrapUpEXRImport()
                        myTransaction = New Transaction(commandData.Application.ActiveUIDocument.Document, "Regenerate 2/2")
                        myTransaction.Start()
                        commandData.Application.ActiveUIDocument.Document.Regenerate()
                        myTransaction.Commit()
                        '----------------------------------------------------
                        myTransGroup.Commit()
                    End If
                Catch ex As Exception
                    ' After a failure the open transaction and the group are rolled back, so no
                    ' part of the import stays in the project. The outer handler logs the error
                    ' and wraps up.
                    If Not myTransaction Is Nothing Then
                        myTransaction.Dispose()
                    End If
                    myTransGroup.Dispose()
                    ' Throw passes the same exception on to the outer handler after the rollback
                    ' above.
                    Throw
                End Try
            End Using

            ' Reached only after the group commits, because every error or early return leaves
            ' before this point.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            ' Any error that reaches this point is recorded as a warning and the command fails.
            AddWarning(ex.Message, 0, "create new Revit project")
            WrapUpEXRImport()
            Return Result.Failed
        End Try

        Return Result.Succeeded
    End Function

End Class

''' <summary>
''' TrySomeCodeHere only shows a message box.
''' </summary>
Public Class clsLicenseChecking
    Public Sub TrySomeCodeHere()
        MsgBox("Inside code now")
    End Sub
End Class
''' <summary>
''' Orders XYZ points by height first, then by Y, then by X, so that a sort groups points by
''' elevation.
''' </summary>
Public Class XYZHeightComparer
    Implements IComparer(Of XYZ)

    ''sort based on height (z) if the same then sort on y if the same then sort on x
    Public Function Compare(first As XYZ, second As XYZ) As Integer Implements IComparer(Of XYZ).Compare
        ' Coordinates that IsEqual judges equal pass on to the next axis; otherwise a plain
        ' greater-than decides. For (5, 1, 3) against (0, 9, 3) the heights match, Y is 1 against
        ' 9, and the result is -1 without X being looked at.
        If IsEqual(first.Z, second.Z) Then
            If IsEqual(first.Y, second.Y) Then
                If IsEqual(first.X, second.X) Then
                    Compare = 0
                Else
                    Compare = If(first.X > second.X, 1, -1)
                End If
            Else
                Compare = If(first.Y > second.Y, 1, -1)
            End If
        Else
            Compare = If(first.Z > second.Z, 1, -1)
        End If
    End Function
End Class
