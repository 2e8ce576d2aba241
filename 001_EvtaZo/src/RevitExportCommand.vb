' Exports the active Revit project, or the current selection, to an .EXR file as an Autodesk REX
' model. After version, dictionary, level and license checks, it collects all and selected
' elements. It then opens a transaction group and a transaction around a modal options dialog and
' a modal status dialog. Next it asks for an output file name, copies the shared project arrays
' into the model object and saves it. State passes through fields declared outside this class,
' such as FormCancelled, DoRevitSelectedItemsOnly, oForm and sForm, and every return after the
' license check releases the license.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.UI
Imports Autodesk.REX.Framework
Imports System.Windows.Forms

''' <summary>
''' Manual transaction mode means Revit opens no transaction for this command, so Execute starts its
''' own group and transaction below.
''' </summary>
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
<Guid("CB874490-D764-4B85-8A5F-D5C5B9D1107A")>
Public Class RevitExportCommand
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal unused As ElementSet) As Result Implements IExternalCommand.Execute
        Try
            ' These flags live outside the method and persist between runs, so they are reset here
            ' so that a cancel from an earlier run does not end this one.
            SharedFileDefined = False
            FormCancelled = False
            SetRevitApplication(commandData.Application)
            ' Failures up to here return before CheckOnLicense, so no license has to be released.
            If Not CheckMatchingRevitVersion(commandData) Then Return Result.Failed


            If Not InitializeInternationalToEnglishFamilyAndParameterDictionary() Then Return Result.Failed

            InitializeLevel()

            CheckOnLicense()
            If LicenseError() = True Then
                ReleaseLicense()
                Return Result.Failed
            End If

            Dim AutoDeskModel As New S_AutoDeskModel

            AutoDeskModel.Initialize()
            Dim curModelPath = commandData.Application.ActiveUIDocument.Document.PathName

            ' The argument False asks for every project element and True for the current
            ' selection. Nothing signals a failed query, while an empty selection is still valid.
            Dim allElements = RevitDBUtils.GetAllElements(False)
            If allElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Result.Failed
            End If
            Dim selectedElements = RevitDBUtils.GetAllElements(True)
            If selectedElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Result.Failed
            End If
            ' The selection checkbox is enabled only when something is selected; with 0 selected
            ' elements the export must cover the whole project.
            Dim doSelectionOption As Boolean = (selectedElements.Count > 0)

            ' The export defaults to the whole project, and this flag is read later to choose the
            ' status form's elements and the model's SelectedObjectsOnly.
            DoRevitSelectedItemsOnly = False

            Try

                ' The Using block disposes the group on every exit from this block, including the
                ' early returns and exceptions.
                Using revitWork As New TransactionGroup(commandData.Application.ActiveUIDocument.Document)
                    Dim revitWorkStatus As TransactionStatus
                    revitWorkStatus = revitWork.Start("Starting export to .EXR file")
                    If revitWorkStatus <> TransactionStatus.Started Then
                        MsgBox($"ZenleLixXRevit was unable to create a transaction.{vbCrLf}Is the project read only?")
                        ReleaseLicense()
                        revitWork.Dispose()
                        Return Result.Failed
                    End If


                    Dim m_transaction As Transaction = New Transaction(commandData.Application.ActiveUIDocument.Document, "Starting Autodesk REX API")

                    m_transaction.Start()


                    ' display options dialog
                    oForm = New frmOptions
                    oForm.mAllElements = allElements
                    oForm.mSelectedElements = selectedElements
                    oForm.chkSelection.Checked = False
                    oForm.chkSelection.Enabled = doSelectionOption
                    ' ShowDialog blocks until the form closes, so FormCancelled can be tested
                    ' right afterwards.
                    oForm.ShowDialog()
                    oForm.Dispose()

                    'SC-5320: If options dialog is canceled, roll back transaction
                    If FormCancelled Then
                        ReleaseLicense()
                        m_transaction.Dispose()
                        revitWork.Dispose()
                        Return Result.Cancelled
                    End If

                    ' An unsaved project has an empty PathName, so the log goes to the temp
                    ' folder; otherwise it sits beside the model, for example Tower.rvt becomes
                    ' Tower.EXRlog.
                    If curModelPath = "" Then LogFileName = Path.Combine(GetTempPath(), "ZenleLixXRevit.EXRlog") Else LogFileName = Path.ChangeExtension(curModelPath, "EXRlog")
                    OpenLogFile(Nothing, curModelPath, "exported as new ETABS, SAFE, or SAP20000 model")
                    OpenXMLFile()

                    ' display status form
                    sForm = New FrmStatus
                    sForm.mDoingImport = False
                    sForm.mUpdateEtabsModel = False
                    ' The status form processes only the selection when the options dialog chose
                    ' selected items, otherwise every element.
                    sForm.mElements = If(DoRevitSelectedItemsOnly, selectedElements, allElements)
                    sForm.m_AutodeskModel = AutoDeskModel
                    sForm.ShowDialog()
                    sForm.Dispose()

                    ' A cancel at this point comes after the log and XML files were opened, so
                    ' they are written and closed before returning.
                    If FormCancelled Then
                        CloseLogFile()
                        WriteXMLElements()
                        CloseXMLFile()
                        ReleaseLicense()
                        m_transaction.Dispose()
                        Return Result.Cancelled
                    End If
                    ' Force units are converted before the commit so that the change is part of
                    ' the committed transaction.
                    ConvertForceUnitsToKipAndFt()

                    m_transaction.Commit()
                End Using
            Catch ex As Exception
                ' Errors inside the transaction block fail the command before the .EXR file is
                ' chosen. The log and XML files may already be open, so they are closed.
                MsgBox(ex.Message)
                CloseLogFile()
                WriteXMLElements()
                CloseXMLFile()
                ReleaseLicense()
                Return Result.Failed
            End Try

            ' An empty file name means the save dialog was cancelled; by then the transaction is
            ' already committed.
            Dim M_FileName = SetExportEXRDialog(curModelPath)
            If M_FileName = "" Then
                CloseLogFile()
                WriteXMLElements()
                CloseXMLFile()
                ReleaseLicense()
                Return Result.Cancelled
            End If


            ' Populate Basic information for AutoDeskModel

            AutoDeskModel.VersionNo = If(ExportLegacyEXR, 3, 8)
            AutoDeskModel.Version = "2020.0"

            With AutoDeskModel
                .IsRevitModelAvailable = True
                .ModelAvailable = True
                .IsUpdatingETABSModel = False
                .SelectedObjectsOnly = DoRevitSelectedItemsOnly

                ' RevitProjectForceDut is assigned only when the document returns a Units object;
                ' otherwise it keeps the value left after Initialize.
                Dim p = pApplication.ActiveUIDocument.Document.GetUnits
                If p IsNot Nothing Then
                    .RevitProjectForceDut = p.GetFormatOptions(UnitType.UT_Force).DisplayUnits
                End If

                ' Each setter receives a count and the matching shared project array, and the
                ' level setter also takes the force display unit and the document title.
                .SetRevitLevels(NumberRevitProjectLevels, RevitProjectLevels, .RevitProjectForceDut, commandData.Application.ActiveUIDocument.Document.Title)
                .SetRevitLines(NumberRevitProjectLines, RevitProjectLines)
                .SetRevitWalls(NumberRevitProjectWalls, RevitProjectWalls)
                .SetRevitGrids(NumberRevitProjectGrids, RevitProjectGrids)
                .SetRevitFloors(NumberRevitProjectFloors, RevitProjectFloors)
                .SetRevitFootings(NumberRevitProjectFootings, RevitProjectFootings)
                .SetRevitArcs(NumberRevitProjectArcs, RevitProjectArcs)
                .SetRevitMaterials(NumberRevitProjectMaterials, RevitProjectMaterials)
                .SetRevitLoadCases(NumberRevitProjectLoadCases, RevitProjectLoadCases)
                .SetRevitLoadCombos(NumberRevitProjectLoadCombos, RevitProjectLoadCombos)
                .SetRevitPointLoads(NumberRevitProjectPointLoads, RevitProjectPointLoads)
                .SetRevitLineLoads(NumberRevitProjectLineLoads, RevitProjectLineLoads)
                .SetRevitAreaLoads(NumberRevitProjectAreaLoads, RevitProjectAreaLoads)

            End With

            ' The legacy flag picks the file format here and also chose VersionNo 3 instead of 8
            ' above.
            SaveAutoDeskModel(AutoDeskModel, M_FileName, ExportLegacyEXR)

            ' Clean up log and xml files
            CloseLogFile()
            WriteXMLElements()
            CloseXMLFile()

            ReleaseLicense()

            Return Result.Succeeded
        Catch ex As Exception
            ' The outer handler catches errors outside the inner transaction block, such as a
            ' failed save, and performs the same file and license cleanup.
            OverAllGlobalError(ex, "create new ETABS SAFE or SAP2000 model")
            CloseLogFile()
            WriteXMLElements()
            CloseXMLFile()
            ReleaseLicense()

            Return Result.Failed

        End Try

    End Function

End Class
