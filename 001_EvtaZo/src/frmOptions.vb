Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB

''' <summary>
''' Export options: which objects go to the .EXR file, selected items only, legacy file version.
''' </summary>
Friend Class frmOptions
    Inherits System.Windows.Forms.Form

    Friend mAllElements As ICollection(Of ElementId)
    Friend mSelectedElements As ICollection(Of ElementId)

    Friend WithEvents gbxObjects As System.Windows.Forms.GroupBox
    Friend WithEvents chkWalls As System.Windows.Forms.CheckBox
    Friend WithEvents chkWallReinforcements As System.Windows.Forms.CheckBox
    Friend WithEvents chkGrids As System.Windows.Forms.CheckBox
    Friend WithEvents chkFrames As System.Windows.Forms.CheckBox
    Friend WithEvents chkFrameReinforcements As System.Windows.Forms.CheckBox
    Friend WithEvents chkFloors As System.Windows.Forms.CheckBox
    Friend WithEvents chkFloorReinforcements As System.Windows.Forms.CheckBox
    Friend WithEvents chkFootings As System.Windows.Forms.CheckBox
    Friend WithEvents chkLoadCombos As System.Windows.Forms.CheckBox
    Friend WithEvents chkPointLoads As System.Windows.Forms.CheckBox
    Friend WithEvents chkLineLoads As System.Windows.Forms.CheckBox
    Friend WithEvents chkAreaLoads As System.Windows.Forms.CheckBox
    Friend WithEvents chkSelection As System.Windows.Forms.CheckBox
    Friend WithEvents chkLegacy As System.Windows.Forms.CheckBox
    Friend WithEvents lblCount As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.gbxObjects = New System.Windows.Forms.GroupBox()
        Me.chkWalls = NewCheck("Walls", 0)
        Me.chkWallReinforcements = NewCheck("Wall reinforcement", 1)
        Me.chkFrames = NewCheck("Frames", 2)
        Me.chkFrameReinforcements = NewCheck("Frame reinforcement", 3)
        Me.chkFloors = NewCheck("Floors", 4)
        Me.chkFloorReinforcements = NewCheck("Floor reinforcement", 5)
        Me.chkGrids = NewCheck("Grids", 6)
        Me.chkFootings = NewCheck("Footings", 7)
        Me.chkLoadCombos = NewCheck("Load combinations", 8)
        Me.chkPointLoads = NewCheck("Point loads", 9)
        Me.chkLineLoads = NewCheck("Line loads", 10)
        Me.chkAreaLoads = NewCheck("Area loads", 11)
        Me.chkSelection = New System.Windows.Forms.CheckBox()
        Me.chkLegacy = New System.Windows.Forms.CheckBox()
        Me.lblCount = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.gbxObjects.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbxObjects
        '
        Me.gbxObjects.Controls.AddRange(New System.Windows.Forms.Control() {Me.chkWalls, Me.chkWallReinforcements, Me.chkFrames, Me.chkFrameReinforcements, Me.chkFloors, Me.chkFloorReinforcements, Me.chkGrids, Me.chkFootings, Me.chkLoadCombos, Me.chkPointLoads, Me.chkLineLoads, Me.chkAreaLoads})
        Me.gbxObjects.Location = New System.Drawing.Point(12, 12)
        Me.gbxObjects.Name = "gbxObjects"
        Me.gbxObjects.Size = New System.Drawing.Size(360, 176)
        Me.gbxObjects.TabIndex = 0
        Me.gbxObjects.Text = "Export Objects"
        '
        'chkSelection
        '
        Me.chkSelection.Location = New System.Drawing.Point(12, 196)
        Me.chkSelection.Name = "chkSelection"
        Me.chkSelection.Size = New System.Drawing.Size(220, 22)
        Me.chkSelection.TabIndex = 1
        Me.chkSelection.Text = "Selected items only"
        '
        'lblCount
        '
        Me.lblCount.Location = New System.Drawing.Point(238, 199)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(134, 18)
        Me.lblCount.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'chkLegacy
        '
        Me.chkLegacy.Location = New System.Drawing.Point(12, 222)
        Me.chkLegacy.Name = "chkLegacy"
        Me.chkLegacy.Size = New System.Drawing.Size(360, 22)
        Me.chkLegacy.TabIndex = 2
        Me.chkLegacy.Text = "Legacy .EXR file (version 3)"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(216, 256)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(297, 256)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        '
        'frmOptions
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(384, 293)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.gbxObjects, Me.chkSelection, Me.lblCount, Me.chkLegacy, Me.btnOK, Me.btnCancel})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOptions"
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "Export to New ETABS SAFE or SAP2000 Model"
        Me.gbxObjects.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' A checked box in the two-column grid of gbxObjects, at position i.
    ''' </summary>
    Private Function NewCheck(ByVal text As String, ByVal i As Integer) As System.Windows.Forms.CheckBox
        Dim chk As New System.Windows.Forms.CheckBox()
        chk.Location = New System.Drawing.Point(12 + (i Mod 2) * 172, 20 + (i \ 2) * 25)
        chk.Size = New System.Drawing.Size(168, 22)
        chk.TabIndex = i
        chk.Text = text
        chk.Checked = True
        Return chk
    End Function

    Private Sub frmOptions_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Closing the dialog any way but OK counts as a cancel.
        SetFormCancelled(True)
        ShowCount()
    End Sub

    Private Sub chkSelection_CheckedChanged(sender As Object, e As EventArgs) Handles chkSelection.CheckedChanged
        ShowCount()
    End Sub

    Private Sub ShowCount()
        Dim elements = If(chkSelection.Checked, mSelectedElements, mAllElements)
        lblCount.Text = elements.Count & " elements"
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ExportWalls = chkWalls.Checked
        ExportWallReinforcements = chkWallReinforcements.Checked
        ExportGrids = chkGrids.Checked
        ExportFrames = chkFrames.Checked
        ExportFrameReinforcements = chkFrameReinforcements.Checked
        ExportFloors = chkFloors.Checked
        ExportFloorReinforcements = chkFloorReinforcements.Checked
        ExportFootings = chkFootings.Checked
        ExportLoadCombos = chkLoadCombos.Checked
        ExportPointLoads = chkPointLoads.Checked
        ExportLineLoads = chkLineLoads.Checked
        ExportAreaLoads = chkAreaLoads.Checked
        DoRevitSelectedItemsOnly = chkSelection.Checked
        ExportLegacyEXR = chkLegacy.Checked
        DoFormOK(Me)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        SetFormCancelled(True)
        Me.Close()
    End Sub

End Class
