' Collects the Revit elements whose ids are passed in into module-level export data, using flags
' and counters that live in this module. FillDataFromRevitApplication first calls
' InitializeForMaxNumberOfEntities, writes count lines to the activity list on sForm, and adds
' sixteen main XML elements. It then walks the ids in order and hands each element to an ExportOne
' routine chosen by its Revit type, gated by the Export flags. The flags must be set before the
' call, since they are only read here. After the loop, a selection-only run may add every level
' and load case when the collected data has none.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Linq

Imports Autodesk.Revit
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Imports REX.ContentGenerator.Converters
Imports REX.ContentGenerator.Families

#End Region

Partial Module modExport

#Region "ZenleLix module variable declarations"

	''' <summary>
	''' Each flag gates one branch of the dispatch loop. Levels have no flag and are always
	''' exported. Load cases also have no flag of their own.
	''' </summary>
	Friend ExportWalls As Boolean
	Friend ExportWallReinforcements As Boolean
	Friend ExportGrids As Boolean
	Friend ExportFrames As Boolean
	Friend ExportFrameReinforcements As Boolean
	Friend ExportFloors As Boolean
	Friend ExportFloorReinforcements As Boolean
	Friend ExportFootings As Boolean
	Friend ExportLoadCombos As Boolean
	Friend ExportPointLoads As Boolean
	Friend ExportLineLoads As Boolean
	Friend ExportAreaLoads As Boolean

	''' <summary>
	''' These counts are shown in the progress lines. After the loop, the level and load counts
	''' decide whether all levels or load cases are pulled in.
	''' </summary>
	Friend NumberRevitProjectLevels As Integer
	Friend NumberRevitProjectLines As Integer
	Friend NumberRevitProjectWalls As Integer
	Friend NumberRevitProjectGrids As Integer
	Friend NumberRevitProjectFloors As Integer
	Friend NumberRevitProjectFrameReinforcements As Integer
	Friend NumberRevitProjectFloorReinforcements As Integer
	Friend NumberRevitProjectWallReinforcements As Integer
	Friend NumberRevitProjectFrameInfos As Integer
	Friend NumberRevitProjectFloorInfos As Integer
	Friend NumberRevitProjectWallInfos As Integer
	Friend NumberRevitProjectFootings As Integer
	Friend NumberRevitProjectArcs As Integer
	Friend NumberRevitProjectLoadCases As Integer
	Friend NumberRevitProjectLoadCombos As Integer
	Friend NumberRevitProjectPointLoads As Integer
	Friend NumberRevitProjectLineLoads As Integer
	Friend NumberRevitProjectAreaLoads As Integer
	Friend NumberRevitProjectMaterials As Integer

	''' <summary>
	''' Footings share the rvtFloors element type with floors but are kept in their own array.
	''' </summary>
	Friend RevitProjectLevels() As rvtLevels
	Friend RevitProjectLines() As rvtLines
	Friend RevitProjectWalls() As rvtWalls
	Friend RevitProjectGrids() As rvtGrids
	Friend RevitProjectFloors() As rvtFloors
	Friend RevitProjectFootings() As rvtFloors
	Friend RevitProjectArcs() As rvtArcs
	Friend RevitProjectLoadCases() As rvtLoadCases
	Friend RevitProjectLoadCombos() As rvtLoadCombos
	Friend RevitProjectPointLoads() As rvtPointLoads
	Friend RevitProjectLineLoads() As rvtLineLoads
	Friend RevitProjectAreaLoads() As rvtAreaLoads
	Friend RevitProjectMaterials() As rvtMaterials


	Friend RevitProjectFrameRebarInfo() As rvtFrameRebarInfo
	Friend RevitProjectFloorRebarInfo() As rvtFloorRebarInfo
	Friend RevitProjectWallRebarInfo() As rvtWallRebarInfo

	''' <summary>
	''' These values appear as the denominator in each "Processed...(n/max)" progress line.
	''' </summary>
	Friend MaxRevitLevels As Integer
	Friend MaxRevitLines As Integer
	Friend MaxRevitWalls As Integer
	Friend MaxRevitGrids As Integer
	Friend MaxRevitFloors As Integer
	Friend MaxRevitFrameReinforcements As Integer
	Friend MaxRevitFloorReinforcements As Integer
	Friend MaxRevitWallReinforcements As Integer
	Friend MaxRevitFootings As Integer
	Friend MaxRevitArcs As Integer
	Friend MaxRevitLoadCases As Integer
	Friend MaxRevitLoadCombos As Integer
	Friend MaxRevitPointLoads As Integer
	Friend MaxRevitLineLoads As Integer
	Friend MaxRevitAreaLoads As Integer
	Friend MaxRevitMaterials As Integer

	Private RectangularSectionParameters As New List(Of String) From {
		"B", "H"
	}

	Private RectangularTubeSectionParameters As New List(Of String) From {
		"B", "H", "T"
	}

	Private PrecastRectangularSectionParameters As New List(Of String) From {
		"B", "H", "CHAMFER"
	}

	Private PrecastRectangularCutEndSectionParameters As New List(Of String) From {
		"WIDTH", "DEPTH"
	}

	Private SquareOrRoundSectionParameters As New List(Of String) From {
		"B"
	}

	Private RoundBarSectionParameters As New List(Of String) From {
		"D"
	}

	Private RoundTubeSectionParameters As New List(Of String) From {
		"B", "T"
	}

	Private PlateSectionParameters As New List(Of String) From {
		"B", "D"
	}

	Private PrecastConeShapedParameters As New List(Of String) From {
		"TOP WIDTH", "BOTTOM WIDTH", "DEPTH"
	}

	Private SteelISectionParameters As New List(Of String) From {
		"D", "BF", "TW", "TF"
	}

	Private PrecastIShapedBeamParameters As New List(Of String) From {
		"B1", "B2", "B3", "D1", "D2", "D3", "D4", "D5", "D6"
	}

	Private PrecastGirderIParallelConstantParameters As New List(Of String) From {
		"B3", "B4", "B5", "B6", "D1", "D3", "D4", "D5", "D6"
	}

	Private PrecastDoubleTeeParameters As New List(Of String) From {
		"WIDTH", "TEE WIDTH", "STEM WIDTH", "SLAB DEPTH", "DEPTH"
	}

	Private PrecastDoubleTeesParameters As New List(Of String) From {
		"BUR", "BUL", "HU", "DEPTH", "A", "CL", "CR", "SLOPE DIM"
	}

	Private PrecastLShapedTeeOrInvertedTeeParameters As New List(Of String) From {
		"B", "H", "SEAT", "H1"
	}

	Private PrecastSingleTeeParameters As New List(Of String) From {
		"WIDTH", "DEPTH", "STEM WIDTH", "SLAB DEPTH"
	}

	Private RexPrecastSingleTeeParameters As New List(Of String) From {
		"WIDTH", "DEPTH", "STEM WIDTH", "SLAB DEPTH", "TEE WIDTH"
	}

	Private PrecastGirderTeeParallelParameters As New List(Of String) From {
		"B1", "B2", "D1", "D2", "D3"
	}

	Private PrecastSlabParameters As New List(Of String) From {
		"WIDTH", "DEPTH"
	}

	Private RectangularWoodSectionParameters As New List(Of String) From {
		"B", "D"
	}

	Private WoodOpenJoistSectionParameters As New List(Of String) From {
		"CHORD WIDTH", "DEPTH"
	}


	''' <summary>
	''' Built on the first call that finds it Nothing, from the active document, and then reused by
	''' later calls.
	''' </summary>
	Private rexConverter As RVTFamilyConverter

