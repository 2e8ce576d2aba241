Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

''' <summary>
''' Progress dialog that runs the export (counting and filling the model data) or the import
''' update when shown, writing progress into lstActivity, and closes itself when done.
''' </summary>
Friend Class FrmStatus
    Inherits System.Windows.Forms.Form

    Friend mDoingImport As Boolean
    Friend mUpdateEtabsModel As Boolean
    Friend mElements As ICollection(Of ElementId)
    Friend m_AutodeskModel As S_AutoDeskModel

    Friend WithEvents lstActivity As System.Windows.Forms.ListBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Private mBusy As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lstActivity = New System.Windows.Forms.ListBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lstActivity
        '
        Me.lstActivity.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        Me.lstActivity.IntegralHeight = False
        Me.lstActivity.Location = New System.Drawing.Point(12, 12)
        Me.lstActivity.Name = "lstActivity"
        Me.lstActivity.Size = New System.Drawing.Size(460, 360)
        Me.lstActivity.TabIndex = 0
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType(AnchorStyles.Bottom Or AnchorStyles.Right, AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(397, 382)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        '
        'FrmStatus
        '
        Me.CancelButton = Me.btnCancel
        ' Text before ClientSize: Mono sizes a form without control box by its caption.
        Me.Text = "Status"
        Me.ClientSize = New System.Drawing.Size(484, 419)
        Me.ControlBox = False
        Me.Controls.Add(Me.lstActivity)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.Name = "FrmStatus"
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
    End Sub

    Private Sub FrmStatus_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        mBusy = True
        Me.Refresh()
        If mDoingImport Then
            UpDateDataToRevitApplication(m_AutodeskModel)
        Else
            ' FindNumberOfEntities writes its progress into row 1.
            lstActivity.Items.Add("Counting entities...")
            lstActivity.Items.Add("")
            Dim nOpenings, nColumns, nBeams, nBraces As Integer
            FindNumberOfEntities(mElements, MaxRevitLevels, MaxRevitGrids, MaxRevitWalls, MaxRevitWallReinforcements, MaxRevitFloors, MaxRevitFloorReinforcements, nOpenings, MaxRevitLines, MaxRevitFrameReinforcements, nColumns, nBeams, nBraces, MaxRevitFootings, MaxRevitLoadCases, MaxRevitLoadCombos, MaxRevitPointLoads, MaxRevitLineLoads, MaxRevitAreaLoads, MaxRevitMaterials)
            ' Openings are stored among the floors (ExportOneOpening), so the floors get room for them.
            MaxRevitFloors += nOpenings
            ' A selection without levels or load cases gets all of the project's (see the end of
            ' FillDataFromRevitApplication), so room is made for them.
            If DoRevitSelectedItemsOnly And Not mUpdateEtabsModel Then
                If MaxRevitLevels = 0 Then MaxRevitLevels = RevitDBUtils.GetElementsOfClass(GetType(Level), False).Count
                If MaxRevitLoadCases = 0 Then MaxRevitLoadCases = RevitDBUtils.GetElementsOfClass(GetType(LoadCase), False).Count
            End If
            FillDataFromRevitApplication(m_AutodeskModel, mElements, mUpdateEtabsModel)
        End If
        mBusy = False
        If GetFormCancelled() Then
            Me.Close()
        Else
            DoFormOK(Me)
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' While the work runs it stops at its next check of FormCancelled and the form then closes.
        SetFormCancelled(True)
        If Not mBusy Then Me.Close()
    End Sub

End Class
