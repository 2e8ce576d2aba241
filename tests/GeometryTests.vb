Option Explicit On

Imports Autodesk.Revit.DB
Imports EvtaZo

''' <summary>
''' Issue 4: the point, curve and polygon helpers of ZenleLixXRevitGeom and the architect-units text.
''' </summary>
Public Class GeometryTests

    <Fact>
    Public Sub DBXYZCompareOrdersByXThenYThenZAndMergesWithinTolerance()
        Dim pts As New SortedSet(Of XYZ)(New ZenleLixXRevitGeom.DBXYZCompare(0.01))
        For Each p In {New XYZ(1, 0, 0), New XYZ(0, 5, 0), New XYZ(0, 0, 0.02), New XYZ(0, 0, 0), New XYZ(0.005, -0.008, 0.004)}
            pts.Add(p)
        Next
        Assert.Equal({(0.0, 0.0, 0.0), (0.0, 0.0, 0.02), (0.0, 5.0, 0.0), (1.0, 0.0, 0.0)}, pts.Select(Function(p) (p.X, p.Y, p.Z)).ToArray())
    End Sub

    <Fact>
    Public Sub SameCurveLocationTellsMovedAndReversedCurvesFromUnchanged()
        Dim model As New modVer3.S_AutoDeskModel
        model.Initialize()
        Dim arcRec As New modVer3.rvtArcs With {.radius = 10, .startPtX = 10, .endPtY = 10, .normalZ = 1}
        model.SetRevitArcs(1, {Nothing, arcRec})
        Dim p1 As New XYZ(10, 0, 0), p2 As New XYZ(0, 10, 0)
        Dim reversed As Boolean, move0 As XYZ = Nothing, move1 As XYZ = Nothing
        Dim same = Function(c As Curve, a As XYZ, b As XYZ, arcNo As Integer) _
            ZenleLixXRevitGeom.SameCurveLocation(model, c, a, b, arcNo, reversed, move0, move1)

        Assert.True(same(Line.CreateBound(p1, p2), p1, p2, 0))
        Assert.False(reversed)
        Assert.True(same(Line.CreateBound(p2, p1), p1, p2, 0))
        Assert.True(reversed)
        Assert.False(same(Line.CreateBound(p1, p2), p1, New XYZ(0, 11, 0), 0))
        Assert.False(reversed)
        Assert.True(New XYZ(0, 1, 0).IsAlmostEqualTo(move1) AndAlso move0.IsZeroLength())

        Dim arcCurve As Curve = Arc.Create(p1, p2, New XYZ(10 / Math.Sqrt(2), 10 / Math.Sqrt(2), 0))
        Assert.True(same(arcCurve, p1, p2, 1))
        Assert.False(same(arcCurve, p1, p2, 0))
        Assert.False(same(Line.CreateBound(p1, p2), p1, p2, 1))
        arcRec.radius = 11
        model.SetRevitArcs(1, {Nothing, arcRec})
        Assert.False(same(arcCurve, p1, p2, 1))
    End Sub

    <Fact>
    Public Sub PolygonArea3DOfTiltedRectangleIsSignedByItsMainAxis()
        Dim area = Function(deg As Double, ccw As Boolean)
                       Dim c = 4 * Math.Cos(deg * Math.PI / 180), s = 4 * Math.Sin(deg * Math.PI / 180)
                       Dim x() As Double = {0, 0, 3, 3, 0}, y() As Double = {0, 0, 0, c, c}, z() As Double = {0, 0, 0, s, s}
                       If Not ccw Then Array.Reverse(x, 1, 4) : Array.Reverse(y, 1, 4) : Array.Reverse(z, 1, 4)
                       Return ZenleLixXRevitGeom.PolygonArea3D(4, x, y, z)
                   End Function
        Assert.Equal(12, area(30, True), 9)
        Assert.Equal(-12, area(30, False), 9)
        ' Tilted past 45 degrees the normal is nearest -Y, so the same order counts as clockwise.
        Assert.Equal(-12, area(60, True), 9)
    End Sub

    <Fact>
    Public Sub GetPointsDirectionsMeasuresAPointAboveTheCentreAndRefusesOneOnIt()
        Dim angle, direction As Double
        Assert.True(GetPointsDirections(1, 0, 0, 0, 0, 0, 0, 0, 2, angle, direction))
        Assert.Equal(90, angle, 9)
        Assert.False(GetPointsDirections(0, 0, 0, 0, 0, 0, 0, 1, 0, angle, direction))
        Assert.Equal(0, angle)
    End Sub

    <Fact>
    Public Sub ConvertToArchitectUnitsRoundsToSixteenthsAndReducesFractions()
        Assert.Equal("3/4""", ZenleLixXRevitStrings.ConvertToArchitectUnits(0.0625))
        Assert.Equal("1'-3 3/4""", ZenleLixXRevitStrings.ConvertToArchitectUnits(1.3125))
        Assert.Equal("2'-0""", ZenleLixXRevitStrings.ConvertToArchitectUnits(2))
        Assert.Equal("6 1/16""", ZenleLixXRevitStrings.ConvertToArchitectUnits(0.5 + 1 / 192))
        Assert.Equal("1'-0""", ZenleLixXRevitStrings.ConvertToArchitectUnits(0.9999))
    End Sub
End Class
