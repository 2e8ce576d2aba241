' Carries imported line data onto placed Revit structural members: end releases for columns and
' framing, the member rotation angle, and rigid-link end offsets, plus loading the column or
' framing family a member needs. Each release update reads the current release type and maps the
' six-value release list from the source line to a type code with ComputeReleasesRevitType. It
' writes that code if it differs, and when both the computed and stored codes are 3 it writes the
' six components through one of the SetRevitUser* helpers. Failures become AddWarning entries
' instead of exceptions, and real changes reach LogChange only when logIt is set.
Imports System.Math
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Partial Module modImport

#Region "Module Specific Variables"
#End Region

    ''' <summary>
    ''' Sets the bottom and top release types of one column from the first and last source lines, so
    ''' a column built from several lines takes its bottom from the first and its top from the last.
    ''' Truss members are left untouched. The bottom is fully processed before the top, and an
    ''' exception in either stops the rest and becomes a single warning.
    ''' </summary>
    Friend Sub UpdateOneColumnEndReleases(FirstLine As rvtLines, lastLine As rvtLines,
                                              upsideDown1 As Boolean, upsideDown2 As Boolean, elem As FamilyInstance, logIt As Boolean)
        Dim bStartChanged As Boolean
        Dim bEndChanged As Boolean
        If Not IsATrussMember(elem.Id) Then 'skip truss member for now
            ' When the first line runs upside down, its end releases describe the column bottom,
            ' so the start and end lists are swapped for that side only.
            Dim NewStartRel As List(Of Integer) = If(upsideDown1, FirstLine.EndReleases, FirstLine.StartReleases)
            ' The top side checks its own flag, because the last line can be oriented differently
            ' from the first.
            Dim newEndRel As List(Of Integer) = If(upsideDown2, lastLine.StartReleases, lastLine.EndReleases)

            Dim currentLineType As ColumnLineType = FirstLine.LineType
            Dim AnalyticalMember As AnalyticalModel = elem.GetAnalyticalModel
            Dim realElem As Element = elem
            ' Release parameters are read from the analytical model when it exists and is enabled;
            ' otherwise they are read from the family instance itself.
            If AnalyticalMember IsNot Nothing AndAlso AnalyticalMember.IsEnabled Then
                realElem = AnalyticalMember
            End If
            Try
                ' do bottom releases on this column 
                Dim aiEndStartColumn As Integer = realElem.Parameter(BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_TYPE).AsInteger
                Dim ComputedEndStartColumn As Integer = ComputeReleasesRevitType(NewStartRel)
                ' A column that is already user-defined (3) and whose stored components equal the
                ' new list keeps type 3, even when the list would map to 0, 1 or 2. For example,
                ' stored 3 with components {0,0,0,1,1,1} and the same new list would compute 1,
                ' but stays 3, so the type is not switched.
                If aiEndStartColumn = 3 AndAlso GetColumnBottomReleasesList(realElem).SequenceEqual(NewStartRel) Then
                    ComputedEndStartColumn = 3
                End If
                ' The type is written only when it differs. bStartChanged reports whether the
                ' setter actually changed the stored value, and only then is the change logged.
                If aiEndStartColumn <> ComputedEndStartColumn Then
                    If Not RevitDBUtils.SetIntegerParameter(realElem, BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_TYPE, ComputedEndStartColumn, bStartChanged) Then
                        AddWarning("", elem.Id.IntegerValue, "Unable to set column bottom releases")
                    Else
                        ' The stored value is read again after the write so that the type-3 check
                        ' below uses what the element really holds.
                        aiEndStartColumn = realElem.Parameter(BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_TYPE).AsInteger
                        If logIt And bStartChanged Then
                            LogChange("Changed Column bottom releases", elem.Id, "")
                        End If
                    End If
                End If
                ' Components are written only when both the desired and the stored type are 3. If
                ' setting the type to 3 failed, the components are skipped, because a warning has
                ' already been added.
                If ComputedEndStartColumn = 3 And aiEndStartColumn = 3 Then
                    If Not SetRevitUserBottomReleases(realElem, NewStartRel, logIt) Then
                        AddWarning("", elem.Id.IntegerValue, "Unable to set column bottom releases")
                    End If
                End If

                ' do end 
                Dim aiEndColumnRelease As Integer = realElem.Parameter(BuiltInParameter.STRUCTURAL_TOP_RELEASE_TYPE).AsInteger
                Dim ComputedEndColumnRelease As Integer = ComputeReleasesRevitType(newEndRel)
                ' The top follows the same rules as the bottom, using the top release parameters.
                If aiEndColumnRelease = 3 AndAlso GetColumnTopReleasesList(realElem).SequenceEqual(newEndRel) Then
                    ComputedEndColumnRelease = 3
                End If
                If aiEndColumnRelease <> ComputedEndColumnRelease Then
                    If Not RevitDBUtils.SetIntegerParameter(realElem, BuiltInParameter.STRUCTURAL_TOP_RELEASE_TYPE, ComputedEndColumnRelease, bEndChanged) Then
                        AddWarning("", elem.Id.IntegerValue, "Unable to set column top releases")
                    Else
                        aiEndColumnRelease = realElem.Parameter(BuiltInParameter.STRUCTURAL_TOP_RELEASE_TYPE).AsInteger
                        If logIt And bEndChanged Then
                            LogChange("Changed Column top releases", elem.Id, "")
                        End If
                    End If
                End If
                If ComputedEndColumnRelease = 3 And aiEndColumnRelease = 3 Then
                    If Not SetRevitUserTopReleases(realElem, newEndRel, logIt) Then
                        AddWarning("", elem.Id.IntegerValue, "Unable to set column top releases")
                    End If
                End If
            Catch ex As Exception
                ' An exception here, for example from a release list shorter than six items or a
                ' missing parameter, is reported against the element, and any side not yet
                ' processed is left unchanged.
                AddWarning(ex.Message, elem.Id.IntegerValue, "set member releases ")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Applies start and end releases of one framing member from a single source line. Unlike
    ''' columns, it requires an enabled analytical model and writes only to that model. ByRef is not
    ''' needed for the result here, because the instance itself is never reassigned.
    ''' </summary>
    Friend Sub UpdateOneFrameEndReleases(ZenlelixLine As rvtLines, reversed As Boolean, ByRef elem As FamilyInstance, logIt As Boolean)
        Dim bStartChanged As Boolean
        Dim bEndChanged As Boolean
        If Not IsATrussMember(elem.Id) Then 'skip truss member for now
            ' A reversed line means the member runs opposite to the source line, so start and end
            ' release lists are swapped together.
            Dim newStartRel As List(Of Integer) = If(reversed, ZenlelixLine.EndReleases, ZenlelixLine.StartReleases)
            Dim newEndRel As List(Of Integer) = If(reversed, ZenlelixLine.StartReleases, ZenlelixLine.EndReleases)

            Dim currentLineType As ColumnLineType = ZenlelixLine.LineType
            Dim AnalyticalMember As AnalyticalModel = elem.GetAnalyticalModel
            ' Without an enabled analytical model there is nothing to write, so the method warns
            ' and returns before the Try block.
            If AnalyticalMember Is Nothing OrElse Not AnalyticalMember.IsEnabled Then
                AddWarning("", elem.Id.IntegerValue, "Unable to set framing member releases")
                Return
            End If
            Try
                ' do start 
                Dim aiStartFrameRelease As Integer = AnalyticalMember.Parameter(BuiltInParameter.STRUCTURAL_START_RELEASE_TYPE).AsInteger
                Dim ComputedStartFrameRelease As Integer = ComputeReleasesRevitType(newStartRel)
                ' The same rule as for columns applies: an existing user-defined type whose
                ' components already match the new list stays 3 rather than being reduced to 0, 1
                ' or 2.
                If aiStartFrameRelease = 3 AndAlso GetStartFrameReleasesList(AnalyticalMember).SequenceEqual(newStartRel) Then
                    ComputedStartFrameRelease = 3
                End If
                If aiStartFrameRelease <> ComputedStartFrameRelease Then
                    If Not RevitDBUtils.SetIntegerParameter(AnalyticalMember, BuiltInParameter.STRUCTURAL_START_RELEASE_TYPE, ComputedStartFrameRelease, bStartChanged) Then
                        AddWarning("", elem.Id.IntegerValue, "Unable to set framing member start releases")
                    Else
                        aiStartFrameRelease = AnalyticalMember.Parameter(BuiltInParameter.STRUCTURAL_START_RELEASE_TYPE).AsInteger
                        If logIt And bStartChanged Then
                            LogChange("Changed Framing member start releases", elem.Id, "")
                        End If
                    End If
                End If
                If ComputedStartFrameRelease = 3 And aiStartFrameRelease = 3 Then
                    If Not SetRevitUserStartReleases(AnalyticalMember, newStartRel, logIt) Then
                        AddWarning("", elem.Id.IntegerValue, "Unable to set framing member start releases")
                    End If
                End If

                ' do end
                Dim aiEndFrameRelease As Integer = AnalyticalMember.Parameter(BuiltInParameter.STRUCTURAL_END_RELEASE_TYPE).AsInteger
                Dim ComputedEndFrameRelease As Integer = ComputeReleasesRevitType(newEndRel)
                If aiEndFrameRelease = 3 AndAlso GetEndFrameReleaseslist(AnalyticalMember).SequenceEqual(newEndRel) Then
                    ComputedEndFrameRelease = 3
                End If
                If aiEndFrameRelease <> ComputedEndFrameRelease Then
                    If Not RevitDBUtils.SetIntegerParameter(AnalyticalMember, BuiltInParameter.STRUCTURAL_END_RELEASE_TYPE, ComputedEndFrameRelease, bEndChanged) Then
                        AddWarning("", elem.Id.IntegerValue, "Unable to set framing member end releases")
                    Else
                        aiEndFrameRelease = AnalyticalMember.Parameter(BuiltInParameter.STRUCTURAL_END_RELEASE_TYPE).AsInteger
                        If logIt And bEndChanged Then
                            LogChange("Changed Framing member end releases", elem.Id, "")
                        End If
                    End If
                End If
                If ComputedEndFrameRelease = 3 And aiEndFrameRelease = 3 Then
                    If Not SetRevitUserEndReleases(AnalyticalMember, newEndRel, logIt) Then
                        AddWarning("", elem.Id.IntegerValue, "Unable to set framing member end releases")
                    End If
                End If

            Catch ex As Exception
                AddWarning(ex.Message, elem.Id.IntegerValue, "set member releases ")
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Maps a six-item release list to the type code written into the release-type parameter. An
    ''' all-zero list gives 0, {0,0,0,1,1,1} gives 1, {0,0,0,0,1,1} gives 2, and anything else gives
    ''' 3. Example: {1,0,0,0,1,1} matches neither pattern and returns 3, after which the callers
    ''' write each component.
    ''' </summary>
    Private Function ComputeReleasesRevitType(someRel As List(Of Integer)) As Integer
        ' Static locals are built on the first call and then reused by every later call.
        Static UR As List(Of Integer) = New List(Of Integer) From {0, 0, 0, 1, 1, 1}
        Static UD As List(Of Integer) = New List(Of Integer) From {0, 0, 0, 0, 1, 1}

        ' With EXRFileVersionNumber equal to 3, every list maps to 0 whatever its contents. An
        ' empty list also returns 0, because All is true on an empty sequence.
        If EXRFileVersionNumber = 3 OrElse someRel.All(Function(item) item = 0) Then
            Return 0
        End If

        If someRel.SequenceEqual(UR) Then
            Return 1
        ElseIf someRel.SequenceEqual(UD) Then
            Return 2
        End If
        ' Lists of any length other than six never match either pattern, so they fall through to 3
        ' as well.
        Return 3 ' can't compute the user defined. Represent as such. We will set values later
    End Function

    ''' <summary>
    ''' Writes the six bottom release components of a column, first forcing the bottom type to 3 if
    ''' it is not already. It returns False if the type cannot be set or any component write fails.
    ''' </summary>
    Private Function SetRevitUserBottomReleases(ByRef elem As Element, startRel As List(Of Integer), logIt As Boolean) As Boolean
        Dim bChanged As Boolean
        ' The component parameters are only meaningful under type 3, so the type is set before any
        ' component. If that write fails, no component is touched.
        If elem.Parameter(BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_TYPE).AsInteger <> 3 AndAlso
            Not RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_TYPE, 3, bChanged) Then
            Return False
        End If
        ' '' must be updaing manually
        Dim bsLeft As Boolean
        Dim bsLatLeft As Boolean
        Dim bsVertLeft As Boolean
        Dim bsRight As Boolean
        Dim bsLatRight As Boolean
        Dim bsVertRight As Boolean
        ' Indices 0 to 5 map in order to FX, FY, FZ, MX, MY and MZ, so startRel must hold at least
        ' six items or the indexing throws to the caller's Try. AndAlso stops at the first failed
        ' write, leaving later components unset and their change flags False.
        Dim startGood As Boolean =
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_FX, startRel(0), bsLeft) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_FY, startRel(1), bsLatLeft) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_FZ, startRel(2), bsVertLeft) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_MX, startRel(3), bsRight) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_MY, startRel(4), bsLatRight) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_MZ, startRel(5), bsVertRight)

        ' A single log entry covers any mix of changed components. The type change made above is
        ' not counted in this flag.
        Dim changed As Boolean = bsLeft Or bsLatLeft Or bsVertLeft Or
                                bsRight Or bsLatRight Or bsVertRight
        If logIt And changed Then
            LogChange("Changed Column bottom releases", elem.Id, "")
        End If
        Return startGood
    End Function

    ''' <summary>
    ''' Top-side counterpart of SetRevitUserBottomReleases: it forces the top type to 3, then writes
    ''' endRel(0) to endRel(5) into the top FX to MZ parameters in that order.
    ''' </summary>
    Private Function SetRevitUserTopReleases(ByRef elem As Element, endRel As List(Of Integer), logIt As Boolean) As Boolean
        Dim bChanged As Boolean
        If elem.Parameter(BuiltInParameter.STRUCTURAL_TOP_RELEASE_TYPE).AsInteger <> 3 AndAlso
          Not RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_TOP_RELEASE_TYPE,
            3, bChanged) Then
            Return False
        End If

        ' '' must be updaing manually
        Dim beLeft As Boolean
        Dim beLatLeft As Boolean
        Dim beVertLeft As Boolean
        Dim beRight As Boolean
        Dim beLatRight As Boolean
        Dim beVertRight As Boolean
        Dim endGood As Boolean =
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_TOP_RELEASE_FX, endRel(0), beLeft) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_TOP_RELEASE_FY, endRel(1), beLatLeft) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_TOP_RELEASE_FZ, endRel(2), beVertLeft) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_TOP_RELEASE_MX, endRel(3), beRight) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_TOP_RELEASE_MY, endRel(4), beLatRight) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_TOP_RELEASE_MZ, endRel(5), beVertRight)

        Dim changed As Boolean = beLeft Or beLatLeft Or beVertLeft Or beRight Or beLatRight Or beVertRight
        If logIt And changed Then
            LogChange("Changed Column top releases", elem.Id, "")
        End If
        Return endGood
    End Function

    ''' <summary>
    ''' Writes the six start release components on a framing member's analytical model after making
    ''' sure the start type is 3. It uses the same short-circuit and logging rules as the column
    ''' helpers.
    ''' </summary>
    Private Function SetRevitUserStartReleases(ByRef elem As AnalyticalModel, startRel As List(Of Integer), logIt As Boolean) As Boolean
        Dim bChanged As Boolean
        If elem.Parameter(BuiltInParameter.STRUCTURAL_START_RELEASE_TYPE).AsInteger <> 3 AndAlso
            Not RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_START_RELEASE_TYPE, 3, bChanged) Then
            Return False
        End If
        ' '' must be updaing manually
        Dim sbLeft As Boolean
        Dim sbLatLeft As Boolean
        Dim sbVertLeft As Boolean
        Dim sbRight As Boolean
        Dim sbLatRight As Boolean
        Dim sbVertRight As Boolean
        Dim startGood As Boolean =
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_START_RELEASE_FX, startRel(0), sbLeft) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_START_RELEASE_FY, startRel(1), sbLatLeft) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_START_RELEASE_FZ, startRel(2), sbVertLeft) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_START_RELEASE_MX, startRel(3), sbRight) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_START_RELEASE_MY, startRel(4), sbLatRight) AndAlso
        RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_START_RELEASE_MZ, startRel(5), sbVertRight)

        Dim changed As Boolean = sbLeft Or sbLatLeft Or sbVertLeft Or sbRight Or sbLatRight Or sbVertRight
        If logIt And changed Then
            LogChange("Changed Framing member start releases", elem.Id, "")
        End If
        Return startGood
    End Function

    ''' <summary>
    ''' Writes the six end release components on the analytical model, forcing the end type to 3
    ''' first, and returns False at the first write that fails.
    ''' </summary>
    Private Function SetRevitUserEndReleases(ByRef elem As AnalyticalModel, endRel As List(Of Integer), logIt As Boolean) As Boolean
        Dim bChanged As Boolean
        If elem.Parameter(BuiltInParameter.STRUCTURAL_END_RELEASE_TYPE).AsInteger <> 3 AndAlso
                Not RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_END_RELEASE_TYPE, 3, bChanged) Then
            Return False
        End If
        ' '' must be updaing manually
        Dim seLeft As Boolean
        Dim seLatLeft As Boolean
        Dim seVertLeft As Boolean
        Dim seRight As Boolean
        Dim seLatRight As Boolean
        Dim seVertRight As Boolean
        Dim endGood As Boolean =
            RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_END_RELEASE_FX, endRel(0), seLeft) AndAlso
            RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_END_RELEASE_FY, endRel(1), seLatLeft) AndAlso
            RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_END_RELEASE_FZ, endRel(2), seVertLeft) AndAlso
            RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_END_RELEASE_MX, endRel(3), seRight) AndAlso
            RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_END_RELEASE_MY, endRel(4), seLatRight) AndAlso
            RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_END_RELEASE_MZ, endRel(5), seVertRight)

        Dim changed As Boolean = seLeft Or seLatLeft Or seVertLeft Or seRight Or seLatRight Or seVertRight
        If logIt And changed Then
            LogChange("Changed Framing member end releases", elem.Id, "")
        End If
        Return endGood
    End Function
    ''' <summary>
    ''' Sends the line's orientation angle to the routine for the member kind. Upright columns
    ''' placed by a point are rotated about that point; slanted columns and all other members get
    ''' their angle parameter set.
    ''' </summary>
    Private Sub UpdateOneFrameRotation(OneLine As rvtLines, reversed As Boolean,
                                       ByRef Elem As FamilyInstance, lt As Integer, logIt As Boolean)
        ' A reversed member runs opposite to the line, so the angle is negated. For example, 0.5
        ' rad becomes -0.5 rad.
        Dim rot As Double = If(reversed, -OneLine.OrientationAngle, OneLine.OrientationAngle)
        Dim IsColumn As Boolean = Elem.Category.Id.IntegerValue = BuiltInCategory.OST_StructuralColumns
        Try

            If IsColumn AndAlso Not isRevitSlantedColumn(Elem) Then
                Dim ptLoc As LocationPoint = TryCast(Elem.Location, LocationPoint)
                ' A non-slanted column without a point location is skipped silently, with no
                ' warning.
                If ptLoc Is Nothing Then
                    Return
                End If

                RotateVerticalColumn(Elem, ptLoc.Point, rot, ptLoc.Rotation, logIt)
            Else
                ' Slanted columns also arrive here, so SetFramingMemberRotation is not limited to
                ' beams and braces.
                SetFramingMemberRotation(Elem, rot, logIt)
            End If
        Catch ex As Exception
            AddWarning(ex.Message, Elem.Id.IntegerValue, "set member rotation")
        End Try
    End Sub


    ''' <summary>
    ''' Finds a usable angle parameter by trying three lookups in turn, then writes rot in radians
    ''' unless the current value is already equal to it within 0.001, allowing for a full 2π turn.
    ''' Truss members are skipped.
    ''' </summary>
    Private Sub SetFramingMemberRotation(famInstance As FamilyInstance, rot As Double, logIt As Boolean)
        If IsATrussMember(famInstance.Id) Then 'skip truss member for now
            Return
        End If
        ' Tolerance in radians, used both to accept a read-only parameter that already holds the
        ' target and to decide whether any write is needed.
        Dim margin As Double = 0.001
        Dim bApproves As Boolean
        Dim p As Parameter = famInstance.Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE)  'this works
        Dim currRot As Double
        ' '' this is nice. Makes sure we use the correct type of parameter
        If p IsNot Nothing Then
            currRot = p.AsDouble
            ' In VB, And binds tighter than Or, so a parameter is accepted when it is writable, or
            ' when it stores a Double already within margin of rot. A read-only parameter holding
            ' the right value therefore passes, and the equality test below then skips the write.
            bApproves = Not p.IsReadOnly Or p.StorageType = StorageType.Double And Abs(currRot - rot) < margin
        End If
        ' Second try: a parameter looked up by a fixed built-in parameter id, tested with the same
        ' acceptance rule.
        If Not bApproves Then
            ' '' older family
            p = famInstance.Parameter(CType(-1001573, BuiltInParameter))
            If p IsNot Nothing Then
                currRot = p.AsDouble
                bApproves = Not p.IsReadOnly Or p.StorageType = StorageType.Double And Abs(currRot - rot) < margin
            End If
        End If

        If Not bApproves Then
            '' just one more try. Certain type of behaviors suck in Revit
            Dim angleName As String = strAngle
            ' The third try looks the parameter up by display name, taking the name from the
            ' resources when Revit runs in simplified Chinese.
            If CurrentRevitLanguage = LanguageType.Chinese_Simplified Then
                angleName = My.Resources.Resources.strAngle
            End If
            p = famInstance.LookupParameter(angleName)
            If p IsNot Nothing Then
                currRot = p.AsDouble
                bApproves = Not p.IsReadOnly Or p.StorageType = StorageType.Double And Abs(currRot - rot) < margin
            End If
        End If
        ' When none of the three lookups is accepted, the member keeps its rotation and only a
        ' warning is recorded.
        If Not bApproves Then
            AddWarning("", famInstance.Id.IntegerValue, "Unable to set member rotation")
            Return
        End If
        ' '' we passed
        Dim bChanged As Boolean = False
        currRot = p.AsDouble
        ' Values that differ by a full turn count as equal. For example, currRot 6.2830 and rot 0
        ' give 6.2830 - 0 - 2π ≈ -0.0002, which is inside the 0.001 margin, so nothing is written.
        If Not (Abs(currRot - rot) < margin Or Abs(currRot - rot - 2 * PI) < margin Or Abs(currRot - rot + 2 * PI) < margin) Then
            If Not RevitDBUtils.SetDoubleParameter(p, rot, margin, bChanged) Then
                AddWarning("", famInstance.Id.IntegerValue, "Unable to set member rotation")
                Return
            Else
                ' '' convert rad to degrees
                Dim convCurr As Double = (rot - currRot) * 180.0 / PI
                ' The logged amount is the change in degrees. For example, rot 1.5708 and currRot
                ' 0 give (1.5708 - 0) × 180 / π ≈ 90.
                If logIt Then
                    LogChange("Rotated Framing member", famInstance.Id, "by " & convCurr.ToString)
                End If

            End If
        End If
    End Sub


    ''' <summary>
    ''' Picks the rigid-link offsets for the member's two ends. offsetI comes from the first line
    ''' and offsetJ from the last, and each is taken from the opposite link when that line is
    ''' reversed.
    ''' </summary>
    Friend Sub GetOneFrameZenleLixEndOffsets(firstLine As rvtLines, lastLine As rvtLines,
                                        reversed1 As Boolean, reversed2 As Boolean, ByRef offsetI As XYZ, ByRef offsetJ As XYZ)

        ' If the first line is reversed, its J link lies at the member's start.
        offsetI = If(reversed1, firstLine.RigidLinkJ.Offset, firstLine.RigidLinkI.Offset)

        offsetJ = If(reversed2, lastLine.RigidLinkI.Offset, lastLine.RigidLinkJ.Offset)
    End Sub

    ''' <summary>
    ''' Applies the two end offsets to the member's analytical model. It returns True when nothing
    ''' needed doing or all writes succeeded, and False with a warning when the model is missing or
    ''' disabled or a write throws.
    ''' </summary>
    Friend Function UpdateOneFrameEndOffsets(offsetI As XYZ, offsetJ As XYZ, ByRef Elem As FamilyInstance) As Boolean
        Try

            ' Zero offsets on both ends need no analytical model, so this case returns True even
            ' for members that lack one.
            If offsetI.IsZeroLength AndAlso offsetJ.IsZeroLength Then
                Return True
            End If

            ' The stored offsets are applied with the opposite sign. For example, offsetI (1, 0,
            ' 0) is set on the start as (-1, 0, 0).
            Dim negItem0 As XYZ = offsetI.Negate
            Dim negItem1 As XYZ = offsetJ.Negate

            Dim AnalyticalMember As AnalyticalModel = Elem.GetAnalyticalModel
            If AnalyticalMember Is Nothing OrElse Not AnalyticalMember.IsEnabled Then
                AddWarning("analytical model not found", Elem.Id.IntegerValue, "set member end offsets")
                Return False
            End If

            ' Each end is written only when its own offset is non-zero, so a zero end keeps
            ' whatever offset it already has.
            If Not offsetI.IsZeroLength Then AnalyticalMember.SetOffset(AnalyticalElementSelector.StartOrBottom, negItem0)
            If Not offsetJ.IsZeroLength Then AnalyticalMember.SetOffset(AnalyticalElementSelector.EndOrTop, negItem1)
        Catch ex As Exception
            AddWarning(ex.Message, Elem.Id.IntegerValue, "set member end offsets")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Loads one type of a column family from the file registered for the family name in
    ''' ColumnFamilyFilenames. An unknown name returns False without a warning, and a load exception
    ''' returns False with one.
    ''' </summary>
    Private Function LoadFamilyNameForColumn(inFamilyName As String, inSectionName As String) As Boolean
        If Not ColumnFamilyFilenames.ContainsKey(inFamilyName) Then
            Return False
        End If
        Try
            Dim sFamName As String = ColumnFamilyFilenames(inFamilyName)
            Dim famSymbol As FamilySymbol = Nothing
            Dim LoadingOptions As New continueloadingfamilyclass
            Dim doc As Document = pApplication.ActiveUIDocument.Document
            ' The result of LoadFamilySymbol is returned directly. The options object is passed so
            ' the load can proceed if the family is already present.
            Return doc.LoadFamilySymbol(sFamName, inSectionName, LoadingOptions, famSymbol)
        Catch ex As Exception
            AddWarning(ex.Message, 0, " load column family '" & inFamilyName & "'")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Routes a family load by member kind: lt 1 loads a column family, lt 2 or 3 loads a framing
    ''' family, and any other value returns False.
    ''' </summary>
    Friend Function LoadFamilyNameForMember(lt As Integer,
                                            inFamilyName As String, inSymbolName As String) As Boolean
        Select Case lt
            Case 1
                Return LoadFamilyNameForColumn(inFamilyName, inSymbolName)
            Case 2, 3
                Return LoadFamilyNameForBeam(inFamilyName, inSymbolName)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Loads one framing type from the file registered in FramingFamilyFilenames. After a
    ''' successful load it records every type of that family in ProjectFramingFamilyTypesByFamily,
    ''' so later lookups find sibling types without loading again.
    ''' </summary>
    Private Function LoadFamilyNameForBeam(inFamilyName As String, inSymbolName As String) As Boolean
        If Not FramingFamilyFilenames.ContainsKey(inFamilyName) Then
            Return False
        End If
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        Try
            Dim sFamName As String = FramingFamilyFilenames(inFamilyName)
            Dim LoadingOptions As New continueloadingfamilyclass
            Dim famSymbol As FamilySymbol = Nothing
            ' When LoadFamilySymbol returns False, no types are recorded, yet the method still
            ' returns True. False comes only from an unknown family name or an exception.
            If doc.LoadFamilySymbol(sFamName, inSymbolName, LoadingOptions, famSymbol) Then
                If famSymbol Is Nothing Then 'can this even happen?
                    Return True
                End If
                Dim famIDs As ICollection(Of ElementId) = famSymbol.Family.GetFamilySymbolIds
                For Each famtypeId As ElementId In famIDs
                    Dim newFamType As FamilySymbol = TryCast(doc.GetElement(famtypeId), FamilySymbol)
                    If newFamType Is Nothing Then Continue For
                    ' The key uses the family name passed through ImperialFamilyOrParameterName
                    ' together with the type name. Assigning through the indexer replaces an
                    ' existing entry with the same pair instead of failing on the duplicate.
                    Dim engName As String = RevitDBUtils.ImperialFamilyOrParameterName(newFamType.FamilyName)
                    Dim newPair As New PairStrings(engName, newFamType.Name)
                    ProjectFramingFamilyTypesByFamily(newPair) = newFamType
                Next
            End If
            ' True is reached both after a successful load and after a load that returned False.
            Return True
        Catch ex As Exception
            AddWarning(ex.Message, 0, "load framing family '" & inFamilyName & "'")
            Return False
        End Try
    End Function
End Module
