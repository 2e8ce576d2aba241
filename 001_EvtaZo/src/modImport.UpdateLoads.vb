' Updates existing Revit structural loads and load combinations from an imported model held in an
' S_AutoDeskModel. Each of the three pass functions collects every element of one load class, or
' only the selected ones when DoRevitSelectedItemsOnly is set, and hands each element to its
' matching UpdateOneRevit function. That function decides whether the element should be erased or
' updated and reports which model records it matched. The passes share a ByRef running counter for
' progress text on sForm. They put the ids of loads to erase into IDSet for the caller, and they
' return the matched model indices as a sorted set. The global flags ImportGeometry, ImportDesigns
' and EXRFileVersionNumber decide whether positions, magnitudes or both are touched, and each
' per-element failure becomes a warning through AddWarning rather than stopping the run.
Option Strict Off
Option Explicit On
Imports System.Math
Imports System.IO
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit
Imports Autodesk.Revit.DB

Partial Module modImport


    ''' <summary>
    ''' Rebuilds the combination from the parallel 1-based LoadCases and Factors arrays and replaces
    ''' its whole component list in one SetComponents call. A case name that resolves to no load
    ''' case is silently skipped, so a combo listing three cases of which one is unknown ends up
    ''' with two components. Any exception is reported as a warning carrying the combo id and name,
    ''' and it is not rethrown.
    ''' </summary>
    Private Sub UpdateOneLoadCombo(ByRef LoadCombo As LoadCombination, ByVal OneLoadCombo As rvtLoadCombos)

        Try
            Dim Factors As New List(Of LoadComponent)
            ' The loop starts at 1 because the arrays are indexed from 1; a NumberLoadCases of
            ' zero passes an empty list to SetComponents.
            For load_ind As Integer = 1 To OneLoadCombo.NumberLoadCases
                Dim caseElemId As ElementId = modImportNew.FindLoadCaseIdFromName(OneLoadCombo.LoadCases(load_ind))
                If caseElemId <> ElementId.InvalidElementId Then
                    Factors.Add(New LoadComponent(caseElemId, OneLoadCombo.Factors(load_ind)))
                End If
            Next
            LoadCombo.SetComponents(Factors)
        Catch ex As Exception
            AddWarning(ex.Message, LoadCombo.Id.IntegerValue, "create load combo '" & OneLoadCombo.Name & "'")
        End Try

    End Sub


    ''' <summary>
    ''' Returns the model indices matched by point loads that were kept, and adds the ids of point
    ''' loads that should be erased to IDSet so the caller can remove them later. The tot counter is
    ''' ByRef so numbering continues across the point, line and area passes. When the user cancels,
    ''' the function returns Nothing instead of a set, while ids already added to IDSet stay there.
    ''' </summary>
    Private Function UpdatePointLoadsToRevitApplication(ByVal AutodeskModel As S_AutoDeskModel,
                                                        ByRef tot As Integer,
                                                        ByRef IDSet As List(Of ElementId)
                                                        ) As SortedSet(Of Integer)

        Dim pointLoadIds As ICollection(Of ElementId) =
            RevitDBUtils.GetElementsOfClass(GetType(PointLoad), DoRevitSelectedItemsOnly)
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        Dim PointLoad As PointLoad

        XMLMainElementAdd("Update-Point-Load", "9", 0)

        Dim pointLoadIndices As New SortedSet(Of Integer)

        Dim pointLoadCount As Integer = 0

        For Each pointLoadId As ElementId In pointLoadIds
            ' Cancellation is checked once per element before any change is made to it.
            If GetFormCancelled() Then Return Nothing
            PointLoad = TryCast(doc.GetElement(pointLoadId), PointLoad)
            If PointLoad IsNot Nothing Then
                Try
                    tot = tot + 1
                    If tot = 1 Or tot Mod 5 = 0 Then
                        sForm.lstActivity.Items.Item(1) = "Processing " & PointLoad.Name & "..." & Trim(Str(tot))
                        sForm.lstActivity.Refresh()
                    End If
                    ' Every 25th item lets Windows Forms process pending messages so the form
                    ' stays responsive during long passes.
                    If tot Mod 25 = 0 Then System.Windows.Forms.Application.DoEvents()

                    Dim PointLoadWasErased As Boolean = False
                    Dim AutoDeskIndex As Integer = UpdateOneRevitPointLoad(AutodeskModel, PointLoad, PointLoadWasErased, True)

                    ' UpdateOneRevitPointLoad returns 0 when no model record matched. If geometry
                    ' import is off, such a load is not erased, so 0 is added to the index set.
                    If PointLoadWasErased Then
                        IDSet.Add(PointLoad.Id)
                    Else
                        pointLoadIndices.Add(AutoDeskIndex)
                    End If

                    pointLoadCount += 1
                    ' The count is shown only while it does not exceed the model's point-load
                    ' total, so with 12 Revit loads and 10 model loads the display stops at 10/10.
                    If pointLoadCount <= AutodeskModel.NumberRevitPointLoads Then
                        sForm.lstActivity.Items.Item(11) =
                            "  Total Point Loads Updated...(" & Trim(Str(pointLoadCount)) & "/" & Trim(Str(AutodeskModel.NumberRevitPointLoads)) & ")"
                        sForm.lstActivity.Refresh()
                    End If
                Catch ex As Exception
                    ' The warning carries the element id, and the loop moves on to the next point
                    ' load.
                    AddWarning(ex.Message, PointLoad.Id.IntegerValue, "update point load")
                End Try
            End If
        Next pointLoadId

        Return pointLoadIndices

    End Function


    ''' <summary>
    ''' Works like the point-load pass, except that one Revit line load can match several model
    ''' records, so their whole index list is merged into the result with UnionWith. A kept load
    ''' that returns no indices adds nothing to the set.
    ''' </summary>
    Private Function UpdateLineLoadsToRevitApplication(ByVal AutodeskModel As S_AutoDeskModel,
                                                       ByRef tot As Integer,
                                                       ByRef IDSet As List(Of ElementId)
                                                       ) As SortedSet(Of Integer)

        Dim lineLoadIds As ICollection(Of ElementId) =
            RevitDBUtils.GetElementsOfClass(GetType(LineLoad), DoRevitSelectedItemsOnly)
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        Dim LineLoad As LineLoad

        Dim lineLoadIndices As New SortedSet(Of Integer)

        XMLMainElementAdd("Update-Line-Load", "10", 0)

        Dim LineLoadCount As Integer = 0

        For Each lineLoadId As ElementId In lineLoadIds
            If GetFormCancelled() Then Return Nothing

            LineLoad = TryCast(doc.GetElement(lineLoadId), LineLoad)
            If LineLoad IsNot Nothing Then
                Try
                    tot = tot + 1
                    If tot = 1 Or tot Mod 5 = 0 Then
                        sForm.lstActivity.Items.Item(1) = "Processing " & LineLoad.Name & "..." & Trim(Str(tot))
                        sForm.lstActivity.Refresh()
                    End If
                    If tot Mod 25 = 0 Then System.Windows.Forms.Application.DoEvents()

                    Dim LineLoadWasErased As Boolean = False
                    Dim AutoDeskIndices As List(Of Integer) = UpdateOneRevitLineLoad(AutodeskModel, LineLoad, LineLoadWasErased, True)

                    If LineLoadWasErased Then
                        IDSet.Add(LineLoad.Id)
                    ElseIf AutoDeskIndices IsNot Nothing Then
                        lineLoadIndices.UnionWith(AutoDeskIndices)
                    End If

                    LineLoadCount += 1

                    If LineLoadCount <= AutodeskModel.NumberRevitLineLoads Then
                        sForm.lstActivity.Items.Item(12) =
                            "  Total Line Loads Updated...(" & Trim$(Str$(LineLoadCount)) & "/" & Trim$(Str$(AutodeskModel.NumberRevitLineLoads)) & ")"
                        sForm.lstActivity.Refresh()
                    End If
                Catch ex As Exception
                    AddWarning(ex.Message, LineLoad.Id.IntegerValue, "update line load")
                End Try
            End If
        Next lineLoadId

        Return lineLoadIndices

    End Function


    ''' <summary>
    ''' Works like the other passes, with one extra case for area loads whose matching model indices
    ''' changed. areaLoadsToReplace is a reference type, so entries written here are visible to the
    ''' caller even though it is passed ByVal. Indices recorded there are not added to the returned
    ''' set.
    ''' </summary>
    Private Function UpdateAreaLoadsToRevitApplication(ByVal AutodeskModel As S_AutoDeskModel,
                                                       ByRef tot As Integer,
                                                       ByVal areaLoadsToReplace As SortedDictionary(Of Integer, ElementId),
                                                       ByRef IDSet As List(Of ElementId)
                                                       ) As SortedSet(Of Integer)

        Dim areaLoadIds As ICollection(Of ElementId) =
            RevitDBUtils.GetElementsOfClass(GetType(AreaLoad), DoRevitSelectedItemsOnly)
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        Dim AreaLoad As AreaLoad

        Dim areaLoadIndices As New SortedSet(Of Integer)

        XMLMainElementAdd("Update-Area-Load", "11", 0)

        Dim areaLoadCount As Integer = 0

        For Each areaLoadId As ElementId In areaLoadIds
            If GetFormCancelled() Then Return Nothing
            AreaLoad = TryCast(doc.GetElement(areaLoadId), AreaLoad)
            If AreaLoad IsNot Nothing Then
                Try
                    tot = tot + 1
                    If tot = 1 Or tot Mod 5 = 0 Then
                        sForm.lstActivity.Items.Item(1) = "Processing " & AreaLoad.Name & "..." & Trim(Str(tot))
                        sForm.lstActivity.Refresh()
                    End If
                    If tot Mod 25 = 0 Then System.Windows.Forms.Application.DoEvents()

                    Dim AreaLoadWasErased As Boolean = False
                    Dim ChangedIndices As Boolean = False
                    Dim AutoDeskIndices As List(Of Integer) = UpdateOneRevitAreaLoad(AutodeskModel, AreaLoad, ChangedIndices, AreaLoadWasErased, True)

                    If AreaLoadWasErased Then
                        IDSet.Add(AreaLoad.Id)
                    ElseIf AutoDeskIndices IsNot Nothing Then
                        If ChangedIndices Then
                            'Mark the indicies to be replaced
                            For Each eraseIndex As Integer In AutoDeskIndices
                                ' Item assignment adds the key or overwrites it, so if two area
                                ' loads claim the same index, the later one in the loop is kept.
                                areaLoadsToReplace.Item(eraseIndex) = AreaLoad.Id
                            Next eraseIndex

                        Else
                            areaLoadIndices.UnionWith(AutoDeskIndices)
                        End If
                    End If

                    areaLoadCount += 1
                    If areaLoadCount <= AutodeskModel.NumberRevitAreaLoads Then
                        sForm.lstActivity.Items.Item(13) =
                            "  Total Area Loads Updated...(" & Trim(Str(areaLoadCount)) & "/" & Trim(Str(AutodeskModel.NumberRevitAreaLoads)) & ")"
                        sForm.lstActivity.Refresh()
                    End If
                Catch ex As Exception
                    AddWarning(ex.Message, AreaLoad.Id.IntegerValue, "update area load")
                End Try
            End If
        Next areaLoadId

        Return areaLoadIndices

    End Function


    ''' <summary>
    ''' Finds the model record for this point load by integer id, unique id and load nature, then
    ''' either flags the load for erasure or updates it from that record. The checks run in this
    ''' order: a record the model reports as erased, but only when importing geometry; no match at
    ''' all, index 0, which is erased only when importing geometry; a record whose magnitudes are
    ''' all zero, which is erased in either mode. Any other load is updated. eraseIt is only ever
    ''' set to True here, so the caller must start it at False. The returned index is 0 when nothing
    ''' matched.
    ''' </summary>
    Private Function UpdateOneRevitPointLoad(ByVal AutodeskModel As S_AutoDeskModel,
                                             ByVal aPointLoad As PointLoad,
                                             ByRef eraseIt As Boolean,
                                             ByVal logIt As Boolean
                                             ) As Integer

        Dim FindLoadNature As String = ""
        ' If the element has no load-nature parameter, the lookup uses an empty nature string.
        Dim aPara As Parameter = aPointLoad.Parameter(BuiltInParameter.LOAD_NATURE_PARAM)
        If aPara IsNot Nothing Then
            FindLoadNature = aPara.AsString()
        End If

        Dim AutoDeskIndex As Integer = AutodeskModel.GetRevitPointLoadIndex(aPointLoad.Id.IntegerValue,
                                                                            aPointLoad.UniqueId, FindLoadNature)

        'If wasn't in CIS/2 or should be erased
        If ImportGeometry AndAlso AutodeskModel.wasPointLoadErased(AutoDeskIndex, aPointLoad.UniqueId, FindLoadNature) Then
            'Zero out later to erase
            eraseIt = True

        ElseIf AutoDeskIndex = 0 Then

            'Zero out later to erase
            If ImportGeometry Then
                eraseIt = True
            End If

        ElseIf PointLoadIsZeroMagnitude(AutodeskModel.RevitPointLoads(AutoDeskIndex)) Then
            'Zero out later to erase
            eraseIt = True

        Else
            ' From here the load is kept, and magnitudes and position are written only for the
            ' import modes that are switched on.
            Dim ZENLELIXPointLoads As rvtPointLoads = AutodeskModel.RevitPointLoads(AutoDeskIndex)
            Try

                'LOAD PARAMETERS FROM CIS/2/EXR FILE
                Dim Changed_Fx As Boolean
                Dim Changed_Fy As Boolean
                Dim Changed_Fz As Boolean
                Dim Changed_Mx As Boolean
                Dim Changed_My As Boolean
                Dim Changed_Mz As Boolean

                If ImportDesigns Then

                    ' The case is resolved before the magnitudes are written. An invalid id means
                    ' the name was not found, and the element's current case is left in place.
                    Dim caseElemId As ElementId = modImportNew.FindLoadCaseIdFromName(ZENLELIXPointLoads.LoadCaseName)

                    ' Each of the six components is written through SetDoubleParameter with a 0.01
                    ' tolerance and a ByRef flag, and those flags alone decide whether a magnitude
                    ' change is logged.
                    RevitDBUtils.SetDoubleParameter(aPointLoad, BuiltInParameter.LOAD_FORCE_X, ZENLELIXPointLoads.Fx, 0.01, _
                                        Changed_Fx)
                    RevitDBUtils.SetDoubleParameter(aPointLoad, BuiltInParameter.LOAD_FORCE_Y, ZENLELIXPointLoads.Fy, 0.01, _
                                        Changed_Fy)
                    RevitDBUtils.SetDoubleParameter(aPointLoad, BuiltInParameter.LOAD_FORCE_Z, ZENLELIXPointLoads.Fz, 0.01, _
                                        Changed_Fz)
                    RevitDBUtils.SetDoubleParameter(aPointLoad, BuiltInParameter.LOAD_MOMENT_X, ZENLELIXPointLoads.mx, 0.01, _
                                        Changed_Mx)
                    RevitDBUtils.SetDoubleParameter(aPointLoad, BuiltInParameter.LOAD_MOMENT_Y, ZENLELIXPointLoads.myy, 0.01, _
                                        Changed_My)
                    RevitDBUtils.SetDoubleParameter(aPointLoad, BuiltInParameter.LOAD_MOMENT_Z, ZENLELIXPointLoads.mz, 0.01, _
                                        Changed_Mz)

                    'Load case id
                    If (caseElemId <> ElementId.InvalidElementId AndAlso _
                        aPointLoad.LoadCaseId <> caseElemId) Then

                        ' The change is logged only when the new id resolves to a LoadCase
                        ' element, since the log entry needs the case name.
                        aPointLoad.LoadCaseId = caseElemId
                        Dim rvtLoadCase As LoadCase = TryCast(pApplication.ActiveUIDocument.Document.GetElement(caseElemId), LoadCase)
                        If rvtLoadCase IsNot Nothing Then
                            LogChange("Changed Point Load load case", aPointLoad.Id, "to " & rvtLoadCase.Name)
                        End If
                    End If

                    ' A single log entry covers a change to any of the six components.
                    If Changed_Fx Or Changed_Fy Or Changed_Fz Or Changed_Mx Or Changed_My Or Changed_Mz Then
                        LogChange("Changed Point Load magnitude", aPointLoad.Id, "")
                    End If
                End If 'ImportDesigns

                If ImportGeometry Then

                    Dim oldPos As XYZ = aPointLoad.Point
                    Dim newPos As New XYZ(ZENLELIXPointLoads.X, ZENLELIXPointLoads.y, ZENLELIXPointLoads.z)

                    ' Position updates apply only to EXR files of version 5 or later, so older
                    ' files leave point loads where they are.
                    If EXRFileVersionNumber >= 5 Then
                        If Not ZenleLixXRevitGeom.SameDBXYZs(oldPos, newPos, 0.01) Then

                            ' The pin is cleared before moving. If it is still set after the
                            ' assignment, a warning is logged instead of moving the load.
                            If aPointLoad.Pinned Then
                                aPointLoad.Pinned = False
                            End If

                            If Not aPointLoad.Pinned Then
                                ' Location.Move translates relative to the current position, so
                                ' the move is the difference between the two positions; an old
                                ' point (0,0,0) and a new point (1,2,0) give a move of (1,2,0).
                                Dim moveVec As XYZ = New XYZ(newPos.X - oldPos.X,
                                                             newPos.Y - oldPos.Y,
                                                             newPos.Z - oldPos.Z)

                                aPointLoad.Location.Move(moveVec)
                                LogMove("Point Load", aPointLoad.Id, newPos - oldPos)
                            Else
                                AddWarning("its being pinned", aPointLoad.Id.IntegerValue, "move point load")
                            End If

                        End If
                    End If

                End If



            Catch ex As Exception
                ' If an update fails partway, the index is still returned, so the load counts as
                ' matched and is not erased.
                AddWarning(ex.Message, aPointLoad.Id.IntegerValue, "update point load")
            End Try
        End If

        Return AutoDeskIndex


    End Function


    ''' <summary>
    ''' True only when every force and moment component is exactly zero. The comparison uses no
    ''' tolerance, so a value such as 1E-12 counts as a real load.
    ''' </summary>
    Friend Function PointLoadIsZeroMagnitude(ByVal aZENLELIXPointLoad As rvtPointLoads) As Boolean

        If (aZENLELIXPointLoad.Fx = 0 AndAlso _
            aZENLELIXPointLoad.Fy = 0 AndAlso _
            aZENLELIXPointLoad.Fz = 0 AndAlso _
            aZENLELIXPointLoad.mx = 0 AndAlso _
            aZENLELIXPointLoad.mx = 0 AndAlso _
            aZENLELIXPointLoad.myy = 0 AndAlso _
            aZENLELIXPointLoad.mz = 0) Then

            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' True only when all six force and moment components at both the i end and the j end are
    ''' exactly zero.
    ''' </summary>
    Friend Function LineLoadIsZeroMagnitude(ByVal aZENLELIXLineLoad As rvtLineLoads) As Boolean

        If (aZENLELIXLineLoad.Fxi = 0 AndAlso _
            aZENLELIXLineLoad.Fyi = 0 AndAlso _
            aZENLELIXLineLoad.Fzi = 0 AndAlso _
            aZENLELIXLineLoad.Fxj = 0 AndAlso _
            aZENLELIXLineLoad.Fyj = 0 AndAlso _
            aZENLELIXLineLoad.Fzj = 0 AndAlso _
            aZENLELIXLineLoad.Mxi = 0 AndAlso _
            aZENLELIXLineLoad.Myi = 0 AndAlso _
            aZENLELIXLineLoad.Mzi = 0 AndAlso _
            aZENLELIXLineLoad.Mxj = 0 AndAlso _
            aZENLELIXLineLoad.Myj = 0 AndAlso _
            aZENLELIXLineLoad.Mzj = 0) Then

            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Decides whether a Revit line load should be erased and otherwise sets its geometry and end
    ''' vectors from the sum of every matching model record. There are four erase checks, in order.
    ''' With design import, each component the Revit load uses must be reported erased by the model.
    ''' No matching indices means the load is erased when importing geometry. For version 3 or 4
    ''' files, the first index must not be reported erased. Finally, the summed magnitudes must not
    ''' be all zero. The first three checks return Nothing and the last returns the indices; in
    ''' every case the caller records only the id once eraseIt is True.
    ''' </summary>
    Private Function UpdateOneRevitLineLoad(ByVal AutodeskModel As S_AutoDeskModel,
                                            ByRef aLineLoad As LineLoad,
                                            ByRef eraseIt As Boolean,
                                            ByVal logIt As Boolean
                                            ) As List(Of Integer)

        Dim findLoadNature As String = ""
        Dim aPara As Parameter = aLineLoad.Parameter(BuiltInParameter.LOAD_NATURE_PARAM)
        If aPara IsNot Nothing Then
            findLoadNature = aPara.AsString()
        End If

        If ImportDesigns Then
            'Tolerance for checking equality
            Dim myTol As Double = 6.852177964766101E-07

            ' A component counts as used when its absolute value at either end of the Revit load
            ' exceeds myTol.
            Dim Xused As Boolean = (Abs(aLineLoad.ForceVector1.X) > myTol) Or (Abs(aLineLoad.ForceVector2.X) > myTol)
            Dim Yused As Boolean = (Abs(aLineLoad.ForceVector1.Y) > myTol) Or (Abs(aLineLoad.ForceVector2.Y) > myTol)
            Dim Zused As Boolean = (Abs(aLineLoad.ForceVector1.Z) > myTol) Or (Abs(aLineLoad.ForceVector2.Z) > myTol)

            Dim Xsame As Boolean = Abs(aLineLoad.ForceVector1.X - aLineLoad.ForceVector2.X) < myTol
            Dim Ysame As Boolean = Abs(aLineLoad.ForceVector1.Y - aLineLoad.ForceVector2.Y) < myTol
            Dim Zsame As Boolean = Abs(aLineLoad.ForceVector1.Z - aLineLoad.ForceVector2.Z) < myTol

            Dim MXused As Boolean = (Abs(aLineLoad.MomentVector1.X) > myTol) Or (Abs(aLineLoad.MomentVector2.X) > myTol)
            Dim MYused As Boolean = (Abs(aLineLoad.MomentVector1.Y) > myTol) Or (Abs(aLineLoad.MomentVector2.Y) > myTol)
            Dim MZused As Boolean = (Abs(aLineLoad.MomentVector1.Z) > myTol) Or (Abs(aLineLoad.MomentVector2.Z) > myTol)

            Dim MXsame As Boolean = Abs(aLineLoad.MomentVector1.X - aLineLoad.MomentVector2.X) < myTol
            Dim MYsame As Boolean = Abs(aLineLoad.MomentVector1.Y - aLineLoad.MomentVector2.Y) < myTol
            Dim MZsame As Boolean = Abs(aLineLoad.MomentVector1.Z - aLineLoad.MomentVector2.Z) < myTol

            Dim magnSame As Boolean
            If Xsame AndAlso Ysame AndAlso
               Zsame AndAlso
               MXsame AndAlso
               MYsame Then
                magnSame = MZsame
            Else
                magnSame = False
            End If

            ' A component counts as absent when the Revit load does not use it or the model
            ' reports it erased. For example, a load carrying only Z force gets True for all five
            ' other components, so it is erased exactly when the model reports its Z component
            ' erased.
            Dim Xwasnt As Boolean = (Not Xused) Or AutodeskModel.wasLineLoadXErased(aLineLoad.UniqueId, findLoadNature)
            Dim Ywasnt As Boolean = (Not Yused) Or AutodeskModel.wasLineLoadYErased(aLineLoad.UniqueId, findLoadNature)
            Dim Zwasnt As Boolean = (Not Zused) Or AutodeskModel.wasLineLoadZErased(aLineLoad.UniqueId, findLoadNature)

            Dim mxwasnt As Boolean = (Not MXused) Or AutodeskModel.wasLineLoadMXErased(aLineLoad.UniqueId, findLoadNature)
            Dim mywasnt As Boolean = (Not MYused) Or AutodeskModel.wasLineLoadMYErased(aLineLoad.UniqueId, findLoadNature)
            Dim mzwasnt As Boolean = (Not MZused) Or AutodeskModel.wasLineLoadMZErased(aLineLoad.UniqueId, findLoadNature)

            ' eraseIt becomes the AND of all six absent flags, which overwrites whatever the
            ' caller passed in.
            If Xwasnt AndAlso Ywasnt AndAlso Zwasnt AndAlso
               mxwasnt AndAlso mywasnt Then
                eraseIt = mzwasnt
            Else
                eraseIt = False
            End If

            If eraseIt Then
                Return Nothing
            End If
        End If

        Dim AutoDeskIndices As List(Of Integer) = AutodeskModel.GetRevitLineLoadIndices(aLineLoad.Id.IntegerValue,
                                                                                        aLineLoad.UniqueId, findLoadNature)
        If AutoDeskIndices Is Nothing Then
            If ImportGeometry Then
                eraseIt = True
            End If
            Return Nothing
        End If

        If EXRFileVersionNumber = 3 OrElse EXRFileVersionNumber = 4 Then
            ' For these file versions, only the first matched index is checked for erasure.
            ' eraseIt is overwritten here, with False whenever the load is kept.
            eraseIt = (ImportGeometry And
                       AutodeskModel.wasEtabs9LineLoadErased(AutoDeskIndices.First()))

            If eraseIt Then
                Return Nothing
            End If
        End If

        Dim Fxi As Double = 0
        Dim Fxj As Double = 0
        Dim Fyi As Double = 0
        Dim Fyj As Double = 0
        Dim Fzi As Double = 0
        Dim Fzj As Double = 0

        Dim Mxi As Double = 0
        Dim Mxj As Double = 0
        Dim Myi As Double = 0
        Dim Myj As Double = 0
        Dim Mzi As Double = 0
        Dim Mzj As Double = 0

        Dim aLoadCaseName As String = ""
        ' The id starts invalid so that the first loop pass looks up a case. The first record
        ' whose case name resolves sets the case, and later records' case names are ignored.
        Dim aLoadCaseId As ElementId = New ElementId(ElementId.InvalidElementId.IntegerValue)
        Dim P1 As New XYZ
        Dim P2 As New XYZ

        ' The loads of all matched records are added component by component; two records with Fzi
        ' of -2 and -3 give Fzi -5. P1 and P2 are overwritten on each pass, so the last record's
        ' end coordinates set the geometry.
        For Each AutoDeskIndex As Integer In AutoDeskIndices

            Dim ZENLELIXLineLoads As rvtLineLoads = AutodeskModel.RevitLineLoads(AutoDeskIndex)

            If aLoadCaseId = ElementId.InvalidElementId Then
                aLoadCaseId = modImportNew.FindLoadCaseIdFromName(ZENLELIXLineLoads.LoadCaseName)
            End If

            Fxi += ZENLELIXLineLoads.Fxi
            Fxj += ZENLELIXLineLoads.Fxj

            Fyi += ZENLELIXLineLoads.Fyi
            Fyj += ZENLELIXLineLoads.Fyj

            Fzi += ZENLELIXLineLoads.Fzi
            Fzj += ZENLELIXLineLoads.Fzj


            Mxi += ZENLELIXLineLoads.Mxi
            Mxj += ZENLELIXLineLoads.Mxj

            Myi += ZENLELIXLineLoads.Myi
            Myj += ZENLELIXLineLoads.Myj

            Mzi += ZENLELIXLineLoads.Mzi
            Mzj += ZENLELIXLineLoads.Mzj


            '******get CIS/2 end coordinates
            P1 = New XYZ(ZENLELIXLineLoads.xi, ZENLELIXLineLoads.Yi, ZENLELIXLineLoads.zi)
            P2 = New XYZ(ZENLELIXLineLoads.Xj, ZENLELIXLineLoads.Yj, ZENLELIXLineLoads.zj)
        Next AutoDeskIndex

        ' The sums are tested for exact zero, so two records of +4 and -4 cancel each other and
        ' the load is flagged for erasure.
        If (Fxi = 0 AndAlso Fxj = 0 AndAlso Fyi = 0 AndAlso Fyj = 0 AndAlso Fzi = 0 AndAlso Fzj = 0) AndAlso
           (Mxi = 0 AndAlso Mxj = 0 AndAlso Myi = 0 AndAlso Myj = 0 AndAlso Mzi = 0 AndAlso Mzj = 0) Then

            eraseIt = True
            Return AutoDeskIndices
        End If

        Try

            'Set start/end location and check if flipped
            Dim theLocation As Autodesk.Revit.DB.Location = aLineLoad.Location
            Dim startEndSame As Boolean = False
            ' Only a curve-based location is repositioned. SameCurveLocation compares with a
            ' tolerance of 0, returns the original curve ends and sets startEndSame, which the
            ' code below uses to swap the i and j values.
            If ImportGeometry And TypeOf (theLocation) Is Autodesk.Revit.DB.LocationCurve Then
                'Set location from CIS/2
                Dim origCurveStart As New XYZ(0, 0, 0)
                Dim origCurveEnd As New XYZ(0, 0, 0)
                Dim locCurve As Autodesk.Revit.DB.LocationCurve = TryCast(theLocation, Autodesk.Revit.DB.LocationCurve)
                If Not ZenleLixXRevitGeom.SameCurveLocation(AutodeskModel, locCurve.Curve, P1, P2, 0, startEndSame, origCurveStart, origCurveEnd) Then
                    ' As with point loads, the pin is cleared first, and a pin that is still set
                    ' leads to a warning instead of a move.
                    If aLineLoad.Pinned Then
                        aLineLoad.Pinned = False
                    End If

                    If Not aLineLoad.Pinned Then
                        ' Line.CreateBound throws for points that are too close together; that
                        ' exception reaches the Catch below and becomes a warning.
                        locCurve.Curve = Line.CreateBound(P1, P2)
                        LogMove("Line Load", aLineLoad.Id, ZenleLixXRevitGeom.MidPointXYZ(origCurveStart, origCurveEnd))
                    Else
                        AddWarning("its being pinned", aLineLoad.Id.IntegerValue, "move line load")
                    End If

                End If

            End If

            'Update force end locations and check if flipped
            If ImportDesigns Then
                'Flip back if we moved end locations
                Dim fv1NewRev As New XYZ(If(startEndSame, Fxj, Fxi),
                                    If(startEndSame, Fyj, Fyi),
                                    If(startEndSame, Fzj, Fzi))
                Dim fv1Changed As Boolean
                fv1Changed = Not fv1NewRev.IsAlmostEqualTo(aLineLoad.ForceVector1)

                Dim mv1NewRev As New XYZ(If(startEndSame, Mxj, Mxi),
                                         If(startEndSame, Myj, Myi),
                                         If(startEndSame, Mzj, Mzi))
                Dim mv1Changed As Boolean
                mv1Changed = Not mv1NewRev.IsAlmostEqualTo(aLineLoad.MomentVector1)

                Dim fv2NewRev As New XYZ(If(startEndSame, Fxi, Fxj),
                                         If(startEndSame, Fyi, Fyj),
                                         If(startEndSame, Fzi, Fzj))
                Dim fv2Changed As Boolean
                fv2Changed = Not fv2NewRev.IsAlmostEqualTo(aLineLoad.ForceVector2)

                Dim mv2NewRev As New XYZ(If(startEndSame, Mxi, Mxj),
                                         If(startEndSame, Myi, Myj),
                                         If(startEndSame, Mzi, Mzj))
                Dim mv2Changed As Boolean
                mv2Changed = Not mv2NewRev.IsAlmostEqualTo(aLineLoad.MomentVector2)

                If fv1Changed Then aLineLoad.ForceVector1 = fv1NewRev

                If mv1Changed Then aLineLoad.MomentVector1 = mv1NewRev

                If fv2Changed Then aLineLoad.ForceVector2 = fv2NewRev

                If mv2Changed Then
                    aLineLoad.MomentVector2 = mv2NewRev
                End If

                If (fv1Changed Or mv1Changed Or fv2Changed Or mv2Changed) Then
                    LogChange("Changed Line Load  Magnitude", aLineLoad.Id, "")
                End If

                'Update load case
                If aLoadCaseId <> ElementId.InvalidElementId AndAlso
                   aLineLoad.LoadCaseId <> aLoadCaseId Then

                    aLineLoad.LoadCaseId = aLoadCaseId
                    Dim rvtLoadCase As LoadCase = TryCast(pApplication.ActiveUIDocument.Document.GetElement(aLoadCaseId), LoadCase)
                    If rvtLoadCase IsNot Nothing Then
                        LogChange("Changed Line Load load case", aLineLoad.Id, "to " & rvtLoadCase.Name)
                    End If
                End If
            End If

        Catch ex As Exception
            ' A failure here is logged, and the indices are still returned, so the load stays
            ' matched and is not erased.
            AddWarning(ex.Message, aLineLoad.Id.IntegerValue, "update line load")
        End Try

        Return AutoDeskIndices

    End Function


    ''' <summary>
    ''' True only when all three load components are exactly zero, with no tolerance.
    ''' </summary>
    Friend Function AreaLoadIsZeroMagnitude(ByVal aZENLELIXAreaLoad As rvtAreaLoads) As Boolean

        If (aZENLELIXAreaLoad.LoadX = 0 AndAlso _
            aZENLELIXAreaLoad.LoadY = 0 AndAlso _
            aZENLELIXAreaLoad.LoadZ = 0) Then

            Return True
        Else
            Return False
        End If

    End Function


End Module
