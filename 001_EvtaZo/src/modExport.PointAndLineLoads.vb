' Copies Revit point and line loads into module-level arrays for export, and maps load nature
' names to integer codes. Each ExportOne call first adds an XML element, then increments a shared
' counter and fills the array slot at that counter. The counter therefore serves as both the
' number of loads taken and the index of the newest slot. Reading the load runs inside a Try: any
' exception is logged through AddWarning and makes the call return False. After a successful fill,
' a line in sForm.lstActivity shows progress against the expected total.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Partial Module modExport
	''Load Variables...
	''Load Structures

    Public Function ConvertLoadNatureNameToInteger(ByVal loadNatureName As String) As Integer
        Select Case UCASEX(loadNatureName)
            Case "DEAD"
                Return -2005211
            Case "SUPER DEAD"
                Return 2
            Case "LIVE"
                Return -2005212
            Case "REDUCIBLE LIVE"
                Return 4
            Case "QUAKE"
                Return -2005218
            Case "WIND"
                Return -2005213
            Case "SNOW"
                Return -2005214
            Case "OTHER"
                Return -2005216
            Case "VEHICLE LIVE"
                Return 9
            Case "TEMPERATURE"
                Return -2005217
            Case "ROOF LIVE"
                Return -2005215
            Case "NOTIONAL"
                Return 12
            Case "PATTERN LIVE"
                Return 13
            Case "WAVE"
                Return 14
            Case "BRAKING"
                Return 15
            Case "CENTRIFUGAL"
                Return 16
            Case "FRICTION"
                Return 17
            Case "ICE"
                Return 18
            Case "WIND - LIVE LOAD"
                Return 19
            Case "HOR EARTH PR"
                Return 20
            Case "VER EARTH PR"
                Return 21
            Case "EARTH SURCH"
                Return 22
            Case "DOWNDRAG"
                Return 23
            Case "VEHICLE COLLISION"
                Return 24
            Case "VESSEL COLLISION"
                Return 25
            Case "TEMP GRAD"
                Return 26
            Case "SETTLEMENT"
                Return 27
            Case "SHRINKAGE"
                Return 28
            Case "CREEP"
                Return 29
            Case "WATER PR"
                Return 30
            Case "LL SURCHR"
                Return 31
            Case "LOCKED IN"
                Return 32
            Case "PEDESTRIAN LL"
                Return 33
            Case "PRESTRESS"
                Return 34
            Case "HYPERSTATIC"
                Return 35
            Case "BOUYANCY"
                Return 36
            Case "STREAM FLOW"
                Return 37
            Case "IMPACT"
                Return 38
            Case "CONSTRUCTION"
                Return 39
            Case "WEARING SURFACE"
                Return 40
            Case "WATER DL"
                Return 41
            Case "DEAD MANUFACTURE"
                Return 42
            Case "HYDROSTATIC"
                Return 43
            Case "PASSIVE EARTH PR"
                Return 44
            Case "ACTIVE EARTH PR"
                Return 45
            Case "PEDESTRIAN LL REDUCED"
                Return 46
            Case "SNOW HIGHALTITUDE"
                Return 47
            Case "EURO LOADMODEL1 CHARACTER"
                Return 48
            Case "EURO LOADMODEL1 FREQUENT"
                Return 49
            Case "EURO LOADMODEL2"
                Return 50
            Case "EURO LOADMODEL3"
                Return 51
            Case "EURO LOADMODEL4"
                Return 52
            Case "SEASTATE"
                Return 53
            Case "PERMIT VEH LIVE"
                Return 54
            Case "VEHICLE FATIGUE"
                Return 55
            Case "PERMIT VEH FATIGUE"
                Return 56
            Case "VEHICLE DEFLECTION"
                Return 57
            Case "HYPERSTATIC LOAD"
                Return -34
            Case "PRESTRESS-TRANSFER"
                Return -35
            Case "PATTERN LIVE - AUTO"
                Return -36
            Case "SEISMIC (DRIFT)"
                Return -37
            Case "SEISMIC VERTICAL"
                Return -50
            Case Else
                Return 0
        End Select
    End Function

	''' <summary>
	''' A Nothing load returns False before any XML element is added or the counter moves.
	''' </summary>
	Private Function ExportOnePointLoad(ByVal pointLoad As PointLoad) As Boolean
        If pointLoad Is Nothing Then Return False

		'create xml node for point load
		XMLMainElementAdd("PointLoad", "11", 0, Nothing, Nothing)

        ' The counter is incremented before the slot is written, so slots fill from index 1
        ' upward. The array's upper bound must be at least the number of loads exported.
        NumberRevitProjectPointLoads += 1
        Try
            With RevitProjectPointLoads(NumberRevitProjectPointLoads)
                .GUIDS.RevitGUID = pointLoad.UniqueId
                .ID = pointLoad.Id.IntegerValue
                RetrieveLoadETABSGUID(pointLoad, .GUIDS.ETABSGUID)
                .LoadCaseName = pointLoad.LoadCaseName

                ' The point's coordinates are stored as the Revit API returns them, with no unit
                ' conversion in this method.
                .x = pointLoad.Point.X
                .Y = pointLoad.Point.Y
                .Z = pointLoad.Point.Z

                .Fx = pointLoad.ForceVector.X
                .Fy = pointLoad.ForceVector.Y
                .Fz = pointLoad.ForceVector.Z
                .Mx = pointLoad.MomentVector.X
                .myy = pointLoad.MomentVector.Y
                .MZ = pointLoad.MomentVector.Z
            End With
        Catch ex As Exception
            ' Any exception inside the Try, including an index past the array's bound, is logged
            ' against the element id with this context text, and the method returns False.
            AddWarning(ex.Message, pointLoad.Id.IntegerValue, "export point load")
            Return False
        End Try

        ' Limits progress updates to the first load, every fifth load and the last expected load.
        ' For example, with MaxRevitPointLoads = 12 the line is rewritten at counts 1, 5, 10 and
        ' 12. VB Or evaluates all three comparisons. Items(9) must already exist in the list.
        If NumberRevitProjectPointLoads = 1 Or NumberRevitProjectPointLoads Mod 5 = 0 Or NumberRevitProjectPointLoads = MaxRevitPointLoads Then
            sForm.lstActivity.Items(9) = "  Total Point Loads Processed..." & "(" & Trim(Str(NumberRevitProjectPointLoads)) & "/" & Trim(Str(MaxRevitPointLoads)) & ")"
            sForm.lstActivity.Refresh()
        End If

        Return True
    End Function
    ''Export a Line Load
    Private Function ExportOneLineLoad(ByVal lineLoad As LineLoad) As Boolean
        ' As with point loads, Nothing returns False before the XML element is added or the
        ' counter changes.
        If lineLoad Is Nothing Then Return False


        'create xml node for line load
		XMLMainElementAdd("LineLoad", "12", 0, Nothing, Nothing)

        ' The same increment-then-fill order applies: RevitProjectLineLoads is indexed from 1 by
        ' the running count.
        NumberRevitProjectLineLoads += 1
        Try
            With RevitProjectLineLoads(NumberRevitProjectLineLoads)
                .GUIDS.RevitGUID = lineLoad.UniqueId
                .ID = lineLoad.Id.IntegerValue
                RetrieveLoadETABSGUID(lineLoad, .GUIDS.ETABSGUID)
                .LoadCaseName = lineLoad.LoadCaseName

                ' The start point fills the i-end fields and the end point fills the j-end fields.
                .xi = lineLoad.StartPoint.X
                .Yi = lineLoad.StartPoint.Y
                .Zi = lineLoad.StartPoint.Z

                .xj = lineLoad.EndPoint.X
                .Yj = lineLoad.EndPoint.Y
                .Zj = lineLoad.EndPoint.Z


                ' ForceVector1 and MomentVector1 go to the i-end fields, pairing them with
                ' StartPoint. ForceVector2 and MomentVector2 go to the j-end fields, pairing them
                ' with EndPoint.
                .Fxi = lineLoad.ForceVector1.X
                .Fyi = lineLoad.ForceVector1.Y
                .Fzi = lineLoad.ForceVector1.Z

                .Mxi = lineLoad.MomentVector1.X
                .Myi = lineLoad.MomentVector1.Y
                .Mzi = lineLoad.MomentVector1.Z

                .Fxj = lineLoad.ForceVector2.X
                .Fyj = lineLoad.ForceVector2.Y
                .Fzj = lineLoad.ForceVector2.Z
                .Mxj = lineLoad.MomentVector2.X
                .Myj = lineLoad.MomentVector2.Y
                .Mzj = lineLoad.MomentVector2.Z
            End With
        Catch ex As Exception
            ' Failures are logged against the line load's element id with their own context text,
            ' and the method reports False.
            AddWarning(ex.Message, lineLoad.Id.IntegerValue, "export line load")
            Return False
        End Try

        ' Uses the same throttle as point loads, but writes to Items(10) and checks against
        ' MaxRevitLineLoads.
        If NumberRevitProjectLineLoads = 1 Or NumberRevitProjectLineLoads Mod 5 = 0 Or NumberRevitProjectLineLoads = MaxRevitLineLoads Then
            sForm.lstActivity.Items(10) = "  Total Line Loads Processed..." & "(" & Trim(Str(NumberRevitProjectLineLoads)) & "/" & Trim(Str(MaxRevitLineLoads)) & ")"
            sForm.lstActivity.Refresh()
        End If

        ' True means the slot at NumberRevitProjectLineLoads was fully populated.
        Return True
	End Function
End Module
