' Revit external command that collects project elements and saves them to a model file used to
' update an existing analysis model. After version, name-dictionary and license checks it gathers
' all and selected element ids, then runs an options dialog and a status dialog inside a
' transaction group. It then asks for an output file name, copies the module-level project
' collections into the model and saves it. Steps pass state through module-level globals such as
' FormCancelled and DoRevitSelectedItemsOnly.
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.Attributes

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)> _
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<System.Runtime.InteropServices.GuidAttribute("C3BC807D-0BEA-4971-B69B-B49796120995")> _
Public Class ExportModelCommand
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal unused As ElementSet) As Result Implements IExternalCommand.Execute

        Try

            ' Module-level flags keep their values between command runs, so they are cleared
            ' before use; FormCancelled is read after each dialog closes to tell a cancel from a
            ' normal close.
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

            Dim AutoDeskModel As S_AutoDeskModel
            AutoDeskModel.Initialize()

            Dim sEXRFileName As String = commandData.Application.ActiveUIDocument.Document.PathName

            'Get all elements in the project
            Dim allElements As ICollection(Of ElementId) = RevitDBUtils.GetAllElements(False)
            If allElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Result.Failed
            End If

            'Get all selected elements in the project
            Dim selectedElements As ICollection(Of ElementId) = RevitDBUtils.GetAllElements(True)
            If selectedElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Result.Failed
            End If

            ' An empty selection leaves the selected-only flag False and the checkbox disabled; a
            ' non-empty one pre-checks the box but lets the user clear it.
            Dim doSelected As Boolean = (selectedElements.Count > 0)

            DoRevitSelectedItemsOnly = doSelected

            Try

                Using group = New TransactionGroup(commandData.Application.ActiveUIDocument.Document)

                    If group.Start("Starting export to .EXR file") <> TransactionStatus.Started Then
                        MsgBox("ZenleLixXRevit was unable to create a transaction." + vbNewLine + "Is the project read only?")
                        ReleaseLicense()
                        Return Result.Failed
                    End If

                    Dim t As Transaction = New Transaction(commandData.Application.ActiveUIDocument.Document, "Starting Autodesk REX API")
                    t.Start()

                    'Open the options form after transaction has been started
                    oForm = New frmOptions
                    oForm.Text = "Export to Update Existing ETABS SAFE or SAP2000 Model"
                    oForm.mAllElements = allElements
                    oForm.mSelectedElements = selectedElements
                    oForm.chkSelection.Checked = DoRevitSelectedItemsOnly
                    oForm.chkSelection.Enabled = doSelected
                    oForm.ShowDialog()
                    oForm.Dispose()

                    ' This cancel comes before any log or XML file exists, so only the license is
                    ' released; disposing the started transaction uncommitted rolls it back.
                    If FormCancelled Then
                        ReleaseLicense()
                        t.Dispose()
                        group.Dispose()
                        Return Result.Cancelled
                    End If

                    ' Example: a project saved as C:\Jobs\Tower.rvt logs to C:\Jobs\Tower.EXRlog,
                    ' while an unsaved project, whose PathName is empty, logs to a fixed name in
                    ' the temp folder.
                    If sEXRFileName = "" Then
                        LogFileName = System.IO.Path.Combine(GetTempPath(), "ZenleLixXRevit.EXRlog")
                    Else
                        LogFileName = System.IO.Path.ChangeExtension(sEXRFileName, "EXRlog")
                    End If
                    OpenLogFile(Nothing, sEXRFileName, "exported to update ETABS, SAFE, or SAP20000 model")
                    OpenXMLFile()

                    sForm = New FrmStatus()
                    sForm.mDoingImport = False
                    sForm.mUpdateEtabsModel = True
                    ' The status run gets the selection if the selected-only flag is still set
                    ' after the options dialog, otherwise every collected element.
                    sForm.mElements = If(DoRevitSelectedItemsOnly, selectedElements, allElements)
                    sForm.m_AutodeskModel = AutoDeskModel
                    sForm.Text = "Export to Update Existing ETABS SAFE or SAP2000 Model"
                    sForm.ShowDialog()
                    sForm.Dispose()


                    If FormCancelled Then
                        CloseLogFile()
                        WriteXMLElements()
                        CloseXMLFile()
                        ReleaseLicense()
                        t.Dispose()
                        group.Dispose()
                        Return Result.Cancelled
                    End If

                    ConvertForceUnitsToKipAndFt()

                    ' Only the inner transaction is committed; the group never is, so disposing it
                    ' at End Using rolls the whole group back, undoing in the document whatever
                    ' the transaction changed, while values already gathered in memory remain for
                    ' the save below.
                    t.Commit()

                End Using 'End of transaction group
            Catch ex As Exception
                MsgBox(ex.Message)
                CloseLogFile()
                WriteXMLElements()
                CloseXMLFile()
                ReleaseLicense()
                Return Result.Failed
            End Try

            ' An empty name from the save dialog means the user cancelled.
            Dim sFileName As String = SetExportEXRDialog(sEXRFileName)

            If sFileName = "" Then
                CloseLogFile()
                WriteXMLElements()
                CloseXMLFile()
                ReleaseLicense()
                Return Result.Cancelled
            End If

            AutoDeskModel.VersionNo = If(ExportLegacyEXR, 3, 8)
            AutoDeskModel.Version = "2020.0"
            AutoDeskModel.IsRevitModelAvailable = True
            AutoDeskModel.ModelAvailable = True
            AutoDeskModel.IsUpdatingETABSModel = True
            ' CBool turns -1 into True and 0 into False, so this stores the selected-only flag
            ' unchanged.
            AutoDeskModel.SelectedObjectsOnly = CBool(If(DoRevitSelectedItemsOnly, -1, 0))

            ' Force display units are stored only when the document returns a Units object; the
            ' stored value is then passed to SetRevitLevels along with the project title.
            Dim Units = pApplication.ActiveUIDocument.Document.GetUnits()
            If (Units IsNot Nothing) Then
                AutoDeskModel.RevitProjectForceDut = Units.GetFormatOptions(UnitType.UT_Force).DisplayUnits
            End If
            Dim projectTitle As String = commandData.Application.ActiveUIDocument.Document.Title

            ' Each call copies a count and its collection from the module-level project data into
            ' the model, and all of them must run before SaveAutoDeskModel writes it.
            AutoDeskModel.SetRevitLevels(NumberRevitProjectLevels, RevitProjectLevels, AutoDeskModel.RevitProjectForceDut, projectTitle)
            AutoDeskModel.SetRevitLines(NumberRevitProjectLines, RevitProjectLines)
            AutoDeskModel.SetRevitWalls(NumberRevitProjectWalls, RevitProjectWalls)
            AutoDeskModel.SetRevitGrids(NumberRevitProjectGrids, RevitProjectGrids)

            AutoDeskModel.SetRevitFloors(NumberRevitProjectFloors, RevitProjectFloors)
            AutoDeskModel.SetRevitFootings(NumberRevitProjectFootings, RevitProjectFootings)
            AutoDeskModel.SetRevitArcs(NumberRevitProjectArcs, RevitProjectArcs)
            AutoDeskModel.SetRevitMaterials(NumberRevitProjectMaterials, RevitProjectMaterials)
            AutoDeskModel.SetRevitLoadCases(NumberRevitProjectLoadCases, RevitProjectLoadCases)
            AutoDeskModel.SetRevitLoadCombos(NumberRevitProjectLoadCombos, RevitProjectLoadCombos)
            AutoDeskModel.SetRevitPointLoads(NumberRevitProjectPointLoads, RevitProjectPointLoads)
            AutoDeskModel.SetRevitLineLoads(NumberRevitProjectLineLoads, RevitProjectLineLoads)
            AutoDeskModel.SetRevitAreaLoads(NumberRevitProjectAreaLoads, RevitProjectAreaLoads)

            SaveAutoDeskModel(AutoDeskModel, sFileName, ExportLegacyEXR)

            ' Cleanup order on every exit after the log opens: close the log, write the collected
            ' XML elements, close the XML file, then release the license.
            CloseLogFile()
            WriteXMLElements()
            CloseXMLFile()

            ReleaseLicense()

            Return Result.Succeeded

        Catch ex As Exception

            OverAllGlobalError(ex, "update ETABS SAFE or SAP2000 model")

            CloseLogFile()
            WriteXMLElements()
            CloseXMLFile()

            ReleaseLicense()

            Return Result.Failed

        End Try

    End Function

End Class
