Option Strict Off
Option Explicit On

Imports System.Math
Imports Autodesk.Revit.DB

''' <summary>
''' Point, curve and polygon helpers. Lengths are in feet. Two points are the same when every
''' coordinate differs by no more than the tolerance (0.01 where the caller passes none).
''' </summary>
Module ZenleLixXRevitGeom

    Private Const PointTol As Double = 0.01

    ''' <summary>
    ''' Orders points by X, then Y, then Z; coordinates within the tolerance count as equal, so
    ''' points that SameDBXYZs calls the same are one key.
    ''' </summary>
    Friend Class DBXYZCompare
        Implements IComparer(Of XYZ)
        Private ReadOnly mTolerance As Double

        Friend Sub New(ByVal tolerance As Double)
            mTolerance = tolerance
        End Sub

        Public Function Compare(ByVal a As XYZ, ByVal b As XYZ) As Integer Implements IComparer(Of XYZ).Compare
            If Abs(a.X - b.X) > mTolerance Then Return If(a.X < b.X, -1, 1)
            If Abs(a.Y - b.Y) > mTolerance Then Return If(a.Y < b.Y, -1, 1)
            If Abs(a.Z - b.Z) > mTolerance Then Return If(a.Z < b.Z, -1, 1)
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' One curve of a connected loop and the end the loop walks it from.
    ''' </summary>
    Friend Class CurveAndStartPoint
        Friend mCurve As Curve
        Friend mstartPoint As XYZ

        Friend Sub New(ByVal aCurve As Curve, ByVal startPoint As XYZ)
            mCurve = aCurve
            mstartPoint = startPoint
        End Sub
    End Class

    Friend Function SameDBXYZs(ByVal a As XYZ, ByVal b As XYZ, ByVal tol As Double) As Boolean
        Return Abs(a.X - b.X) <= tol AndAlso Abs(a.Y - b.Y) <= tol AndAlso Abs(a.Z - b.Z) <= tol
    End Function

    Friend Function SamePoints(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double,
                               ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double) As Boolean
        Return Abs(x1 - x2) <= PointTol AndAlso Abs(y1 - y2) <= PointTol AndAlso Abs(z1 - z2) <= PointTol
    End Function

    Friend Function MidPointXYZ(ByVal a As XYZ, ByVal b As XYZ) As XYZ
        Return New XYZ((a.X + b.X) / 2, (a.Y + b.Y) / 2, (a.Z + b.Z) / 2)
    End Function

    ''' <summary>
    ''' True when c1 and c2 (Nothing gives False) share an end; end1 and end2 tell which end of
    ''' each (0 or 1). End 1 of c1 is tried first, so a curve sharing both ends keeps its direction.
    ''' </summary>
    Friend Function CurvesCommonEnds(ByVal c1 As Curve, ByVal c2 As Curve, ByRef end1 As Integer, ByRef end2 As Integer) As Boolean
        If c1 Is Nothing OrElse c2 Is Nothing Then Return False
        For i As Integer = 1 To 0 Step -1
            For j As Integer = 0 To 1
                If SameDBXYZs(c1.GetEndPoint(i), c2.GetEndPoint(j), PointTol) Then
                    end1 = i
                    end2 = j
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when going from p1 to p2 runs the same way as the curve from its end 0 to its end 1.
    ''' </summary>
    Friend Function PointsMatchCurveOrientation(ByVal p1 As XYZ, ByVal p2 As XYZ, ByVal c As Curve) As Boolean
        Return (p2 - p1).DotProduct(c.GetEndPoint(1) - c.GetEndPoint(0)) >= 0
    End Function

    ''' <summary>
    ''' Chains the curves into loops by shared ends. Each loop starts with the first curve left over
    ''' and ends when it returns to its start or no curve continues it.
    ''' </summary>
    Friend Function ConnectAreaCurves(ByVal curves As IList(Of Curve)) As List(Of List(Of CurveAndStartPoint))
        Dim loops As New List(Of List(Of CurveAndStartPoint))
        Dim curvesLeft As New List(Of Curve)(curves)
        While curvesLeft.Count > 0
            Dim oneLoop As New List(Of CurveAndStartPoint)
            Dim crv As Curve = curvesLeft(0)
            curvesLeft.RemoveAt(0)
            Dim startEnd As Integer = 0
            Dim loopStart As XYZ = crv.GetEndPoint(0)
            Do
                oneLoop.Add(New CurveAndStartPoint(crv, crv.GetEndPoint(startEnd)))
                Dim ptFin As XYZ = crv.GetEndPoint(1 - startEnd)
                If SameDBXYZs(ptFin, loopStart, PointTol) Then Exit Do
                crv = Nothing
                For i As Integer = 0 To curvesLeft.Count - 1
                    For j As Integer = 0 To 1
                        If SameDBXYZs(curvesLeft(i).GetEndPoint(j), ptFin, PointTol) Then
                            crv = curvesLeft(i)
                            startEnd = j
                            Exit For
                        End If
                    Next
                    If crv IsNot Nothing Then
                        curvesLeft.RemoveAt(i)
                        Exit For
                    End If
                Next
            Loop While crv IsNot Nothing
            loops.Add(oneLoop)
        End While
        Return loops
    End Function

    ''' <summary>
    ''' Of the lowest points (Z within 0.01 of the least), the first in X-then-Y order; Nothing for
    ''' an empty set. The set must be ordered by DBXYZCompare.
    ''' </summary>
    Friend Function GetLowerLeftCorner(ByVal pts As SortedSet(Of XYZ)) As XYZ
        If pts.Count = 0 Then Return Nothing
        Dim zLow As Double = pts.Select(Function(p) p.Z).Min()
        Return pts.First(Function(p) p.Z - zLow <= PointTol)
    End Function

    ''' <summary>
    ''' Of the lowest points, the last in X-then-Y order, so with GetLowerLeftCorner it gives the
    ''' two ends of the base of a vertical rectangle; Nothing for an empty set.
    ''' </summary>
    Friend Function GetUpperRightCorner(ByVal pts As SortedSet(Of XYZ)) As XYZ
        If pts.Count = 0 Then Return Nothing
        Dim zLow As Double = pts.Select(Function(p) p.Z).Min()
        Return pts.Last(Function(p) p.Z - zLow <= PointTol)
    End Function

    ''' <summary>
    ''' Area of the polygon through points 1 to n (1-based arrays), closed back to point 1. It is
    ''' signed: positive when the points run counterclockwise seen from the positive side of the
    ''' axis the polygon's normal is closest to (from above for a level polygon).
    ''' </summary>
    Friend Function PolygonArea3D(ByVal n As Integer, ByVal x As Double(), ByVal y As Double(), ByVal z As Double()) As Double
        Dim nx As Double = 0, ny As Double = 0, nz As Double = 0
        For i As Integer = 1 To n
            Dim j As Integer = If(i = n, 1, i + 1)
            nx += (y(i) - y(j)) * (z(i) + z(j))
            ny += (z(i) - z(j)) * (x(i) + x(j))
            nz += (x(i) - x(j)) * (y(i) + y(j))
        Next
        Dim area As Double = Sqrt(nx * nx + ny * ny + nz * nz) / 2
        Dim major As Double = nz
        If Abs(ny) > Abs(major) Then major = ny
        If Abs(nx) > Abs(major) Then major = nx
        Return If(major < 0, -area, area)
    End Function

    ''' <summary>
    ''' Coefficients of the load L = a*x + b*y + c*z that takes the value load1, load2, load3 at the
    ''' three points (Cramer's rule). The three points and the origin must not lie in one plane.
    ''' </summary>
    Friend Sub SolveForLoadingCoeff(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal load1 As Double,
                                    ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByVal load2 As Double,
                                    ByVal x3 As Double, ByVal y3 As Double, ByVal z3 As Double, ByVal load3 As Double,
                                    ByRef a As Double, ByRef b As Double, ByRef c As Double)
        Dim det As Double = x1 * (y2 * z3 - z2 * y3) - y1 * (x2 * z3 - z2 * x3) + z1 * (x2 * y3 - y2 * x3)
        a = (load1 * (y2 * z3 - z2 * y3) - y1 * (load2 * z3 - z2 * load3) + z1 * (load2 * y3 - y2 * load3)) / det
        b = (x1 * (load2 * z3 - z2 * load3) - load1 * (x2 * z3 - z2 * x3) + z1 * (x2 * load3 - load2 * x3)) / det
        c = (x1 * (y2 * load3 - load2 * y3) - y1 * (x2 * load3 - load2 * x3) + load1 * (x2 * y3 - y2 * x3)) / det
    End Sub

    ''' <summary>
    ''' Pairs the curve's ends with p1 and p2 the way round that fits best (reversed when end 0 goes
    ''' with p2). move0 and move1 take the ends paired with p1 and p2 onto them. True when both match.
    ''' </summary>
    Private Function SameEnds(ByVal c As Curve, ByVal p1 As XYZ, ByVal p2 As XYZ, ByRef reversed As Boolean,
                              ByRef move0 As XYZ, ByRef move1 As XYZ) As Boolean
        Dim e0 As XYZ = c.GetEndPoint(0)
        Dim e1 As XYZ = c.GetEndPoint(1)
        reversed = e0.DistanceTo(p2) + e1.DistanceTo(p1) < e0.DistanceTo(p1) + e1.DistanceTo(p2)
        If reversed Then
            Dim temp As XYZ = e0
            e0 = e1
            e1 = temp
        End If
        move0 = p1 - e0
        move1 = p2 - e1
        Return SameDBXYZs(e0, p1, PointTol) AndAlso SameDBXYZs(e1, p2, PointTol)
    End Function

    Private Function SameArcShape(ByVal c As Curve, ByVal arc As modVer3.rvtArcs) As Boolean
        Dim a As Arc = TryCast(c, Arc)
        Return a IsNot Nothing AndAlso Abs(a.Radius - arc.radius) <= PointTol AndAlso SameDBXYZs(a.Center, arc.CenterPoint, PointTol)
    End Function

    ''' <summary>
    ''' True when c is an arc with the record's ends (either way round), center and radius.
    ''' move0 and move1 take the curve's ends onto the record's start and end.
    ''' </summary>
    Friend Function SameArcLocation(ByVal c As Curve, ByVal arc As modVer3.rvtArcs, ByRef move0 As XYZ, ByRef move1 As XYZ) As Boolean
        Dim reversed As Boolean
        Return SameEnds(c, arc.StartPoint, arc.EndPoint, reversed, move0, move1) AndAlso SameArcShape(c, arc)
    End Function

    ''' <summary>
    ''' True when c runs between p1 and p2 (either way round) with the shape of arc arcNo of the
    ''' model, or is straight for arcNo 0. reversed (True only on a match) tells that c runs from p2
    ''' to p1; move0 and move1 take the curve's ends onto p1 and p2.
    ''' </summary>
    Friend Function SameCurveLocation(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal c As Curve, ByVal p1 As XYZ, ByVal p2 As XYZ,
                                      ByVal arcNo As Integer, ByRef reversed As Boolean, ByRef move0 As XYZ, ByRef move1 As XYZ) As Boolean
        Dim same As Boolean = SameEnds(c, p1, p2, reversed, move0, move1)
        If arcNo > 0 Then
            same = same AndAlso SameArcShape(c, AutodeskModel.RevitArcs(arcNo))
        Else
            same = same AndAlso Not TypeOf c Is Arc
        End If
        If Not same Then reversed = False
        Return same
    End Function

End Module