#End Region

#Region "Fill ZenleLix data from Revit application data"

	''' <summary>
	''' The updating flag only suppresses the level and load case fill-in after the loop. The
	''' elements collection sets both the order of processing and the total shown in the progress
	''' line.
	''' </summary>
	Friend Sub FillDataFromRevitApplication(ByRef AutodeskModel As S_AutoDeskModel, ByVal elements As ICollection(Of ElementId), ByVal updating As Boolean)
		' The document is captured once. Every element id in the loop and in the fill-in is
		' resolved against it.
		Dim doc As Document = pApplication.ActiveUIDocument.Document

		Try
			If rexConverter Is Nothing Then rexConverter = New RVTFamilyConverter(pApplication.ActiveUIDocument.Document, True)

			' Runs before the progress lines are written, so those lines show the counts and
			' maximums as they stand once it returns.
			Call InitializeForMaxNumberOfEntities()
			sForm.lstActivity.Items.Clear()

			' Item 0 is the file name and item 1 is the title. The loop later overwrites item 1
			' with the processing counter, so the title line does not survive a run.
			sForm.lstActivity.Items.Add("File name = " & pApplication.ActiveUIDocument.Document.PathName)
			sForm.lstActivity.Items.Add("Title = " & pApplication.ActiveUIDocument.Document.Title)
			sForm.lstActivity.Items.Add("  Total Levels Processed...(" & Trim(Str(NumberRevitProjectLevels)) & "/" & Trim(Str(MaxRevitLevels)) & ")")
			sForm.lstActivity.Items.Add("  Total Grids Processed...(" & Trim(Str(NumberRevitProjectGrids)) & "/" & Trim(Str(MaxRevitGrids)) & ")")
			sForm.lstActivity.Items.Add("  Total Frames Processed...(" & Trim(Str(NumberRevitProjectLines)) & "/" & Trim(Str(MaxRevitLines)) & ")")
			sForm.lstActivity.Items.Add("  Total Walls Processed...(" & Trim(Str(NumberRevitProjectWalls)) & "/" & Trim(Str(MaxRevitWalls)) & ")")
			sForm.lstActivity.Items.Add("  Total Floors Processed...(" & Trim(Str(NumberRevitProjectFloors)) & "/" & Trim(Str(MaxRevitFloors)) & ")")
			sForm.lstActivity.Items.Add("  Total Footings Processed...(" & Trim(Str(NumberRevitProjectFootings)) & "/" & Trim(Str(MaxRevitFootings)) & ")")
			sForm.lstActivity.Items.Add("  Total Load Cases Processed...(" & Trim(Str(NumberRevitProjectLoadCases)) & "/" & Trim(Str(MaxRevitLoadCases)) & ")")
			sForm.lstActivity.Items.Add("  Total Point Loads Processed...(" & Trim(Str(NumberRevitProjectPointLoads)) & "/" & Trim(Str(MaxRevitPointLoads)) & ")")
			sForm.lstActivity.Items.Add("  Total Line Loads Processed...(" & Trim(Str(NumberRevitProjectLineLoads)) & "/" & Trim(Str(MaxRevitLineLoads)) & ")")
			sForm.lstActivity.Items.Add("  Total Area Loads Processed...(" & Trim(Str(NumberRevitProjectAreaLoads)) & "/" & Trim(Str(MaxRevitAreaLoads)) & ")")
			sForm.lstActivity.Items.Add("  Total Load Combos Processed...(" & Trim(Str(NumberRevitProjectLoadCombos)) & "/" & Trim(Str(MaxRevitLoadCombos)) & ")")

			sForm.lstActivity.Items.Add("  Total Frame Reinforcements Processed...(" & Trim(Str(NumberRevitProjectFrameReinforcements)) & "/" & Trim(Str(MaxRevitFrameReinforcements)) & ")")
			sForm.lstActivity.Items.Add("  Total Floor Reinforcements Processed...(" & Trim(Str(NumberRevitProjectFloorReinforcements)) & "/" & Trim(Str(MaxRevitFloorReinforcements)) & ")")
			sForm.lstActivity.Items.Add("  Total Wall Reinforcements  Processed...(" & Trim(Str(NumberRevitProjectWallReinforcements)) & "/" & Trim(Str(MaxRevitWallReinforcements)) & ")")

			sForm.lstActivity.Refresh()

			'Add the main elements to the XML file
			Call XMLMainElementAdd("Level", "1", 0, Nothing, Nothing)
			' Together with the Level element above, these add one main element per category,
			' numbered "2" through "16" as strings, with 0 and Nothing for the remaining
			' arguments.
			Call XMLMainElementAdd("Wall", "2", 0, Nothing, Nothing)
			Call XMLMainElementAdd("Grid", "3", 0, Nothing, Nothing)
			Call XMLMainElementAdd("Floor", "4", 0, Nothing, Nothing)
			Call XMLMainElementAdd("Frame", "5", 0, Nothing, Nothing)
			Call XMLMainElementAdd("Footing", "6", 0, Nothing, Nothing)
			Call XMLMainElementAdd("InPlaceFamily", "7", 0, Nothing, Nothing)
			Call XMLMainElementAdd("Opening", "8", 0, Nothing, Nothing)
			Call XMLMainElementAdd("LoadCase", "9", 0, Nothing, Nothing)
			Call XMLMainElementAdd("LoadCombo", "10", 0, Nothing, Nothing)
			Call XMLMainElementAdd("PointLoad", "11", 0, Nothing, Nothing)
			Call XMLMainElementAdd("LineLoad", "12", 0, Nothing, Nothing)
			Call XMLMainElementAdd("AreaLoad", "13", 0, Nothing, Nothing)
			Call XMLMainElementAdd("FrameReinforcement", "14", 0, Nothing, Nothing)
			Call XMLMainElementAdd("FloorReinforcement", "15", 0, Nothing, Nothing)
			Call XMLMainElementAdd("WallReinforcement", "16", 0, Nothing, Nothing)

			' Load cases are exported when any of the three load flags or the combination flag is
			' on.
			Dim bLoads As Boolean = ExportPointLoads Or ExportLineLoads Or ExportAreaLoads Or ExportLoadCombos

			' Used only as the denominator of the processing counter.
			Dim lSelectionCount As Integer = elements.Count
			Dim lSelectionCur As Integer = 0

			For Each eleID As ElementId In elements
				' Cancellation is checked before each element. Exiting keeps whatever was
				' collected, still appends the Done line and still runs the fill-in below.
				If GetFormCancelled() Then
					Exit For
				End If

				Dim ele As Element = doc.GetElement(eleID)

				lSelectionCur += 1
				' The counter is redrawn on the first, every 25th and the last element. For 60
				' elements, it updates at 1, 25, 50 and 60.
				If lSelectionCur = 1 Or lSelectionCur Mod 25 = 0 Or lSelectionCur = lSelectionCount Then
					sForm.lstActivity.Items.Item(1) = "Processing...(" & Trim(Str(lSelectionCur)) & "/" & Trim(Str(lSelectionCount)) & ")"
					sForm.lstActivity.Refresh()
				End If

				' The first matching type wins. Element types not listed here are skipped
				' silently.
				If TypeOf ele Is Level Then
					Call ExportOneLevel(TryCast(ele, Level))
				ElseIf TypeOf ele Is Wall Then
					If ExportWalls = True Then Call ExportOneWall(TryCast(ele, Wall))
				ElseIf TypeOf ele Is Grid Then
					If ExportGrids = True Then
						Call ExportOneGrid(TryCast(ele, Grid))
					End If
				ElseIf TypeOf ele Is Floor Then
					If ExportFloors = True Then Call ExportOneFloor(TryCast(ele, Floor))
				ElseIf TypeOf ele Is Rebar Then
					' Every Rebar goes to frame reinforcement only. It is never tried as floor or
					' wall reinforcement.
					If ExportFrameReinforcements Then Call ExportOneFrameReinforcement(TryCast(ele, Rebar))
				ElseIf TypeOf ele Is AreaReinforcement Then
					' Area reinforcement is tried as floor reinforcement first. Only when that
					' returns False is it offered as wall reinforcement, and only if the wall flag
					' is on. With the floor flag off, it goes straight to the wall routine.
					If ExportFloorReinforcements Then
						If Not ExportOneFloorReinforcement(TryCast(ele, AreaReinforcement)) Then
							If ExportWallReinforcements Then Call ExportOneWallReinforcement(TryCast(ele, AreaReinforcement))
						End If
					ElseIf ExportWallReinforcements Then
						Call ExportOneWallReinforcement(TryCast(ele, AreaReinforcement))
					End If
				ElseIf TypeOf ele Is FamilyInstance Then
					Dim structuralFamily As FamilyInstance = TryCast(ele, FamilyInstance)

					If Not structuralFamily Is Nothing Then
						Dim stype As StructuralType = structuralFamily.StructuralType
						' Columns, beams and braces all go through the frame routine. Footings
						' have their own routine. Family instances of any other structural type
						' are ignored.
						If stype = StructuralType.Column Or stype = StructuralType.Beam Or stype = StructuralType.Brace Then
							If ExportFrames = True Then Call ExportOneFrameModel(structuralFamily)
						ElseIf stype = StructuralType.Footing Then
							If ExportFootings = True Then Call ExportOneFootingModel(structuralFamily)
						End If
					End If
				ElseIf TypeOf ele Is Opening Then
					' An opening is exported when either the floor or the wall flag is on.
					If ExportFloors Or ExportWalls Then Call ExportOneOpening(TryCast(ele, Opening))
				ElseIf TypeOf ele Is LoadCase Then
					' Gated by bLoads, so a load case is collected even when only load
					' combinations are being exported.
					If bLoads = True Then Call ExportOneLoadCase(TryCast(ele, LoadCase))
				ElseIf TypeOf ele Is LoadCombination Then
					If ExportLoadCombos = True Then Call ExportOneLoadCombo(TryCast(ele, LoadCombination))
				ElseIf TypeOf ele Is AreaLoad Then
					If ExportAreaLoads = True Then Call ExportOneAreaLoad(TryCast(ele, AreaLoad))
				ElseIf TypeOf ele Is LineLoad Then
					If ExportLineLoads = True Then Call ExportOneLineLoad(TryCast(ele, LineLoad))
				ElseIf TypeOf ele Is PointLoad Then
					If ExportPointLoads = True Then Call ExportOnePointLoad(TryCast(ele, PointLoad))
				End If

				' Every 25 elements, pending UI messages are pumped so the form can repaint and a
				' cancel request can register before the next element.
				If lSelectionCur Mod 25 = 0 Then
					Application.DoEvents()
				End If
			Next eleID

			sForm.lstActivity.Items.Add("Done...Press 'OK' to continue.")

		Catch ex As Exception
			' Any exception ends the loop early and shows only its message. The Done line is then
			' not added, but the fill-in below still runs because it lies outside the Try.
			MsgBox(ex.Message)
		End Try

		' When only the selection was processed and this is not an update, levels and load cases
		' absent from the selection are gathered from the whole document. Errors raised here are
		' not caught by the handler above.
		If DoRevitSelectedItemsOnly And Not updating Then
			' Triggered only when no level at all was collected. If even one selected level was
			' exported, no other levels are added.
			If NumberRevitProjectLevels = 0 Then
				Dim levels As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(Level), False)
				For Each eleID As ElementId In levels
					Dim l As Level = TryCast(doc.GetElement(eleID), Level)
					If Not l Is Nothing Then
						Call ExportOneLevel(l)
					End If
				Next eleID
			End If
			' Decided by what was actually collected, not by the flags. For example, two point
			' loads and zero load cases cause every load case in the document to be exported.
			If (NumberRevitProjectPointLoads > 0 Or NumberRevitProjectLineLoads > 0 Or NumberRevitProjectAreaLoads > 0 Or NumberRevitProjectLoadCombos > 0) And NumberRevitProjectLoadCases = 0 Then
				Dim loadCases As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(LoadCase), False)
				For Each eleID As ElementId In loadCases
					Dim lc As LoadCase = TryCast(doc.GetElement(eleID), LoadCase)
					If Not lc Is Nothing Then
						Call ExportOneLoadCase(lc)
					End If
				Next eleID
			End If
		End If
	End Sub

#End Region

End Module
