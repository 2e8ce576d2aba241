' Adds to the active Revit document the floor openings, load cases, load combinations, point loads
' and line loads of the imported model that are not yet there, and maps load nature codes to Revit
' load case categories and names. Each AddNew routine first counts the new items, using the same
' skip tests as its adding loop, and exits early when there are none. It then creates items one at
' a time through an AddOne helper, logs each new element and rewrites one row of sForm.lstActivity
' with an "added/total" count. Which items are new depends on EXRFileVersionNumber: below 5 the
' stored ID decides, and from 5 on the indices in the set or dictionary the caller passes decide.
' currentListIndex is shared ByRef and moves to the next status row only when something was added.
' Combos and point loads look up their load cases by name, so adding load cases first lets them
' reference the new cases.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Partial Module modImport


    ''' <summary>
    ''' Adds each opening in AutoDeskModel.RevitFloors that is not yet in Revit. Openings with two
    ''' or fewer points are area objects and are skipped. Before version 5 a negative ID marks a new
    ''' opening; from version 5 on, an index missing from etabsFloorOpeningsInRevit does.
    ''' openingsToReplaceIds does not decide whether an opening is added; it only adds text to the
    ''' log entry.
    ''' </summary>
    Private Sub AddNewFloorOpenings(ByVal AutoDeskModel As modVer3.S_AutoDeskModel,
                                    ByRef currentListIndex As Integer,
                                    ByVal etabsFloorsInRevit As SortedDictionary(Of Integer, ElementId),
                                    ByVal etabsFloorOpeningsInRevit As SortedDictionary(Of Integer, ElementId),
                                    ByVal openingsToReplaceIds As SortedDictionary(Of Integer, ElementId))

        Dim i As Integer

        ' Sized NumberRevitFloors so that indices 1 to NumberRevitFloors line up with RevitFloors;
        ' slot 0 is never filled.
        Dim floorLimits(AutoDeskModel.NumberRevitFloors) As udtObjectLimit

        ' Counted only so the status row can show a total, for example "(3/10)" after three of ten
        ' openings have been added.
        Dim numberOfNewFloorOpenings As Integer = 0
        '
        For i = 1 To AutoDeskModel.NumberRevitFloors
            ' These skip tests repeat those in the adding loop below. They must stay in step, or
            ' the displayed total will not match the number of attempts.
            If AutoDeskModel.RevitFloors(i).IsOpening = False Then continue For
            ' ignore all area openings, the NumberPoints also indicate that it is an area ojbect
            If AutoDeskModel.RevitFloors(i).NumberPoints <= 2 Then continue For
            '
            If EXRFileVersionNumber < 5 Then ' in version 4 we used e ID Exr and EID ETABS
                ' Before version 5, only openings whose ID is negative count as new.
                If AutoDeskModel.RevitFloors(i).ID >= 0 Then continue For
            Else
                ' if the floor opening exists in revit it has to replace it, else it must be added
                If etabsFloorOpeningsInRevit.ContainsKey(i) Then Continue For
            End If
            '
            numberOfNewFloorOpenings = numberOfNewFloorOpenings + 1
        Next i
        '
        Dim numberFloorOpeningsAdded As Integer = 0
        ' When nothing is new, no limits are computed and no XML main element is written.
        If numberOfNewFloorOpenings = 0 Then Exit Sub
        '
        For i = 1 To AutoDeskModel.NumberRevitFloors
            ' Limits are filled for every floor, openings or not, before any opening is added,
            ' because the whole array is passed to each AddOneZENLELIXFloorOpening call.
            floorLimits(i) = FillLimit(AutoDeskModel.RevitFloors(i).NumberPoints, AutoDeskModel.RevitFloors(i).X,
                                        AutoDeskModel.RevitFloors(i).y, AutoDeskModel.RevitFloors(i).z)
        Next i
        '
        XMLMainElementAdd("Add-New-Floor", "14", 0, Nothing, Nothing)
        '
        For i = 1 To AutoDeskModel.NumberRevitFloors
            ' Cancelling leaves the routine at once without advancing currentListIndex, so the
            ' partly filled status row stays current.
            If GetFormCancelled() Then Exit Sub
            If AutoDeskModel.RevitFloors(i).IsOpening = False Then continue For
            ' ignore all area openings, the NumberPoints also indicate that it is an area ojbect

            If AutoDeskModel.RevitFloors(i).NumberPoints <= 2 Then continue For
            '
            Try
                If EXRFileVersionNumber < 5 Then ' in version 4 we used the floor ID Revit in stored the ExR folder and the floor id of ETABS in the Revit DB   
                    If AutoDeskModel.RevitFloors(i).ID >= 0 Then Continue For
                Else
                    ' if the floor opening exists in revit it has to replace it, else it must be added
                    If etabsFloorOpeningsInRevit.ContainsKey(i) Then Continue For
                End If
                    '
                    Dim newFloorOpeningId As ElementId = AddOneZENLELIXFloorOpening(AutoDeskModel.RevitFloors(i), i, AutoDeskModel.NumberRevitFloors,
                                                                               etabsFloorsInRevit, floorLimits)
                ' An invalid id is neither counted nor logged, so the shown count can end below
                ' the total.
                If newFloorOpeningId <> ElementId.InvalidElementId Then
                    numberFloorOpeningsAdded = numberFloorOpeningsAdded + 1
                    '
                    Dim extraLogText As String = ""
                    ' openingsToReplaceIds is keyed by the same model index i as RevitFloors.
                    If openingsToReplaceIds.ContainsKey(i) = True Then
                        extraLogText = "to replace " & openingsToReplaceIds(i).ToString
                    End If
                    LogChange("Added Floor Opening", newFloorOpeningId, extraLogText)
                    ' Each update overwrites the same list row instead of adding a row; the row
                    ' index moves on only after the loop.
                    sForm.lstActivity.Items(currentListIndex) = "  Total Floor Openings Added...(" & Trim(Str(numberFloorOpeningsAdded)) & "/" & Trim(Str(numberOfNewFloorOpenings)) & ")"
                    sForm.lstActivity.Refresh()
                End If
                    ' form events must be processed every 25 floor openings
                    If numberFloorOpeningsAdded Mod 25 = 0 Then Application.DoEvents()
            Catch ex As Exception
                ' A failure on one opening becomes a warning, and the loop carries on with the
                ' next index.
                AddWarning(ex.Message, 0, "add new floor openings")
            End Try
        Next i
        ' Moves to a new status row only if this routine actually wrote to the current one.
        If numberFloorOpeningsAdded > 0 Then
            currentListIndex = currentListIndex + 1
        End If
    End Sub

    ''' <summary>
    ''' Adds every load case whose 1-based index is not in etabsLoadCasesInRevit. Membership in the
    ''' set alone decides what is new, whatever the file version.
    ''' </summary>
    Friend Sub AddNewLoadCases(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef currentListIndex As Integer, ByVal etabsLoadCasesInRevit As SortedSet(Of Integer))

        Dim numberNewLoadCases As Integer = 0
        '
        ' First count the number of new load cases to add to the model
        Dim i As Integer
        Dim numberModifications As Integer
        '
        For i = 1 To AutodeskModel.NumberRevitLoadCases
            ' For example, with 5 cases and the set {1, 3}, cases 2, 4 and 5 are new and the total
            ' is 3.
            If etabsLoadCasesInRevit.Contains(i) = False Then numberNewLoadCases += 1
        Next i
        '
        If numberNewLoadCases = 0 Then Exit Sub
        '
        numberModifications = 0
        '
        For i = 1 To AutodeskModel.NumberRevitLoadCases
            If GetFormCancelled() Then Exit Sub
            If etabsLoadCasesInRevit.Contains(i) = False Then
                ' AddOneZENLELIXLoadCase catches its own errors and returns nothing, so the count
                ' and status line below include cases that only produced a warning.
                AddOneZENLELIXLoadCase(AutodeskModel.RevitLoadCases(i))
                '
                numberModifications = numberModifications + 1
                ' When currentListIndex is -1, no row is written, but the count still advances. If
                ' anything was added, the final increment then leaves currentListIndex at 0.
                If currentListIndex > -1 Then
                    sForm.lstActivity.Items(currentListIndex) = "  Total Load Cases Added...(" & Trim(Str(numberModifications)) & "/" & Trim(Str(numberNewLoadCases)) & ")"
                    sForm.lstActivity.Refresh()
                End If
                '
                ' form events must be processed every 25 load cases
                If numberModifications Mod 25 = 0 Then Application.DoEvents()
                '
            End If
        Next i
        If numberModifications > 0 Then
            currentListIndex = currentListIndex + 1
        End If
    End Sub


    ''' <summary>
    ''' Adds each load combination whose index is not in etabsLoadCombosInRevit.
    ''' AddOneZENLELIXLoadCombo catches its own errors and returns True in every path, so every
    ''' attempted combo counts as added.
    ''' </summary>
    Friend Sub AddNewLoadCombos(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef currentListIndex As Integer,
                                ByVal etabsLoadCombosInRevit As SortedSet(Of Integer))

        Dim numberNewLoadCombos As Integer = 0
        '
        ' First count the number of new load combos to add to the model
        Dim i As Integer
        Dim numberModifications As Integer
        '
        For i = 1 To AutodeskModel.NumberRevitLoadCombos
            If etabsLoadCombosInRevit.Contains(i) = False Then numberNewLoadCombos += 1
        Next i
        '
        If numberNewLoadCombos = 0 Then Exit Sub
        '
        XMLMainElementAdd("Add-New-LoadCombo", "21", 0, Nothing, Nothing)
        '
        numberModifications = 0
        '
        For i = 1 To AutodeskModel.NumberRevitLoadCombos
            If GetFormCancelled() Then Exit Sub
            If etabsLoadCombosInRevit.Contains(i) = False Then
                AddOneZENLELIXLoadCombo(AutodeskModel.RevitLoadCombos(i), i)
                '
                numberModifications = numberModifications + 1
                ' As with load cases, a currentListIndex of -1 suppresses the status row but not
                ' the count.
                If currentListIndex > -1 Then
                    sForm.lstActivity.Items(currentListIndex) = "  Total Load Combos Added...(" & Trim(Str(numberModifications)) & "/" & Trim(Str(numberNewLoadCombos)) & ")"
                    sForm.lstActivity.Refresh()
                End If
                '
                ' form events must be processed every 25 load combos
                If numberModifications Mod 25 = 0 Then Application.DoEvents()
            End If
        Next i
        If numberModifications > 0 Then
            currentListIndex = currentListIndex + 1
        End If
    End Sub


    ''' <summary>
    ''' Adds point loads not yet in Revit and skips any that PointLoadIsZeroMagnitude reports as
    ''' zero. Before version 5 only loads with ID -1 are new; from version 5 on, any index missing
    ''' from etabsPointLoadsInRevit is new. The status row is written without checking
    ''' currentListIndex for -1.
    ''' </summary>
    Friend Sub AddNewPointLoads(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef currentListIndex As Integer, ByVal etabsPointLoadsInRevit As SortedSet(Of Integer))
        '
        Dim numberNewPointLoads As Integer = 0

        For i = 1 To AutodeskModel.NumberRevitPointLoads
            ' The zero-magnitude test comes first in both passes, so such loads are neither
            ' counted nor created, whatever their ID.
            If PointLoadIsZeroMagnitude(AutodeskModel.RevitPointLoads(i)) Then continue For
            If EXRFileVersionNumber < 5 Then
                If AutodeskModel.RevitPointLoads(i).ID <> -1 Then continue For   ' is already set
            Else
                If etabsPointLoadsInRevit.Contains(i) Then Continue For
            End If
            numberNewPointLoads = numberNewPointLoads + 1
        Next i
        '
        If numberNewPointLoads = 0 Then Exit Sub
        '
        XMLMainElementAdd("Add-New-PointLoad", "17", 0, Nothing, Nothing)
        '
        Dim numberPtLoadModifications As Integer = 0
        '
        For i = 1 To AutodeskModel.NumberRevitPointLoads
            If GetFormCancelled() Then Exit Sub
            If PointLoadIsZeroMagnitude(AutodeskModel.RevitPointLoads(i)) Then continue For

            If EXRFileVersionNumber < 5 Then
                If AutodeskModel.RevitPointLoads(i).ID <> -1 Then continue For   ' is already set
            Else
                If etabsPointLoadsInRevit.Contains(i) Then Continue For
            End If
                    ' No Try is needed here, because AddOneZENLELIXPointLoad turns its own
                    ' failures into a warning and InvalidElementId.
                    Dim newPLId As ElementId = AddOneZENLELIXPointLoad(AutodeskModel.RevitPointLoads(i))
                    If newPLId <> ElementId.InvalidElementId Then
                        numberPtLoadModifications = numberPtLoadModifications + 1
                        LogChange("Added Point Load", newPLId, "")
                        sForm.lstActivity.Items(currentListIndex) = "  Total Point Loads Added...(" & Trim(Str(numberPtLoadModifications)) & "/" & Trim(Str(numberNewPointLoads)) & ")"
                        sForm.lstActivity.Refresh()
                        '
                        ' form events must be processed every 25 point loads
                        If numberPtLoadModifications Mod 25 = 0 Then Application.DoEvents()
                    End If

        Next i
        If numberPtLoadModifications > 0 Then
            currentListIndex = currentListIndex + 1
        End If
    End Sub

    ''' <summary>
    ''' Creates one PointLoad in the active document from the model's position, force and moment
    ''' components and returns its id. If any step throws, it logs a warning and returns
    ''' InvalidElementId instead.
    ''' </summary>
    Friend Function AddOneZENLELIXPointLoad(ByVal ZENLELIXPointLoad As modVer3.rvtPointLoads) As ElementId
        Try
            ' If the name does not resolve, the new load keeps the load case it was created with.
            Dim adskLoadCaseId As ElementId = FindLoadCaseIdFromName(ZENLELIXPointLoad.LoadCaseName)
            Dim newPointLoad As PointLoad
            '
            Dim loadPoint As New XYZ(ZENLELIXPointLoad.x, ZENLELIXPointLoad.y, ZENLELIXPointLoad.z)
            Dim forceVector As New XYZ(ZENLELIXPointLoad.Fx, ZENLELIXPointLoad.Fy, ZENLELIXPointLoad.Fz)
            Dim momentVector As New XYZ(ZENLELIXPointLoad.mx, ZENLELIXPointLoad.myy, ZENLELIXPointLoad.mz)
            ' The two Nothing arguments pass no point load type and no sketch plane, so Revit's
            ' defaults apply.
            newPointLoad = PointLoad.Create(pApplication.ActiveUIDocument.Document, loadPoint, forceVector, momentVector, Nothing, Nothing)
            '
            If adskLoadCaseId <> ElementId.InvalidElementId Then
                newPointLoad.LoadCaseId = adskLoadCaseId
            End If
            ' The parameter is fetched by a numeric built-in parameter id. If the new load has no
            ' such parameter, or the GUID text is empty, no GUID is stored and the load is still
            ' returned.
            Dim guidParameter As Autodesk.Revit.DB.Parameter = newPointLoad.Parameter(CType(-1015083, BuiltInParameter))
            If guidParameter IsNot Nothing Then
                If Not String.IsNullOrEmpty(ZENLELIXPointLoad.GUIDS.ETABSGUID) Then
                    guidParameter.Set(ZENLELIXPointLoad.GUIDS.ETABSGUID)
                End If
            End If
            Return newPointLoad.Id
        Catch loadEx As Exception
            AddWarning(loadEx.Message, 0, "add point load")
            Return ElementId.InvalidElementId
        End Try
    End Function

    ''' <summary>
    ''' Creates one load case named after the model case and stores its id in m_LoadCaseIds under
    ''' that name, replacing any earlier entry. The load nature is reused from m_loadNatureIds when
    ''' its name is there; otherwise RevitDBUtils.CreateLoadCaseNature creates it. Codes in the
    ''' built-in range pass a LoadCaseCategory value. All other codes pass a subcategory, looked up
    ''' or created under the nature name.
    ''' </summary>
    Friend Sub AddOneZENLELIXLoadCase(ByVal ZENLELIXLoadCase As modVer3.rvtLoadCases)
        Try
            'Determine if the ZENLELIX load case name is a built in Revit load case
            Dim eLoadCaseCategory As LoadCaseCategory
            ' For example, code 2 gives the nature name "Super Dead", while -2005211 gives the
            ' name of that built-in category in the document's settings.
            Dim loadNatureName As String = ConvertCodeToLoadNatureName(ZENLELIXLoadCase.Category)
            Dim loadNatureId As ElementId = If(m_loadNatureIds.ContainsKey(loadNatureName), m_loadNatureIds(loadNatureName), RevitDBUtils.CreateLoadCaseNature(loadNatureName))
            '
            If IsBuiltInCategoryLoadCase(ZENLELIXLoadCase.Category, eLoadCaseCategory) Then
                Dim newLoadCase As LoadCase = LoadCase.Create(pApplication.ActiveUIDocument.Document, ZENLELIXLoadCase.Name, loadNatureId, eLoadCaseCategory)
                m_LoadCaseIds.Item(ZENLELIXLoadCase.Name) = newLoadCase.Id
            Else
                ' For example, code 36 is outside the built-in range, so both its nature and its
                ' subcategory use the name "Bouyancy".
                Dim categoryId As ElementId = If(m_LoadCaseCategoryByNames.ContainsKey(loadNatureName), m_LoadCaseCategoryByNames(loadNatureName), RevitDBUtils.CreateLoadCaseSubCategory(loadNatureName))
                Dim newLoadCase As LoadCase = LoadCase.Create(pApplication.ActiveUIDocument.Document, ZENLELIXLoadCase.Name, loadNatureId, categoryId)
                m_LoadCaseIds.Item(ZENLELIXLoadCase.Name) = newLoadCase.Id
            End If
        Catch caseEx As Exception
            ' The warning carries the case name, so a failed case can be identified while the
            ' import goes on.
            AddWarning(caseEx.Message, 0, "add load case '" & ZENLELIXLoadCase.Name & "'.")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for codes from -2005218 to -2005211 inclusive, and sets lcc to the
    ''' matching LoadCaseCategory. For any other code it returns False and leaves lcc unchanged.
    ''' ConvertCodeToLoadNatureName casts these same codes to BuiltInCategory.
    ''' </summary>
    Public Function IsBuiltInCategoryLoadCase(code As Integer, ByRef lcc As LoadCaseCategory) As Boolean
        ' The range check runs first, so codes such as -2005219 or 2 return False before the
        ' Select is reached.
        If code < -2005218 OrElse code > -2005211 Then Return False

        ' The cases are not in numeric order. For example, -2005216 maps to Accidental and
        ' -2005218 maps to Seismic.
        Select Case code
            Case -2005211
                lcc = LoadCaseCategory.Dead
            Case -2005212
                lcc = LoadCaseCategory.Live
            Case -2005213
                lcc = LoadCaseCategory.Wind
            Case -2005214
                lcc = LoadCaseCategory.Snow
            Case -2005215
                lcc = LoadCaseCategory.RoofLive
            Case -2005218
                lcc = LoadCaseCategory.Seismic
            Case -2005217
                lcc = LoadCaseCategory.Temperature
            Case -2005216
                lcc = LoadCaseCategory.Accidental
            Case Else
                lcc = LoadCaseCategory.Accidental
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Maps a non-built-in code to one of the built-in codes that IsBuiltInCategoryLoadCase
    ''' accepts. For example, 18 gives -2005214 (Snow) and 26 gives -2005217 (Temperature). Any
    ''' unlisted code, including the built-in codes themselves, gives -2005216 (Accidental).
    ''' </summary>
    Public Function GetParentCategoryNumber(code As Integer) As Integer

        Select Case code
            Case 2 : Return -2005211 ' Super Dead
            Case 4 : Return -2005212 ' Reducible Live
            Case 9 : Return -2005212 ' Vehicle Live
            Case 12 : Return -2005218 ' Notional
            Case 13 : Return -2005212 ' Pattern Live
            Case 14 : Return -2005212 ' Wave
            Case 15 : Return -2005212 ' Braking
            Case 16 : Return -2005212 ' Centrifugal
            Case 17 : Return -2005212 ' Friction
            Case 18 : Return -2005214 ' Ice
            Case 19 : Return -2005213 ' Wind - Live Load
            Case 20 : Return -2005211 ' Hor Earth Pr
            Case 21 : Return -2005211 ' Ver Earth Pr
            Case 22 : Return -2005211 ' Earth Surch
            Case 23 : Return -2005212 ' Downdrag
            Case 24 : Return -2005212 ' Vehicle Collision
            Case 25 : Return -2005212 ' Vessel Collision
            Case 26 : Return -2005217 ' Temp Grad
            Case 27 : Return -2005211 ' Settlement
            Case 28 : Return -2005211 ' Shrinkage
            Case 29 : Return -2005211 ' Creep
            Case 30 : Return -2005212 ' Water Pr
            Case 31 : Return -2005212 ' Ll Surchr
            Case 32 : Return -2005211 ' Locked In
            Case 33 : Return -2005212 ' Pedestrian Ll
            Case 34 : Return -2005211 ' Prestress
            Case 35 : Return -2005212 ' Hyperstatic
            Case 36 : Return -2005212 ' Bouyancy
            Case 37 : Return -2005212 ' Stream flow
            Case 38 : Return -2005212 ' Impact
            Case 39 : Return -2005212 ' Construction
            Case 40 : Return -2005212 ' Wearing Surface
            Case 41 : Return -2005211 ' Water Dl
            Case 42 : Return -2005211 ' Dead Manufacture
            Case 43 : Return -2005212 ' Hydrostatic
            Case 44 : Return -2005211 ' Passive Earth Pr
            Case 45 : Return -2005211 ' Active Earth Pr
            Case 46 : Return -2005212 ' Pedestrian Ll Reduced
            Case 47 : Return -2005214 ' Snow HighAltitude
            Case 48 : Return -2005212 ' Euro Loadmodel1 Character
            Case 49 : Return -2005212 ' Euro Loadmodel1 Frequent
            Case 50 : Return -2005212 ' Euro Loadmodel2
            Case 51 : Return -2005212 ' Euro Loadmodel3
            Case 52 : Return -2005212 ' Euro Loadmodel4
            Case 53 : Return -2005212 ' SeaState
            Case 54 : Return -2005212 ' Permit Veh Live
            Case 55 : Return -2005212 ' Vehicle Fatigue
            Case 56 : Return -2005212 ' Permit Veh Fatigue
            Case 57 : Return -2005212 ' Vehicle Deflection
            Case -34 : Return -2005212 ' Hyperstatic Load
            Case -35 : Return -2005211 ' Prestress Transfer
            Case -36 : Return -2005212 ' Pattern Live - Auto
            Case -37 : Return -2005218 ' Seismic (Drift)
            Case -50 : Return -2005218 ' Seismic Vertical
            Case Else : Return -2005216 ' Other
        End Select

    End Function

    ''' <summary>
    ''' Built-in codes take the category name from the document's settings by casting the code to
    ''' BuiltInCategory. Every other code takes a fixed name, and any unlisted code becomes "Other".
    ''' These names are the keys used for m_loadNatureIds and m_LoadCaseCategoryByNames, so renaming
    ''' one here makes later imports create a new nature and subcategory instead of reusing the
    ''' existing ones.
    ''' </summary>
    Public Function ConvertCodeToLoadNatureName(code As Integer) As String
        Dim lcc As LoadCaseCategory
        If IsBuiltInCategoryLoadCase(code, lcc) Then

            ' This call needs an active UI document. Only the True/False result of the check is
            ' used here; lcc is not.
            Return pApplication.ActiveUIDocument.Document.Settings.Categories(CType(code, BuiltInCategory)).Name
        Else ' For all parent load cases the name of the parent is used when bulding a new load case or load nature in Revit
            Select Case code
                Case -50 : Return "Seismic Vertical"
                Case -37 : Return "Seismic (Drift)"
                Case -36 : Return "Pattern Live - Auto"
                Case -35 : Return "Prestress-Transfer"
                Case -34 : Return "Hyperstatic Load"
                Case 2 : Return "Super Dead"
                Case 4 : Return "Reducible Live"
                Case 9 : Return "Vehicle Live"
                Case 12 : Return "Notional"
                Case 13 : Return "Pattern Live"
                Case 14 : Return "Wave"
                Case 15 : Return "Braking"
                Case 16 : Return "Centrifugal"
                Case 17 : Return "Friction"
                Case 18 : Return "Ice"
                Case 19 : Return "Wind - Live Load"
                Case 20 : Return "Hor Earth Pr"
                Case 21 : Return "Ver Earth Pr"
                Case 22 : Return "Earth Surch"
                Case 23 : Return "Downdrag"
                Case 24 : Return "Vehicle Collision"
                Case 25 : Return "Vessel Collision"
                Case 26 : Return "Temp Grad"
                Case 27 : Return "Settlement"
                Case 28 : Return "Shrinkage"
                Case 29 : Return "Creep"
                Case 30 : Return "Water Pr"
                Case 31 : Return "Ll Surchr"
                Case 32 : Return "Locked In"
                Case 33 : Return "Pedestrian Ll"
                Case 34 : Return "Prestress"
                Case 35 : Return "Hyperstatic"
                Case 36 : Return "Bouyancy"
                Case 37 : Return "Stream flow"
                Case 38 : Return "Impact"
                Case 39 : Return "Construction"
                Case 40 : Return "Wearing Surface"
                Case 41 : Return "Water Dl"
                Case 42 : Return "Dead Manufacture"
                Case 43 : Return "Hydrostatic"
                Case 44 : Return "Passive Earth Pr"
                Case 45 : Return "Active Earth Pr"
                Case 46 : Return "Pedestrian Ll Reduced"
                Case 47 : Return "Snow HighAltitude"
                Case 48 : Return "Euro Loadmodel1 Character"
                Case 49 : Return "Euro Loadmodel1 Frequent"
                Case 50 : Return "Euro Loadmodel2"
                Case 51 : Return "Euro Loadmodel3"
                Case 52 : Return "Euro Loadmodel4"
                Case 53 : Return "SeaState"
                Case 54 : Return "Permit Veh Live"
                Case 55 : Return "Vehicle Fatigue"
                Case 56 : Return "Permit Veh Fatigue"
                Case 57 : Return "Vehicle Deflection"
                Case Else : Return "Other"
            End Select
        End If
    End Function

    ''' <summary>
    ''' Creates one LoadCombination named after the model combo, with one component for each of its
    ''' cases that resolves by name, using the factor at the same index. Any exception becomes a
    ''' warning that names the combo, and the function still returns True.
    ''' </summary>
    Private Function AddOneZENLELIXLoadCombo(ByVal ZENLELIXLoadCombo As modVer3.rvtLoadCombos, ByVal ComboNumber As Integer) As Boolean
        Try
            Dim loadCombList As New List(Of LoadComponent)()
            '
            Dim i As Integer
            Dim loadCaseId As ElementId
            ' For example, with cases A, B and C, factors 1.2, 1.6 and 0.5, and B no longer
            ' resolving, the combination gets the components A at 1.2 and C at 0.5.
            For i = 1 To ZENLELIXLoadCombo.NumberLoadCases
                loadCaseId = FindLoadCaseIdFromName(ZENLELIXLoadCombo.LoadCases(i))
                '
                If Not loadCaseId = ElementId.InvalidElementId Then ' try and add only the ones that exist because user may have deleted some case
                    loadCombList.Add(New LoadComponent(loadCaseId, ZENLELIXLoadCombo.Factors(i)))
                End If
            Next
            '
            Dim newLoadCombination As LoadCombination = LoadCombination.Create(pApplication.ActiveUIDocument.Document, ZENLELIXLoadCombo.Name)
            newLoadCombination.SetComponents(loadCombList)
            ' Only state values 0 and 1 are copied; any other value leaves the state that Create
            ' set.
            If ZENLELIXLoadCombo.state = 0 Or ZENLELIXLoadCombo.state = 1 Then newLoadCombination.State = ZENLELIXLoadCombo.state
        Catch ex2 As Exception
            AddWarning(ex2.Message, 0, " add load combo '" & ZENLELIXLoadCombo.Name & "'.")
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Follows the same two-pass pattern as AddNewPointLoads, but for line loads. Loads that
    ''' LineLoadIsZeroMagnitude reports as zero are skipped. Before version 5 a load is new only
    ''' when its ID is -1; from version 5 on, when its index is missing from etabsLineLoadsInRevit.
    ''' </summary>
    Private Sub AddNewLineLoads(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef currentListIndex As Integer, ByVal etabsLineLoadsInRevit As SortedSet(Of Integer))

        Dim numberNewLineLoads As Integer = 0
        Dim i As Integer
        ' First count the number of new line loads to add to the model
        For i = 1 To AutodeskModel.NumberRevitLineLoads
            If LineLoadIsZeroMagnitude(AutodeskModel.RevitLineLoads(i)) = True Then continue For

            If EXRFileVersionNumber < 5 Then
                ' The count tests ID = -1 and the adding loop skips ID <> -1, so both passes
                ' select the same loads.
                If AutodeskModel.RevitLineLoads(i).ID = -1 Then
                    numberNewLineLoads = numberNewLineLoads + 1
                End If
            Else
                If etabsLineLoadsInRevit.Contains(i) = False Then numberNewLineLoads += 1
            End If
        Next i
        '
        If numberNewLineLoads = 0 Then Exit Sub
        '
        XMLMainElementAdd("Add-New-LineLoad", "18", 0, Nothing, Nothing)
        '
        Dim numberLnLoadModifications As Integer = 0
        '
        For i = 1 To AutodeskModel.NumberRevitLineLoads
            If GetFormCancelled() Then Exit Sub
            If LineLoadIsZeroMagnitude(AutodeskModel.RevitLineLoads(i)) = True Then continue For

            If EXRFileVersionNumber < 5 Then
                If AutodeskModel.RevitLineLoads(i).ID <> -1 Then continue For ' should already be set
            Else
                If etabsLineLoadsInRevit.Contains(i) = True Then Continue For
            End If

            ' Only a valid id counts toward the total, is logged and updates the status row.
            Dim newLLId As ElementId = AddOneZENLELIXLineLoad(AutodeskModel.RevitLineLoads(i))
            If newLLId <> ElementId.InvalidElementId Then
                numberLnLoadModifications = numberLnLoadModifications + 1
                LogChange("Added Line Load", newLLId, "")
                sForm.lstActivity.Items(currentListIndex) = "  Total Line Loads Added...(" & Trim(Str(numberLnLoadModifications)) & "/" & Trim(Str(numberNewLineLoads)) & ")"
                sForm.lstActivity.Refresh()
                '
                ' form events must be processed every 25 line loads
                If numberLnLoadModifications Mod 25 = 0 Then Application.DoEvents()
            End If
        Next i
        ' currentListIndex advances only when at least one line load was added, so an empty run
        ' leaves the next routine on the same row.
        If numberLnLoadModifications > 0 Then
            currentListIndex = currentListIndex + 1
        End If
    End Sub

End Module
