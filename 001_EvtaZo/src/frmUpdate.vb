Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB

''' <summary>
''' Import options: which objects to import or update, selected items only, and the family and
''' type each frame section of the model maps to.
''' </summary>
Friend Class frmUpdate
    Inherits System.Windows.Forms.Form

    Friend m_AutoDeskModel As S_AutoDeskModel
    Friend mAddingEtabsModelAsNewRevitModel As Boolean
    Friend mAllElements As ICollection(Of ElementId)
    Friend mSelectedElements As ICollection(Of ElementId)
    Friend mSelectedColumnTypes As SortedDictionary(Of String, PairStrings)
    Friend mSelectedBeamTypes As SortedDictionary(Of String, PairStrings)
    Friend mSelectedBraceTypes As SortedDictionary(Of String, PairStrings)
    Friend mSelectedPrecastSlabBeamTypes As SortedDictionary(Of String, PairStrings)

    Friend WithEvents gbxObjects As System.Windows.Forms.GroupBox
    Friend WithEvents chkWalls As System.Windows.Forms.CheckBox
    Friend WithEvents chkGrids As System.Windows.Forms.CheckBox
    Friend WithEvents chkFrames As System.Windows.Forms.CheckBox
    Friend WithEvents chkFloors As System.Windows.Forms.CheckBox
    Friend WithEvents chkOpenings As System.Windows.Forms.CheckBox
    Friend WithEvents chkLoadCombos As System.Windows.Forms.CheckBox
    Friend WithEvents chkPointLoads As System.Windows.Forms.CheckBox
    Friend WithEvents chkLineLoads As System.Windows.Forms.CheckBox
    Friend WithEvents chkAreaLoads As System.Windows.Forms.CheckBox
    Friend WithEvents gbxUpdate As System.Windows.Forms.GroupBox
    Friend WithEvents chkGeometry As System.Windows.Forms.CheckBox
    Friend WithEvents chkDesigns As System.Windows.Forms.CheckBox
    Friend WithEvents chkSelection As System.Windows.Forms.CheckBox
    Friend WithEvents lblTypes As System.Windows.Forms.Label
    Friend WithEvents lvwTypes As System.Windows.Forms.ListView
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.gbxObjects = New System.Windows.Forms.GroupBox()
        Me.chkWalls = NewCheck("Walls", 0)
        Me.chkGrids = NewCheck("Grids", 1)
        Me.chkFrames = NewCheck("Frames", 2)
        Me.chkFloors = NewCheck("Floors", 3)
        Me.chkOpenings = NewCheck("Openings", 4)
        Me.chkLoadCombos = NewCheck("Load combinations", 5)
        Me.chkPointLoads = NewCheck("Point loads", 6)
        Me.chkLineLoads = NewCheck("Line loads", 7)
        Me.chkAreaLoads = NewCheck("Area loads", 8)
        Me.gbxUpdate = New System.Windows.Forms.GroupBox()
        Me.chkGeometry = NewCheck("Locations and releases", 0)
        Me.chkDesigns = NewCheck("Designs and magnitudes", 1)
        Me.chkSelection = New System.Windows.Forms.CheckBox()
        Me.lblTypes = New System.Windows.Forms.Label()
        Me.lvwTypes = New System.Windows.Forms.ListView()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.gbxObjects.SuspendLayout()
        Me.gbxUpdate.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbxObjects
        '
        Me.gbxObjects.Controls.AddRange(New System.Windows.Forms.Control() {Me.chkWalls, Me.chkGrids, Me.chkFrames, Me.chkFloors, Me.chkOpenings, Me.chkLoadCombos, Me.chkPointLoads, Me.chkLineLoads, Me.chkAreaLoads})
        Me.gbxObjects.Location = New System.Drawing.Point(12, 12)
        Me.gbxObjects.Name = "gbxObjects"
        Me.gbxObjects.Size = New System.Drawing.Size(196, 250)
        Me.gbxObjects.TabIndex = 0
        Me.gbxObjects.Text = "Import Objects"
        '
        'gbxUpdate
        '
        Me.gbxUpdate.Controls.AddRange(New System.Windows.Forms.Control() {Me.chkGeometry, Me.chkDesigns})
        Me.gbxUpdate.Location = New System.Drawing.Point(12, 268)
        Me.gbxUpdate.Name = "gbxUpdate"
        Me.gbxUpdate.Size = New System.Drawing.Size(196, 75)
        Me.gbxUpdate.TabIndex = 1
        Me.gbxUpdate.Text = "Update"
        '
        'chkSelection
        '
        Me.chkSelection.Location = New System.Drawing.Point(12, 349)
        Me.chkSelection.Name = "chkSelection"
        Me.chkSelection.Size = New System.Drawing.Size(196, 22)
        Me.chkSelection.TabIndex = 2
        Me.chkSelection.Text = "Selected items only"
        '
        'lblTypes
        '
        Me.lblTypes.Location = New System.Drawing.Point(220, 12)
        Me.lblTypes.Name = "lblTypes"
        Me.lblTypes.Size = New System.Drawing.Size(528, 18)
        Me.lblTypes.Text = "Frame sections and the Revit family types they map to:"
        '
        'lvwTypes
        '
        Me.lvwTypes.Columns.Add("Section", 100)
        Me.lvwTypes.Columns.Add("Member", 56)
        Me.lvwTypes.Columns.Add("Family", 200)
        Me.lvwTypes.Columns.Add("Type", 96)
        Me.lvwTypes.Columns.Add("Source", 64)
        Me.lvwTypes.FullRowSelect = True
        Me.lvwTypes.Location = New System.Drawing.Point(220, 32)
        Me.lvwTypes.Name = "lvwTypes"
        Me.lvwTypes.Size = New System.Drawing.Size(528, 339)
        Me.lvwTypes.TabIndex = 3
        Me.lvwTypes.View = System.Windows.Forms.View.Details
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(592, 383)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(673, 383)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        '
        'frmUpdate
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(760, 420)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.gbxObjects, Me.gbxUpdate, Me.chkSelection, Me.lblTypes, Me.lvwTypes, Me.btnOK, Me.btnCancel})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdate"
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "Import from ETABS SAFE or SAP2000"
        Me.gbxObjects.ResumeLayout(False)
        Me.gbxUpdate.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' A checked box at row i of a group box.
    ''' </summary>
    Private Function NewCheck(ByVal text As String, ByVal i As Integer) As System.Windows.Forms.CheckBox
        Dim chk As New System.Windows.Forms.CheckBox()
        chk.Location = New System.Drawing.Point(12, 20 + i * 25)
        chk.Size = New System.Drawing.Size(178, 22)
        chk.TabIndex = i
        chk.Text = text
        chk.Checked = True
        Return chk
    End Function

    Private Sub frmUpdate_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Closing the dialog any way but OK counts as a cancel.
        SetFormCancelled(True)
        ' A new project has nothing to update: geometry and designs stay checked.
        gbxUpdate.Visible = Not mAddingEtabsModelAsNewRevitModel
        chkSelection.Enabled = mSelectedElements.Count > 0
        ' Defaults go into copies; the caller reads them back only after OK.
        mSelectedColumnTypes = CopyTypes(mSelectedColumnTypes)
        mSelectedBeamTypes = CopyTypes(mSelectedBeamTypes)
        mSelectedBraceTypes = CopyTypes(mSelectedBraceTypes)
        mSelectedPrecastSlabBeamTypes = CopyTypes(mSelectedPrecastSlabBeamTypes)
        FillDefaultTypes()
    End Sub

    ''' <summary>
    ''' A copy keyed like the caller's; Nothing (no precast slabs in a new project) stays Nothing.
    ''' </summary>
    Private Function CopyTypes(ByVal types As SortedDictionary(Of String, PairStrings)) As SortedDictionary(Of String, PairStrings)
        If types Is Nothing Then Return Nothing
        Return New SortedDictionary(Of String, PairStrings)(types, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Gives every frame section of the model (and precast slab section, when asked for) that has no
    ''' family type yet a default one, and lists the mapping. The project's types and the library's
    ''' families are those ImportInitialize gathered.
    ''' </summary>
    Private Sub FillDefaultTypes()
        Dim sources As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 1 To m_AutoDeskModel.NumberRevitLines
            Dim sect As rvtSection = m_AutoDeskModel.RevitLines(i).Section
            Select Case CInt(m_AutoDeskModel.RevitLines(i).LineType)
                Case modVer3.eRevitFrameType.COLUMN
                    AddDefaultType(mSelectedColumnTypes, sect, ProjectColumnFamilyTypesByFamily, ColumnFamilyFilenames, sources, "C")
                Case modVer3.eRevitFrameType.BEAM
                    AddDefaultType(mSelectedBeamTypes, sect, ProjectFramingFamilyTypesByFamily, FramingFamilyFilenames, sources, "B")
                Case modVer3.eRevitFrameType.BRACE
                    AddDefaultType(mSelectedBraceTypes, sect, ProjectFramingFamilyTypesByFamily, FramingFamilyFilenames, sources, "R")
            End Select
        Next
        If mSelectedPrecastSlabBeamTypes IsNot Nothing Then
            ' Precast slabs are floors of the model placed as framing members.
            For i As Integer = 1 To m_AutoDeskModel.NumberRevitFloors
                Dim sect As rvtSection = m_AutoDeskModel.RevitFloors(i).Section
                If UCASEX(sect.Type).StartsWith("PRECAST") Then AddDefaultType(mSelectedPrecastSlabBeamTypes, sect, ProjectFramingFamilyTypesByFamily, FramingFamilyFilenames, sources, "P")
            Next
        End If

        lvwTypes.BeginUpdate()
        lvwTypes.Items.Clear()
        ListTypes(mSelectedColumnTypes, "Column", "C", sources)
        ListTypes(mSelectedBeamTypes, "Beam", "B", sources)
        ListTypes(mSelectedBraceTypes, "Brace", "R", sources)
        If mSelectedPrecastSlabBeamTypes IsNot Nothing Then ListTypes(mSelectedPrecastSlabBeamTypes, "Precast", "P", sources)
        lvwTypes.EndUpdate()
    End Sub

    ''' <summary>
    ''' The section's own family (its Type) and type (its Name) when the project has that type or the
    ''' library that family, else the project family that has a type of that name. Unfound, the pair
    ''' is kept as is and the import warns about it.
    ''' </summary>
    Private Sub AddDefaultType(ByVal types As SortedDictionary(Of String, PairStrings), ByVal sect As rvtSection, ByVal projectTypes As Dictionary(Of PairStrings, FamilySymbol), ByVal libraryFiles As SortedDictionary(Of String, String), ByVal sources As Dictionary(Of String, String), ByVal kind As String)
        Dim sectionName As String = Trim(sect.Name)
        If sectionName = "" OrElse types.ContainsKey(sectionName) Then Exit Sub

        Dim famName As String = RevitDBUtils.ImperialFamilyOrParameterName(sect.Type)
        Dim source As String = "not found"
        If projectTypes.ContainsKey(New PairStrings(famName, sectionName)) Then
            source = "project"
        ElseIf libraryFiles.ContainsKey(famName) Then
            source = "library"
        Else
            For Each pair As PairStrings In projectTypes.Keys
                If String.Compare(pair.tName, sectionName, True) = 0 Then
                    famName = pair.fName
                    source = "project"
                    Exit For
                End If
            Next
        End If
        types(sectionName) = New PairStrings(famName, sectionName)
        sources(kind & sectionName) = source
    End Sub

    Private Sub ListTypes(ByVal types As SortedDictionary(Of String, PairStrings), ByVal member As String, ByVal kind As String, ByVal sources As Dictionary(Of String, String))
        For Each kv In types
            Dim source As String = ""
            sources.TryGetValue(kind & kv.Key, source)
            lvwTypes.Items.Add(New ListViewItem(New String() {kv.Key, member, kv.Value.fName, kv.Value.tName, source}))
        Next
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ImportWalls = chkWalls.Checked
        ImportGrids = chkGrids.Checked
        ImportFrames = chkFrames.Checked
        ImportFloors = chkFloors.Checked
        ImportOpenings = chkOpenings.Checked
        ImportLoadCombos = chkLoadCombos.Checked
        ImportPointLoads = chkPointLoads.Checked
        ImportLineLoads = chkLineLoads.Checked
        ImportAreaLoads = chkAreaLoads.Checked
        ImportGeometry = chkGeometry.Checked
        ImportDesigns = chkDesigns.Checked
        DoRevitSelectedItemsOnly = chkSelection.Checked
        If Not mAddingEtabsModelAsNewRevitModel Then
            ' Revit members the model meshed into several pieces, for the update.
            GetRevitAndETABSLineMappingList(m_AutoDeskModel)
            GetRevitAndETABSFloorMappingList(m_AutoDeskModel)
            GetRevitAndETABSWallMappingList(m_AutoDeskModel)
        End If
        DoFormOK(Me)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        SetFormCancelled(True)
        Me.Close()
    End Sub

End Class
