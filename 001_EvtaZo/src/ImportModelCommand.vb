' Revit external command that reads a model file chosen by the user and updates the open project
' from it. After setup and license checks it resolves the shared parameters file and opens the
' model, log and XML files, then works inside one transaction group. A first transaction adds
' materials and floor and wall sections and sorts frame sections, an update dialog edits the type
' mappings, an optional second transaction adds frame sections, and a status dialog runs with
' mDoingImport set. Module-level globals carry the cancel flag and type mappings between steps,
' and every exit after the model file opens calls WrapUpEXRImport.
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Threading.Thread
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.Attributes

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)> _
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<System.Runtime.InteropServices.GuidAttribute("ECC8D01F-5175-4b9e-85BB-F7290E639050")> _
Public Class ImportModelCommand
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal unused As ElementSet) As Result Implements IExternalCommand.Execute

        Try

            RevitDBUtils.SharedFileDefined = False

            FormCancelled = False

            SetRevitApplication(commandData.Application)

            If Not CheckMatchingRevitVersion(commandData) Then
                'Message to user given in CheckMatchingRevitVersion
                'Untested function.  We should never get to it.
                Return Result.Failed
            End If

            If Not InitializeInternationalToEnglishFamilyAndParameterDictionary() Then
                'Untested function.  We should never get to it.
                Return Result.Failed
            End If

            'Find out if licensed and retrieve user level
            InitializeLevel()
            CheckOnLicense()
            If LicenseError() Then
                ReleaseLicense()
                Return Result.Failed
            End If

            DoRevitSelectedItemsOnly = False

            Dim sEXRFileName As String = commandData.Application.ActiveUIDocument.Document.PathName

            'Get all selected elements in the project
            Dim selectedElements As ICollection(Of ElementId) = GetAllElements(True)
            If selectedElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Result.Failed
            End If

            Dim EXR3D_Name As String = ImportEXRDialog(sEXRFileName)

            If EXR3D_Name = "" Then
                ReleaseLicense()
                Return Result.Cancelled
            End If

            ' The name is built by dropping the chosen path's last four characters and appending a
            ' suffix with no separator, e.g. C:\M\Tower.EXR becomes
            ' C:\M\TowerSharedParametersFile.txt; names of four characters or fewer fall back to
            ' the DLL folder.
            If Len(EXR3D_Name) > 4 Then
                SharedParametersFileName = Mid(EXR3D_Name, 1, Len(EXR3D_Name) - 4) + "SharedParametersFile.txt"
            Else
                SharedParametersFileName = GetThisDLLPath() + "\SharedParametersFile.txt"
            End If

            ' A shared parameters file already configured in Revit takes precedence, but only if
            ' that file exists on disk.
            If Not String.IsNullOrEmpty(commandData.Application.Application.SharedParametersFilename) _
                   AndAlso System.IO.File.Exists(commandData.Application.Application.SharedParametersFilename) Then
                SharedParametersFileName = commandData.Application.Application.SharedParametersFilename
            End If


            Dim AutoDeskModel As S_AutoDeskModel = Nothing

            ' A model that fails to open counts as a cancel, and this happens before the log is
            ' opened, so only the license is released.
            If Not OpenAutoDeskModel(AutoDeskModel, EXR3D_Name) Then
                ReleaseLicense()
                Return Result.Cancelled
            End If

            If sEXRFileName = "" Then
                LogFileName = System.IO.Path.Combine(GetTempPath(), "ZenleLixXRevit.EXRlog")
            Else
                LogFileName = System.IO.Path.ChangeExtension(sEXRFileName, "EXRlog")
            End If

            OpenLogFile(AutoDeskModel, EXR3D_Name, "imported to update Revit project")

            OpenXMLFile()

            Using group As TransactionGroup = New TransactionGroup(commandData.Application.ActiveUIDocument.Document)

                Dim msg As String = "Import from ETABS SAFE or SAP2000 to update Revit Project..."
                If group.Start(msg) <> TransactionStatus.Started Then
                    MsgBox("ZenleLixXRevit was unable to create a transaction." + vbNewLine + "Is the project read only?")
                    WrapUpEXRImport()
                    group.Dispose()
                    Return Result.Cancelled
                End If

                ' The status window is shown modeless and Refresh forces it to repaint at once,
                ' since this thread keeps working without returning to the message loop.
                StatusForm = New ETABsExportNewModelForm()
                StatusForm.Text = msg
                StatusForm.Show()
                StatusForm.BringToFront()
                StatusForm.lbl.Text = "Initializing..."
                StatusForm.Refresh()

                If Not ImportInitialize(AutoDeskModel) Then
                    WrapUpEXRImport()
                    group.Dispose()
                    Return Result.Failed
                End If

                ' Since the caption was set from msg, this yields the group title with 1/2
                ' appended, naming the first of the group's two transactions.
                msg = StatusForm.Text
                msg = msg + "1/2"
                Dim t As Transaction = New Transaction(commandData.Application.ActiveUIDocument.Document, msg)
                t.Start()

                If Not CreateSharedparameterFile() Then
                    If MsgBox("ZenleLixXRevit was unable to create a shared parameters file." + vbNewLine + "This file is required for subseqent incremental imports." + vbNewLine + "Proceed anyway?", vbYesNo) = vbNo Then
                        t.Dispose()
                        group.Dispose()
                        WrapUpEXRImport()
                        Return Result.Cancelled
                    End If
                End If
                ' Each XMLMainElementAdd call marks a numbered step, 1 to 4, in the XML output
                ' ahead of the matching work: materials, floor sections, wall sections, frame
                ' sections.
                XMLMainElementAdd("Add-New-Material", "1", 0, Nothing, Nothing)
                ImportAddZENLELIXMaterial(AutoDeskModel, False)

                XMLMainElementAdd("Add-New-FloorSection", "2", 0, Nothing, Nothing)

                ImportGetZENLELIXFloorSections(AutoDeskModel, True)
                ImportGetZENLELIXFloorCompositeDecks(AutoDeskModel)
                XMLMainElementAdd("Add-New-WallSection", "3", 0, Nothing, Nothing)
                ImportGetZENLELIXWallSections(AutoDeskModel, True)
                XMLMainElementAdd("Add-New-FrameSection", "4", 0, Nothing, Nothing)
                'rvtSection
                Dim SortedColumnSection = New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim SortedBeamSection = New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim SortedBraceSection = New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim SortedPrecastSection = New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)

                ImportGetZENLELIXSections(AutoDeskModel, SortedColumnSection, SortedBeamSection, SortedBraceSection, SortedPrecastSection)
                ' Committing here lets the element list collected next include what this
                ' transaction added.
                t.Commit()

                Dim allElements As ICollection(Of ElementId) = RevitDBUtils.GetAllElements(False)


                StatusForm.Close()

                Dim uForm = New frmUpdate()
                uForm.m_AutoDeskModel = AutoDeskModel
                uForm.mAddingEtabsModelAsNewRevitModel = False
                uForm.Text = "Import to Update Existing Revit Project from ETABS or SAFE"
                uForm.mAllElements = allElements
                uForm.mSelectedElements = selectedElements

                uForm.mSelectedColumnTypes = SelectedColumnTypes
                uForm.mSelectedBeamTypes = SelectedBeamTypes
                uForm.mSelectedBraceTypes = SelectedBraceTypes

                uForm.mSelectedPrecastSlabBeamTypes = SelectedPrecastSlabBeamTypes

                uForm.ShowDialog()

                ' A cancel here rolls the whole group back, including the first transaction
                ' although it was committed; t itself is already committed, so disposing it
                ' changes nothing.
                If FormCancelled Then

                    t.Dispose()
                    group.Dispose()
                    WrapUpEXRImport()
                    Return Result.Cancelled
                End If

                ' New dictionaries copy the dialog's mappings with case-insensitive keys; the copy
                ' throws if two keys differ only in case.
                SelectedColumnTypes = New SortedDictionary(Of String, PairStrings)(uForm.mSelectedColumnTypes, StringComparer.OrdinalIgnoreCase)
                SelectedBeamTypes = New SortedDictionary(Of String, PairStrings)(uForm.mSelectedBeamTypes, StringComparer.OrdinalIgnoreCase)
                SelectedBraceTypes = New SortedDictionary(Of String, PairStrings)(uForm.mSelectedBraceTypes, StringComparer.OrdinalIgnoreCase)

                SelectedPrecastSlabBeamTypes = New SortedDictionary(Of String, PairStrings)(uForm.mSelectedPrecastSlabBeamTypes, StringComparer.OrdinalIgnoreCase)

                XMLMainElementAdd("Add-New-FrameSection", "4", 0, Nothing, Nothing)

                ' Frame sections held in the sorted dictionaries are added only when ImportFrames
                ' is set, in their own transaction.
                If ImportFrames Then
                    msg = "Add-New-FrameSection"
                    t = New Transaction(commandData.Application.ActiveUIDocument.Document, msg)
                    t.Start()

                    'Import frame sections
                    ImportAddZENLELIXSections(SortedColumnSection, SortedBeamSection, SortedBraceSection, SortedPrecastSection)
                    t.Commit()
                End If

                sForm = New FrmStatus()
                sForm.mDoingImport = True
                sForm.mUpdateEtabsModel = False
                ' The selected-only flag was cleared at the start of this method, so Nothing is
                ' passed unless something has set the flag since then.
                sForm.mElements = If(DoRevitSelectedItemsOnly, selectedElements, Nothing)
                sForm.m_AutodeskModel = AutoDeskModel


                sForm.ShowDialog()
                sForm.Dispose()

                ' The group is committed before FormCancelled is checked, so work done by the
                ' status run is kept even when it reports a cancel; only the returned result
                ' changes, and disposing a committed group does nothing more.
                group.Commit()
                WrapUpEXRImport()


                If FormCancelled Then
                    group.Dispose()
                    Return Result.Cancelled
                End If
            End Using
            GC.Collect()
            GC.WaitForPendingFinalizers()

            Return Result.Succeeded

        Catch ex As Exception

            ' Leaving the Using block on an exception disposes any open group, rolling it back;
            ' WrapUpEXRImport then runs whether or not the log and XML files were opened.
            OverAllGlobalError(ex, "update Revit project from ETABS SAFE or SAP2000 model")
            WrapUpEXRImport()

            Return Result.Succeeded

        End Try

    End Function

End Class
